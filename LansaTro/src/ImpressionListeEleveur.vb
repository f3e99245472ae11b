' Prints a PDF list of breeders using the shared IImpression drawing state (doc, canvas, fonts,
' ConvertX/ConvertY). ImprimerFichierPDF opens a page, stamps the print date at the top right and
' centres a translated title. It then builds a seven-column table with one header row and one
' numbered row per breeder. The table is written in slices of 35 rows, repeating the header and
' opening new pages as needed.
Imports LansaTro.Declarations
Imports iTextSharp.text
Imports iTextSharp.text.pdf

Public Class ImpressionListeEleveur
    Inherits IImpression

    Public Overrides Function GetImpressionName() As String
        Return "fileEleveurs"
    End Function

    Public Overrides Function ImprimerFichierPDF() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim isNothing As Boolean = False
        Dim nbErreur As Integer = 0

        doc.NewPage()

        canvas.SetFontAndSize(bf_helv, 8)
        Dim hauteurTexte As Single = Utilities.PointsToMillimeters(8)
        Dim text = ""

        Dim textWidth As Single
        ' French gets the "Imprimé le … à …" wording; other languages get only date and time
        ' separated by spaces, with no Traduire call.
        If LANGUE_ABBR = "FR" Then
            text = "Imprimé le " & Format(Now, "dd/MM/yyyy") & " à " & Format(Now, "HH:mm")
        Else
            text = Format(Now, "dd/MM/yyyy") & "   " & Format(Now, "HH:mm")
        End If

        textWidth = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(text, True))

        ' The x position is page width minus text width minus 5, so the stamp ends 5 mm from the
        ' right edge; positions are in millimetres, as the PointsToMillimeters conversions show.
        Me.AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, text, ConvertX(Utilities.PointsToMillimeters(doc.PageSize.Width) - textWidth - 5), ConvertY(5 + hauteurTexte), 0)

        canvas.SetFontAndSize(bf_helv_bold, 16)
        hauteurTexte = Utilities.PointsToMillimeters(16)
        text = Traduire("LISTE DES ELEVEURS")
        textWidth = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(text, True))

        ' The title is centred by starting it at half the leftover width. For example, a 60 mm
        ' title on a 210 mm wide page starts at 75 mm.
        Me.AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, text, ConvertX((Utilities.PointsToMillimeters(doc.PageSize.Width) - textWidth) / 2), ConvertY(10 + hauteurTexte), 0)

        Dim tableau As PdfPTable
        Dim cellule As PdfPCell

        tableau = New PdfPTable(7)
        tableau.TotalWidth = doc.PageSize.Width - ConvertX(20)

        ' The relative widths sum to 34, so Nom takes 6/34 of the table width and CP takes 2/34.
        tableau.SetWidths(New Single() {1, 6, 4, 8, 2, 8, 5})

        ' The shared fonts are resized before each part of the table: 10 pt for the headers here
        ' and 8 pt for the rows below. Cells take the size in force when they are built.
        helvetica.Size = 10
        helveticaBold.Size = 10

        Dim TableauDesColonnesDeBase() As String = New String() {"№", "Nom", "Prénom", "Intitulé", "CP", "Ville", "Téléphone"}

        For Each titreColonneDeBase In TableauDesColonnesDeBase
            cellule = New PdfPCell(New Phrase(Traduire(titreColonneDeBase), New Font(helveticaBold)))
            cellule.HorizontalAlignment = 0
            cellule.VerticalAlignment = 5
            ' iTextSharp border flags are TOP 1, BOTTOM 2, LEFT 4 and RIGHT 8, so headers get top
            ' and left lines. The last column adds a right line to close the row. Alignment 0 is
            ' left and 5 is vertical middle.
            cellule.Border = 5
            If titreColonneDeBase = "Téléphone" Then cellule.Border = 1 + 4 + 8

            cellule.PaddingTop = 5
            cellule.PaddingBottom = 5
            tableau.AddCell(cellule)
        Next

        Dim listeEleveur = EleveurViewModel.GetListeElementsSaufCommun(False)

        helvetica.Size = 8
        helveticaBold.Size = 8

        Dim noEleveur As Integer = 1

        For Each eleveur As Eleveur In listeEleveur
            ' noEleveur is a running count from 1 in list order, turned into the cell text.
            cellule = New PdfPCell(New Phrase(noEleveur, helvetica))
            cellule.HorizontalAlignment = 0
            cellule.VerticalAlignment = 5
            tableau.AddCell(cellule)
            cellule = New PdfPCell(New Phrase(eleveur.Nom, helvetica))
            cellule.HorizontalAlignment = 0
            cellule.VerticalAlignment = 5
            tableau.AddCell(cellule)
            cellule = New PdfPCell(New Phrase(eleveur.Prenom, helvetica))
            cellule.HorizontalAlignment = 0
            cellule.VerticalAlignment = 5
            tableau.AddCell(cellule)
            cellule = New PdfPCell(New Phrase(eleveur.Nom_exploitation, helvetica))
            cellule.HorizontalAlignment = 0
            cellule.VerticalAlignment = 5
            tableau.AddCell(cellule)
            cellule = New PdfPCell(New Phrase(eleveur.Code_postal, helvetica))
            cellule.HorizontalAlignment = 0
            cellule.VerticalAlignment = 5
            tableau.AddCell(cellule)
            cellule = New PdfPCell(New Phrase(eleveur.Ville, helvetica))
            cellule.HorizontalAlignment = 0
            cellule.VerticalAlignment = 5
            tableau.AddCell(cellule)
            cellule = New PdfPCell(New Phrase(eleveur.No_telephone, helvetica))
            cellule.HorizontalAlignment = 0
            cellule.VerticalAlignment = 5
            tableau.AddCell(cellule)

            noEleveur += 1

        Next


        ' More than 35 breeders are split into pages of 35 rows. Row 0 of the table is the header,
        ' so breeder number k sits in row k.
        If listeEleveur.Count > 35 Then
            Dim nbPage = listeEleveur.Count \ 35

            For i As Integer = 0 To nbPage
                Dim fin As Integer = 35 * i + 35
                If listeEleveur.Count < fin Then fin = listeEleveur.Count

                ' Header row 0 is written on every page at 40 mm, and that page's slice of
                ' breeders goes below it at 45 mm.
                tableau.WriteSelectedRows(0, 1, ConvertX(10), ConvertY(40), canvas)
                ' The slice runs from row 35i+1 to row fin, with the end index exclusive. For
                ' example, 80 breeders give nbPage 2 and slices 1–35, 36–70 and 71–80.
                tableau.WriteSelectedRows(35 * i + 1, fin + 1, ConvertX(10), ConvertY(45), canvas)

                ' A new page is opened only while breeders remain after this slice.
                If fin < listeEleveur.Count Then
                    doc.NewPage()

                End If
            Next
        Else

            ' Up to 35 breeders fit on the first page, so the whole table, header included, is
            ' written in one go.
            tableau.WriteSelectedRows(0, -1, ConvertX(10), ConvertY(40), canvas)
        End If


    End Function

End Class
