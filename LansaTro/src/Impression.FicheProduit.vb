' Builds a one-page A4 information sheet for a product as a PDF with iTextSharp, writes it to a
' temporary file and opens it. The file also holds a ModeleBouton query for a given page and two
' helpers that size a graph's vertical grid. The print path first finds a temp file name it can
' create, then binds the shared module fields doc, pdfWriter and canvas to it. It draws the date
' and titles straight onto the canvas, places a product table on the left and a nutrient table on
' the right at absolute positions, may add a centred logo at the bottom, and closes the document
' before launching it. The shared fonts helvetica and helveticaBold are resized in place, and the
' product and nutrient items are late-bound objects whose members are resolved only at run time.
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.pdf.BaseFont

Imports System.IO
Imports System.Windows.Forms
Imports Resources

Partial Module Impression


    ''' <summary>
    ''' Returns True when the current ration's model has at least one ModeleBouton row with button
    ''' code 10 or 11 on page noPage, owned either by the base technician or, when it has no user
    ''' code, by the base region.
    ''' </summary>
    Function CourbeAcidesAminesPresenteSurPage(ByVal noPage As Integer) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' Code_user is cast to Integer? so a null user code can be tested; rows whose user code is
        ' another technician's are excluded.
        Dim result = From mb In db.ModeleBouton Where mb.Code_modele = RationEnCours.Code_modele And _
                     (mb.Code_user = CODE_TECHNICIEN_BASE Or (CType(mb.Code_user, Integer?) Is Nothing And mb.Code_region_user = CODE_REGION_BASE)) And _
                      {10, 11}.Contains(mb.Code_bouton) And mb.No_page = noPage

        ' Count makes the deferred query run against db; a single matching row is enough for True.
        If IsNothing(result) OrElse result.Count = 0 Then
            Return False
        Else
            Return True
        End If

    End Function


    ''' <summary>
    ''' Imprime la fiche d'informations de la matière première
    ''' </summary>
    Sub ImprimeFicheProduit(ByVal produit As Object, ByVal codeProduit As Integer, typeProduit As Declarations.Location, ByVal listeNutriments As IEnumerable)

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' A null product ends the sub before any file is created or the cursor is changed, with no
        ' message.
        If IsNothing(produit) Then
            Exit Sub
        End If

        Try

            'déclaration du fichier dans lequel va être écrit le PDF
            Dim esPdfOuvert As Boolean = False
            ' compteurEssai picks the name to try: pass 0 writes file.pdf and pass n writes
            ' file{n}.pdf, so with file.pdf and file1.pdf both held open the third pass creates
            ' file2.pdf.
            Dim compteurEssai As Integer
            compteurEssai = 0
            Dim monFileStream As FileStream = Nothing
            ' nomFichier ends up holding the name that was actually opened, which Process.Start
            ' uses at the end.
            Dim nomFichier As String = REP_TEMP & "file.pdf"

            While esPdfOuvert = False
                Try
                    If compteurEssai = 0 Then
                        ' FileMode.Create truncates an existing file, so an earlier sheet that is
                        ' not locked is overwritten under the same name.
                        monFileStream = New FileStream(REP_TEMP & "file.pdf", FileMode.Create)
                        nomFichier = REP_TEMP & "file.pdf"
                    Else
                        monFileStream = New FileStream(REP_TEMP & "file" & compteurEssai & ".pdf", FileMode.Create)
                        nomFichier = REP_TEMP & "file" & compteurEssai & ".pdf"
                    End If
                    esPdfOuvert = True
                Catch ex As Exception
                    ' Only an existing file that cannot be overwritten moves on to the next name;
                    ' any other failure, such as a missing folder, goes to the handler below.
                    If Not File.Exists(If(compteurEssai = 0, REP_TEMP & "file.pdf", REP_TEMP & "file" & compteurEssai & ".pdf")) Then Throw
                    esPdfOuvert = False
                    compteurEssai = compteurEssai + 1
                End Try
            End While

            ' The wait cursor set here is reset to the arrow both after a normal close and in the
            ' outer handler.
            System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait

            'déclaration du document
            doc = New Document(PageSize.A4)

            'liaison du document et du fichier
            pdfWriter = PdfWriter.GetInstance(doc, monFileStream)
            ' The document must be open before DirectContent is taken and text is drawn; from here
            ' the writer owns the stream.
            doc.Open()

            'déclaration du canvas
            canvas = pdfWriter.DirectContent

            doc.NewPage()

            Dim hauteur As Single
            Dim texte As String
            Dim longueur As Single

            'écriture de la date et heure d'impression
            canvas.SetFontAndSize(bf_helv, 8)
            ' Positions are worked in millimetres: the font size in points is converted so the
            ' text height can be added to the vertical offset.
            hauteur = Utilities.PointsToMillimeters(8)
            ' Only the French label gets the surrounding words; other languages print the bare
            ' date and time, untranslated.
            If LANGUE_ABBR = "FR" Then
                texte = "Imprimé le " & Format(Now, "dd/MM/yyyy") & " à " & Format(Now, "HH:mm")
            Else
                texte = Format(Now, "dd/MM/yyyy") & "   " & Format(Now, "HH:mm")
            End If
            longueur = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(texte, True))
            ' Right alignment is computed by hand: x is page width minus text width minus a 5 mm
            ' margin, so on A4 (about 210 mm) a 40 mm string starts near 165 mm.
            Impression.AddTextAligned(0, texte, ConvertX(Utilities.PointsToMillimeters(doc.PageSize.Width) - longueur - 5), ConvertY(5 + hauteur), 0)

            'écriture du titre

            canvas.SetFontAndSize(bf_helv_bold, 16)
            hauteur = Utilities.PointsToMillimeters(16)
            texte = Traduire("FICHE INFORMATIONS MATIERE PREMIERE")
            longueur = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(texte, True))

            'impression du titre
            Impression.AddTextAligned(0, texte, ConvertX((Utilities.PointsToMillimeters(doc.PageSize.Width) - longueur) / 2), ConvertY(10 + hauteur), 0)

            'impression sous-titre

            Impression.AddTextAligned(0, Traduire("Définition"), ConvertX(10), ConvertY(26 + hauteur), 0)
            Impression.AddTextAligned(0, Traduire("Nutriments"), ConvertX(130), ConvertY(26 + hauteur), 0)

            'impression du tableau récapitulatif du produit
            Dim tablePrev As PdfPTable
            'déclaration des cellules (ligne, colonne)
            Dim cellule As PdfPCell

            Dim codePr As Integer

            ' Picks the identifier property matching the product's level; an unlisted level falls
            ' back to Code_produit.
            Select Case typeProduit
                Case Declarations.Location.ELEVEUR
                    codePr = produit.Code_produit
                Case Declarations.Location.REGIONAL
                    codePr = produit.Code_produit_regional
                Case Declarations.Location.NATIONAL
                    codePr = produit.Code_produit_national
                Case Declarations.Location.MONDIAL
                    codePr = produit.Code_produit_mondial
                Case Else
                    codePr = produit.Code_produit
            End Select


            'écriture des informations produit
            tablePrev = New PdfPTable(2)
            ' The table takes half the page width and SetWidths splits it 2:5, so on A4 (595 pt)
            ' the label column is about 85 pt and the value column about 213 pt; TotalWidth must
            ' be set for WriteSelectedRows to lay out the rows.
            tablePrev.TotalWidth = doc.PageSize.Width / 2
            tablePrev.SetWidths(New Single() {2, 5})
            ' These shared Font objects are changed in place, so the last size set here stays in
            ' effect after the sub returns.
            helvetica.Size = 10
            helveticaBold.Size = 10


            'définition
            cellule = New PdfPCell(New Phrase(Traduire("NOM"), helveticaBold))
            cellule.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
            cellule.VerticalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
            ' Cell borders draw only an outer frame: top edges on the name row, left and right
            ' edges on every row, and bottom edges only on the posology row.
            cellule.Border = PdfPCell.TOP_BORDER Or PdfPCell.LEFT_BORDER
            cellule.PaddingTop = 5
            cellule.PaddingBottom = 5
            tablePrev.AddCell(cellule)
            ' produit.Nom is read through late binding; a product object without that member
            ' raises an error that ends in the outer handler.
            cellule = New PdfPCell(New Phrase(produit.Nom, helvetica))
            cellule.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
            cellule.VerticalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
            cellule.Border = PdfPCell.TOP_BORDER Or PdfPCell.RIGHT_BORDER
            cellule.PaddingTop = 5
            cellule.PaddingBottom = 5
            tablePrev.AddCell(cellule)

            ' The breeder row appears only for ELEVEUR products that have an EleveurX.
            If typeProduit = Declarations.Location.ELEVEUR Then
                If Not IsNothing(produit.EleveurX) Then
                    cellule = New PdfPCell(New Phrase(Traduire("ELEVEUR"), helveticaBold))
                    cellule.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
                    cellule.VerticalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
                    cellule.Border = PdfPCell.LEFT_BORDER
                    cellule.PaddingTop = 5
                    cellule.PaddingBottom = 5
                    tablePrev.AddCell(cellule)
                    cellule = New PdfPCell(New Phrase(produit.EleveurX.Nom_exploitation, helvetica))
                    cellule.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
                    cellule.VerticalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
                    cellule.Border = PdfPCell.RIGHT_BORDER
                    cellule.PaddingTop = 5
                    cellule.PaddingBottom = 5
                    tablePrev.AddCell(cellule)
                End If
            End If

            ' World-level products print no price row and, further down, no comment row.
            If typeProduit <> Declarations.Location.MONDIAL Then
                'initialisations du prix
                If IsNothing(produit.Prix_ms) Then
                    ' A null Prix_ms is written back as True on the caller's product, so the label
                    ' defaults to the MS form.
                    produit.Prix_ms = True
                End If

                If produit.Prix_ms Then
                    cellule = New PdfPCell(New Phrase(Traduire("PRIX/kg MS"), helveticaBold))
                Else
                    cellule = New PdfPCell(New Phrase(Traduire("PRIX/kg MB"), helveticaBold))
                End If

                cellule.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
                cellule.VerticalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
                cellule.Border = PdfPCell.LEFT_BORDER
                cellule.PaddingTop = 5
                cellule.PaddingBottom = 5
                tablePrev.AddCell(cellule)
                ' Val keeps only the leading number of Prix_affichage (non-numeric text gives 0),
                ' which is rounded to three places and formatted with three decimals in the
                ' current culture, e.g. 1.23456 prints as 1.235 followed by SYMBOLE_MONETAIRE.
                cellule = New PdfPCell(New Phrase(Format(Math.Round(Val(produit.Prix_affichage), 3), "0.000") & " " & SYMBOLE_MONETAIRE, helvetica))
                cellule.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
                cellule.VerticalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
                cellule.Border = PdfPCell.RIGHT_BORDER
                cellule.PaddingTop = 5
                cellule.PaddingBottom = 5
                tablePrev.AddCell(cellule)
            End If

            ' Without a CategorieX neither the ingestibility row nor the category row is printed;
            ' the ingestibility row also needs the category flag and an IngestibiliteX, and comes
            ' before the category row.
            If Not IsNothing(produit.CategorieX) Then
                If produit.CategorieX.Ingestibilite Then
                    If Not IsNothing(produit.IngestibiliteX) Then
                        cellule = New PdfPCell(New Phrase(Traduire("INGESTIBILITE"), helveticaBold))
                        cellule.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
                        cellule.VerticalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
                        cellule.Border = PdfPCell.LEFT_BORDER
                        tablePrev.AddCell(cellule)
                        cellule = New PdfPCell(New Phrase(produit.IngestibiliteX.Nom, helvetica))
                        cellule.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
                        cellule.VerticalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
                        cellule.Border = PdfPCell.RIGHT_BORDER
                        cellule.PaddingTop = 5
                        cellule.PaddingBottom = 5
                        tablePrev.AddCell(cellule)
                    End If
                End If

                cellule = New PdfPCell(New Phrase(Traduire("CATEGORIE"), helveticaBold))
                cellule.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
                cellule.VerticalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
                cellule.Border = PdfPCell.LEFT_BORDER
                cellule.PaddingTop = 5
                cellule.PaddingBottom = 5
                tablePrev.AddCell(cellule)
                cellule = New PdfPCell(New Phrase(produit.CategorieX.Nom, helvetica))
                cellule.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
                cellule.VerticalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
                cellule.Border = PdfPCell.RIGHT_BORDER
                cellule.PaddingTop = 5
                cellule.PaddingBottom = 5
                tablePrev.AddCell(cellule)
            End If

            If typeProduit <> Declarations.Location.MONDIAL Then
                cellule = New PdfPCell(New Phrase(Traduire("COMMENTAIRE"), helveticaBold))
                cellule.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
                cellule.VerticalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
                cellule.Border = PdfPCell.LEFT_BORDER
                cellule.PaddingTop = 5
                cellule.PaddingBottom = 5
                tablePrev.AddCell(cellule)
                cellule = New PdfPCell(New Phrase(produit.Conseil_incorporation, helvetica))
                cellule.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
                cellule.VerticalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
                cellule.Border = PdfPCell.RIGHT_BORDER
                cellule.PaddingTop = 5
                cellule.PaddingBottom = 5
                tablePrev.AddCell(cellule)
            End If

            ' AndAlso stops at the first false test, so Mineral_carte and Posologie are read only
            ' for ELEVEUR products.
            If (typeProduit = Declarations.Location.ELEVEUR AndAlso produit.Mineral_carte AndAlso Not IsNothing(produit.Posologie)) Then
                cellule = New PdfPCell(New Phrase(Traduire("POSOLOGIE") & " " & Traduire("g"), helveticaBold))
                cellule.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
                cellule.VerticalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
                cellule.Border = PdfPCell.BOTTOM_BORDER Or PdfPCell.LEFT_BORDER
                cellule.PaddingTop = 5
                cellule.PaddingBottom = 5
                tablePrev.AddCell(cellule)
                cellule = New PdfPCell(New Phrase(produit.Posologie, helvetica))
                cellule.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
                cellule.VerticalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
                cellule.Border = PdfPCell.BOTTOM_BORDER Or PdfPCell.RIGHT_BORDER
                cellule.PaddingTop = 5
                cellule.PaddingBottom = 5
                tablePrev.AddCell(cellule)
            End If

            ' Rows 0 to -1 means every row; the table's top-left corner goes at ConvertX(5),
            ' ConvertY(40), the same height used for the nutrient table.
            tablePrev.WriteSelectedRows(0, -1, ConvertX(5), ConvertY(40), canvas)

            Dim tablePrevNut As PdfPTable
            Dim cellulePrevNut As PdfPCell

            'écriture du tableau des nutriments
            tablePrevNut = New PdfPTable(4)
            ' Width is half the page less 15 mm (about 42.5 pt), split 10:2:3:3; on A4 that is 255
            ' pt, giving roughly 142, 28, 42.5 and 42.5 pt.
            tablePrevNut.TotalWidth = doc.PageSize.Width / 2 - Utilities.MillimetersToPoints(15)
            tablePrevNut.SetWidths(New Single() {10, 2, 3, 3})
            helvetica.Size = 10
            helveticaBold.Size = 10

            'définition
            cellulePrevNut = New PdfPCell(New Phrase(Traduire("Nutriment"), helveticaBold))
            cellulePrevNut.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
            cellulePrevNut.VerticalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
            tablePrevNut.AddCell(cellulePrevNut)
            ' The second column holds an X for nutrients whose Ms flag is set; its header text
            ' comes from RenvoieNom.
            cellulePrevNut = New PdfPCell(New Phrase(RenvoieNom(1, "NUTRIMENT", "", "", "", False, True, False, "ABBREVIATION"), helveticaBold))
            cellulePrevNut.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
            cellulePrevNut.VerticalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
            tablePrevNut.AddCell(cellulePrevNut)
            cellulePrevNut = New PdfPCell(New Phrase(Traduire("Valeur"), helveticaBold))
            cellulePrevNut.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
            cellulePrevNut.VerticalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
            tablePrevNut.AddCell(cellulePrevNut)
            cellulePrevNut = New PdfPCell(New Phrase(Traduire("Unité/kg"), helveticaBold))
            cellulePrevNut.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
            cellulePrevNut.VerticalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
            tablePrevNut.AddCell(cellulePrevNut)
            ' Header cells were built at 10 pt; the data rows below use 7 pt.
            helvetica.Size = 7
            helveticaBold.Size = 7

            ' Each kept item adds exactly four cells, one per column, so rows stay aligned; items
            ' without NutrimentX or not set to Visibility.Visible add nothing.
            For Each nutriment In listeNutriments

                If Not IsNothing(nutriment.NutrimentX) Then

                    If nutriment.Etat.Visible = Windows.Visibility.Visible Then
                        cellulePrevNut = New PdfPCell(New Phrase(nutriment.NutrimentX.NomTraduction, helveticaBold))
                        cellulePrevNut.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
                        cellulePrevNut.VerticalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
                        tablePrevNut.AddCell(cellulePrevNut)
                        Dim texteMsMb As String = String.Empty
                        ' As with the price, a null ms is written back as True on the item itself;
                        ' ms and Ms name the same member since Visual Basic ignores case.
                        If IsNothing(nutriment.ms) Then
                            nutriment.ms = True
                        End If
                        If CBool(nutriment.Ms) Then
                            texteMsMb = "X"
                        End If

                        cellulePrevNut = New PdfPCell(New Phrase(texteMsMb, helvetica))
                        cellulePrevNut.HorizontalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
                        cellulePrevNut.VerticalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
                        tablePrevNut.AddCell(cellulePrevNut)
                        cellulePrevNut = New PdfPCell(New Phrase(Arrondi(Val(nutriment.Valeur)), helvetica))
                        cellulePrevNut.HorizontalAlignment = iTextSharp.text.Element.ALIGN_RIGHT
                        cellulePrevNut.VerticalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
                        tablePrevNut.AddCell(cellulePrevNut)

                        ' The unit appears only when the unit object exists and its code is
                        ' non-zero; otherwise an empty cell still fills the fourth column.
                        If Not IsNothing(nutriment.NutrimentX.Unite_mesureX) AndAlso nutriment.NutrimentX.Code_unite_mesure <> 0 Then
                            cellulePrevNut = New PdfPCell(New Phrase(nutriment.NutrimentX.Unite_mesureX.NomTraduction, helvetica))
                        Else
                            cellulePrevNut = New PdfPCell(New Phrase("", helvetica))
                        End If

                        cellulePrevNut.HorizontalAlignment = iTextSharp.text.Element.ALIGN_RIGHT
                        cellulePrevNut.VerticalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
                        tablePrevNut.AddCell(cellulePrevNut)

                    End If
                End If

            Next

            ' Same height as the first table, with x taken as ConvertX(10) plus half the page
            ' width so the two tables sit side by side.
            tablePrevNut.WriteSelectedRows(0, -1, ConvertX(10) + doc.PageSize.Width / 2, ConvertY(40), canvas)

            ' The logo is skipped when the Icownic flag is set or GetURL returns nothing.
            If Not GestionInterfaces.ApplicationJalveLio.Icownic Then
                Dim url As System.Uri
                url = GetURL()
                If Not IsNothing(url) Then
                    'ajout du logo
                    Dim logo As Image
                    logo = Image.GetInstance(url)
                    ' Fits the image to the page width with a height in the same ratio, keeping
                    ' its aspect: a 1000 × 200 image becomes about 595 × 119 pt on A4.
                    logo.ScaleToFit(doc.PageSize.Width, (doc.PageSize.Width * logo.Height) / logo.Width)
                    ' Centred horizontally and placed at y = 0, the bottom edge in PDF
                    ' coordinates.
                    logo.SetAbsolutePosition((doc.PageSize.Width - logo.ScaledWidth) / 2, 0)
                    doc.Add(logo)
                End If

            End If

            ' Closing finishes the PDF and closes the writer and its stream; the file must be
            ' complete before it is launched.
            doc.Close()
            System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow

            ' Starting a file path opens it with the application registered for PDF files.
            Process.Start(nomFichier)

        Catch ex As Exception
            ' Failures are only logged; the user gets no sheet and no message from this sub.
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow
        End Try

    End Sub

    ''' <summary>
    ''' Returns the height of one grid step: graphHeight divided by the number of steps covering the
    ''' range, with a partial step rounded up when spacingY is at least 1. E.g. 0 to 25 with spacing
    ''' 10: 2.5 minus 2 is above 0, so 3 steps and a height of 300 gives 100; 0 to 30 lands exactly
    ''' on 3 steps. The \ operator rounds Single operands to whole numbers before dividing.
    ''' </summary>
    Private Function GetScaleY(ByVal valeurDebut As Single, ByVal valeurFin As Single, ByVal spacingY As Single, ByVal graphHeight As Single)
        If (valeurFin <> valeurDebut) Then
            If spacingY >= 1 Then
                If ((valeurFin - valeurDebut) / spacingY - (valeurFin - valeurDebut) \ spacingY) > 0 Then
                    Return graphHeight / ((valeurFin - valeurDebut) \ spacingY + 1)
                Else
                    Return graphHeight / Math.Round((valeurFin - valeurDebut) / spacingY, 0)
                End If
            Else
                ' Below a spacing of 1 the step count is not rounded: range 2 with spacing 0.5
                ' gives 4 steps, so 300 gives 75.
                Return graphHeight / ((valeurFin - valeurDebut) / spacingY)
            End If
        Else
            ' Equal bounds return 1 instead of dividing by a zero range.
            Return 1
        End If
    End Function

    ''' <summary>
    ''' The step depends only on the range passed to RenvoiePas, so 10 to 40 and 0 to 30 give the
    ''' same spacing; qtePas defaults to 6.
    ''' </summary>
    Private Function GetSpacingY(ByVal valeurDebut As Single, ByVal valeurFin As Single, Optional ByVal qtePas As Integer = 6, Optional ByVal onForce As Boolean = False)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Return RenvoiePas((valeurFin - valeurDebut), qtePas, False)
    End Function

End Module
