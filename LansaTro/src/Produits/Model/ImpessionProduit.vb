' Builds a one-page product information sheet as a PDF with iTextSharp and then opens it in the
' default viewer. A caller first passes in the product through SetProduit and then calls Imprimer.
' Imprimer chooses the output file name, lets the inherited printing state initialise and runs
' ImprimerFichierPDF, which calls ImprimerProduit to draw the page. The page has a date stamp and
' a centred title, a two-column table on the left (name, breeder, price, category, comment,
' dosage), a nutrient table on the right and an optional logo at the bottom. The fonts, document,
' writer and file are inherited fields shared by these steps.
Imports System.Reflection
Imports System.Windows.Input
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports LansaTro.Evremex.Model
Imports LansaTro.ParametresApplication.Base

Namespace Produits.Model
    ''' <summary>
    ''' Serves both the shared printing base class and the Evremex printing interface. The page
    ''' drawn here reads only the product stored by the ProduitMetier overload of SetProduit.
    ''' </summary>
    Public Class ImpessionProduit
        Inherits Global.LansaTro.IImpression
        Implements LansaTro.Evremex.Model.IImpression
        ''' <summary>
        ''' Stays Nothing until SetProduit(ProduitMetier) is called. While it is Nothing,
        ''' ImprimerFichierPDF returns False and Imprimer shows its could-not-print message.
        ''' </summary>
        Private _produitEnCours As ProduitMetier


        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub SetProduit(ByVal produitEnCours As MineralEvremex, Optional prix As Single? = Nothing, Optional dateCalculPrix As Date? = Nothing) Implements LansaTro.Evremex.Model.IImpression.SetProduit
            Throw New NotImplementedException()
        End Sub

        ''' <summary>
        ''' Must be called before Imprimer. The product is read only when the page is drawn.
        ''' </summary>
        Public Sub SetProduit(produit As ProduitMetier) Implements LansaTro.Evremex.Model.IImpression.SetProduit
            _produitEnCours = produit
        End Sub

        Public Sub SetEvremexRecette(ByVal evremexRecette As MineralEvremex, Optional prix As Single? = Nothing, Optional dateCalculPrix As Date? = Nothing) Implements LansaTro.Evremex.Model.IImpression.SetEvremexRecette
            Throw New NotImplementedException()
        End Sub

        ''' <summary>
        ''' An empty name makes a fresh file name from GetImpressionName; any other value is used
        ''' directly as the PDF path. When ImprimerFichierPDF reports failure, the cursor is reset,
        ''' the document and file are closed through FermerDocumentEtFichier, and a translated
        ''' message is shown before returning.
        ''' </summary>
        Public Overrides Sub Imprimer(Optional nomFichierImpression As String = "", Optional afficherFichier As Boolean = True) Implements LansaTro.Evremex.Model.IImpression.Imprimer
            Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
            If nomFichierImpression = "" Then
                nomFichierPDF = GetNewFileName(GetImpressionName())
            Else
                nomFichierPDF = nomFichierImpression
            End If
            ' Runs only after nomFichierPDF is set, so the inherited initialisation already sees
            ' the chosen path.
            InitialiserImpression()
            Try
                If Not ImprimerFichierPDF() Then
                    Mouse.OverrideCursor = Cursors.Arrow
                    FermerDocumentEtFichier()
                    MsgBox(GestionTraduction.Traduire("Ce document n'a pas pu être imprimé"))
                    Exit Sub
                End If
            Catch ex As Exception
                ' An exception from drawing is only logged here; execution then falls through to
                ' the closing block below.
                Mouse.OverrideCursor = Cursors.Arrow
                Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod())
            End Try

            ' On success ImprimerProduit has already closed doc itself. The empty Catch discards
            ' any exception from either close, so nothing raised here reaches the user.
            Try
                doc.Close()
                fichier.Close()
            Catch ex As Exception
            End Try

            Mouse.OverrideCursor = Cursors.Arrow

        End Sub

        ''' <summary>
        ''' Returns the path chosen by the last Imprimer call, or whatever the inherited field held
        ''' if Imprimer has not run yet.
        ''' </summary>
        Public Overrides Function GetNomFichier() As String Implements LansaTro.Evremex.Model.IImpression.GetNomFichier
            Return nomFichierPDF
        End Function

        ''' <summary>
        ''' Base name handed to GetNewFileName when Imprimer receives no file name.
        ''' </summary>
        Public Overrides Function GetImpressionName() As String
            Return "fileProduit"
        End Function

        ''' <summary>
        ''' Returns False without drawing when no product was set, and also when ImprimerProduit
        ''' throws. The cursor is put back to the arrow on both the success and the error path.
        ''' </summary>
        Public Overrides Function ImprimerFichierPDF() As Boolean
            Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
            If IsNothing(_produitEnCours) Then Return False
            Try
                ImprimerProduit()
                Mouse.OverrideCursor = Cursors.Arrow
                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod())
                Mouse.OverrideCursor = Cursors.Arrow
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Draws the whole page and closes the document. Point measurements are converted with
        ''' Utilities.PointsToMillimeters so that positions are worked out in millimetres before
        ''' going through ConvertX and ConvertY. sizeMm adds the current font height to each
        ''' vertical offset.
        ''' </summary>
        Private Sub ImprimerProduit()
            Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
            Dim sizePt, sizeMm, PosX As Single
            Dim strDate As String
            Dim headerTempTable As PdfPTable
            Dim cell As PdfPCell
            Try
                ' The date stamp, the title and both tables are written at absolute positions onto
                ' this direct content, not through the document flow.
                canvas = pdfWriter.DirectContent
                doc.NewPage()

                ' GetEffectiveStringWidth measures with the font currently set on the canvas, so
                ' the font must be set before each measurement below.
                canvas.SetFontAndSize(bf_helv, 8)
                sizePt = 8  'on normalise la grosseur du canvas
                sizeMm = Utilities.PointsToMillimeters(sizePt)
                ' French gets a worded stamp; every other language gets only the date and time
                ' separated by spaces.
                If LANGUE_ABBR = "FR" Then
                    strDate = "Imprimé le " & Format(Now, "dd/MM/yyyy") & " à " & Format(Now, "HH:mm")
                Else
                    strDate = Format(Now, "dd/MM/yyyy") & "   " & Format(Now, "HH:mm")
                End If
                ' Right-aligns the stamp by hand: x is the page width minus the measured text
                ' width minus a 5 mm margin. For a 148 mm wide page and a 30 mm stamp, x = 148 -
                ' 30 - 5 = 113 mm, so the text ends 5 mm from the right edge.
                PosX = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(strDate, True))
                AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, strDate, ConvertX(Utilities.PointsToMillimeters(doc.PageSize.Width) - PosX - 5), ConvertY(5 + sizeMm), 0)
                canvas.SetFontAndSize(bf_helv_bold, 16)
                sizePt = 16
                sizeMm = Utilities.PointsToMillimeters(sizePt)
                'Entete
                strDate = GestionTraduction.Traduire("FICHE INFORMATIONS MATIERE PREMIERE")
                ' Same measuring approach, reusing strDate, to centre the title: x = (page width -
                ' title width) / 2. For example, (210 - 90) / 2 = 60 mm.
                PosX = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(strDate, True))
                AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, strDate, ConvertX((Utilities.PointsToMillimeters(doc.PageSize.Width) - PosX) / 2), ConvertY(10 + sizeMm), 0)
                ' Section captions sit at x = 10 mm and x = 130 mm, above the left and right
                ' tables.
                AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, GestionTraduction.Traduire("Définition"), ConvertX(10), ConvertY(26 + sizeMm), 0)

                AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, GestionTraduction.Traduire("Nutriments"), ConvertX(130), ConvertY(26 + sizeMm), 0)
                Dim v = _produitEnCours.CodeProduit.CodeElement
                ' The left table spans half the page width and splits it 2:5 between label and
                ' value. A 420 pt page gives a 210 pt table with 60 pt labels and 150 pt values. A
                ' fixed TotalWidth is needed for WriteSelectedRows to lay out the rows.
                Dim headerTable = New PdfPTable(2)
                headerTable.TotalWidth = doc.PageSize.Width / 2
                headerTable.SetWidths(New Single() {2, 5})
                ' helvetica and helveticaBold are shared font objects whose Size is changed in
                ' place. Each table therefore sets the size it needs before building its cells.
                helvetica.Size = 10
                helveticaBold.Size = 10
                'Nom
                cell = New PdfPCell(New Phrase(GestionTraduction.Traduire("NOM"), helveticaBold))
                cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
                ' 5 is iTextSharp.text.Element.ALIGN_MIDDLE, so the text is centred vertically.
                cell.VerticalAlignment = 5
                cell.Border = 0
                cell.PaddingTop = 5
                cell.PaddingBottom = 5
                ' Cells are always added in label/value pairs so every row of the two-column table
                ' stays complete. Any optional row must add both cells or none.
                headerTable.AddCell(cell)
                cell = New PdfPCell(New Phrase(_produitEnCours.GetNom, helvetica))
                cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
                cell.VerticalAlignment = 5
                cell.Border = 0
                cell.PaddingTop = 5
                cell.PaddingBottom = 5
                headerTable.AddCell(cell)

                'Eleveur
                If _produitEnCours.Location = Location.ELEVEUR AndAlso Not IsNothing(_produitEnCours.TechniciensProprietes.Eleveur) Then
                    ' Reached only for ELEVEUR products that have a breeder attached.
                    cell = New PdfPCell(New Phrase(GestionTraduction.Traduire("ELEVEUR"), helveticaBold))
                    cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
                    cell.VerticalAlignment = 5
                    cell.Border = 0
                    cell.PaddingTop = 5
                    cell.PaddingBottom = 5
                    headerTable.AddCell(cell)
                    cell = New PdfPCell(New Phrase(_produitEnCours.TechniciensProprietes.Eleveur.Nom, helvetica))
                    cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
                    cell.VerticalAlignment = 5
                    cell.Border = 0
                    cell.PaddingTop = 5
                    cell.PaddingBottom = 5
                    headerTable.AddCell(cell)
                End If

                'Prix
                If Not (_produitEnCours.Location = Location.MONDIAL) Then
                    ' This block is skipped for MONDIAL products, as is the comment row. The label
                    ' follows the chosen price basis, per kg of MS or of MB.
                    If _produitEnCours.ProprietesRation.GetPrixMsChoisi Then
                        cell = New PdfPCell(New Phrase(GestionTraduction.Traduire("PRIX/kg MS"), helveticaBold))
                    Else
                        cell = New PdfPCell(New Phrase(GestionTraduction.Traduire("PRIX/kg MB"), helveticaBold))
                    End If

                    cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
                    cell.VerticalAlignment = 5
                    cell.Border = 0
                    cell.PaddingTop = 5
                    cell.PaddingBottom = 5
                    headerTable.AddCell(cell)
                    ' Val reads the leading number of the display price, giving 0 when there is
                    ' none. The value is rounded to three decimals and always shown with three, so
                    ' "2.5" prints as 2.500 followed by the currency symbol.
                    cell = New PdfPCell(New Phrase(Format(Math.Round(Val(_produitEnCours.ProprietesRation.GetPrixAffichage), 3), "0.000") & " " & SYMBOLE_MONETAIRE, helvetica))
                    cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
                    cell.VerticalAlignment = 5
                    cell.Border = 0
                    cell.PaddingTop = 5
                    cell.PaddingBottom = 5
                    headerTable.AddCell(cell)
                End If

                'Categorie
                If Not IsNothing(_produitEnCours.GetCategorie) Then

                    ' The whole category block is skipped when GetCategorie is Nothing. The
                    ' ingestibility row comes before the category row and also needs a value plus
                    ' the category's IngestibiliteActive flag.
                    If Not IsNothing(_produitEnCours.ProprietesRation.GetIngestibilite) Then
                        If (_produitEnCours.GetCategorie.IngestibiliteActive) Then
                            cell = New PdfPCell(New Phrase(GestionTraduction.Traduire("INGESTIBILITE"), helveticaBold))
                            cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
                            cell.VerticalAlignment = 5
                            cell.Border = 0
                            headerTable.AddCell(cell)

                            cell = New PdfPCell(New Phrase(_produitEnCours.ProprietesRation.GetIngestibilite.Nom, helvetica))
                            cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
                            cell.VerticalAlignment = 5
                            cell.Border = 0
                            cell.PaddingTop = 5
                            cell.PaddingBottom = 5
                            headerTable.AddCell(cell)
                        End If
                    End If

                    cell = New PdfPCell(New Phrase(GestionTraduction.Traduire("CATEGORIE"), helveticaBold))
                    cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
                    cell.VerticalAlignment = 5
                    cell.Border = 0
                    cell.PaddingTop = 5
                    cell.PaddingBottom = 5
                    headerTable.AddCell(cell)

                    cell = New PdfPCell(New Phrase(_produitEnCours.GetCategorie.Nom, helvetica))
                    cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
                    cell.VerticalAlignment = 5
                    cell.Border = 0
                    cell.PaddingTop = 5
                    cell.PaddingBottom = 5
                    headerTable.AddCell(cell)
                End If

                'Commentaire
                If Not (_produitEnCours.Location = Location.MONDIAL) Then
                    cell = New PdfPCell(New Phrase(GestionTraduction.Traduire("COMMENTAIRE"), helveticaBold))
                    cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
                    cell.VerticalAlignment = 5
                    cell.Border = 0
                    cell.PaddingTop = 5
                    cell.PaddingBottom = 5
                    headerTable.AddCell(cell)

                    ' The comment row shows the text returned by GetConseilIncorporation.
                    cell = New PdfPCell(New Phrase(_produitEnCours.GetConseilIncorporation, helvetica))
                    cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
                    cell.VerticalAlignment = 5
                    cell.Border = 0
                    cell.PaddingTop = 5
                    cell.PaddingBottom = 5
                    headerTable.AddCell(cell)
                End If

                'Minéral
                If (_produitEnCours.Location = Location.ELEVEUR) AndAlso _produitEnCours.MineralProprietes.TypeMineral = TypeMineral.MineralALaCarte AndAlso Not IsNothing(_produitEnCours.MineralProprietes.MineralALaCarte.Posologie) Then
                    'posologie
                    cell = New PdfPCell(New Phrase(GestionTraduction.Traduire("POSOLOGIE") & " " & GestionTraduction.Traduire("g/animal/j"), helveticaBold))
                    ' The dosage row appears only for ELEVEUR products whose mineral type is
                    ' MineralALaCarte and has a dosage set. Its label joins two separately
                    ' translated parts.
                    cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
                    cell.VerticalAlignment = 5
                    cell.Border = 0
                    cell.PaddingTop = 5
                    cell.PaddingBottom = 5
                    headerTable.AddCell(cell)
                    cell = New PdfPCell(New Phrase(_produitEnCours.MineralProprietes.MineralALaCarte.Posologie, helvetica))
                    cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
                    cell.VerticalAlignment = 5
                    cell.Border = 0
                    cell.PaddingTop = 5
                    cell.PaddingBottom = 5
                    headerTable.AddCell(cell)
                End If
                ' Writes every row (0 through -1, meaning up to the last row) with the table's
                ' top-left corner at x = 5 mm and y = 40 mm.
                headerTable.WriteSelectedRows(0, -1, ConvertX(5), ConvertY(40), canvas)

                'Tableau secondaire
                headerTempTable = New PdfPTable(4)
                ' The nutrient table is half the page minus 15 mm wide, so it fits beside the left
                ' table. Its four columns share that width 10:2:3:3, so a 180 pt table gives
                ' columns of 100, 20, 30 and 30 pt.
                headerTempTable.TotalWidth = (doc.PageSize.Width / 2) - Utilities.MillimetersToPoints(15) 'Ajustement de la largeur du tableau remis à 15mm au lieu de 10mm (21/08/2019) Correction ticket 6226

                headerTempTable.SetWidths(New Single() {10, 2, 3, 3})
                helvetica.Size = 10
                helveticaBold.Size = 10
                cell = New PdfPCell(New Phrase(GestionTraduction.Traduire("Nutriment"), helveticaBold))
                cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
                cell.VerticalAlignment = 5
                headerTempTable.AddCell(cell)

                ' Header of the column where MS-based nutrients are marked with X; its text comes
                ' from GestionDonnees.RenvoieNom.
                cell = New PdfPCell(New Phrase(GestionDonnees.RenvoieNom(1, "NUTRIMENT", "", "", "", False, True, False, "ABBREVIATION"), helveticaBold))

                cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
                cell.VerticalAlignment = 5
                headerTempTable.AddCell(cell)
                cell = New PdfPCell(New Phrase(GestionTraduction.Traduire("Valeur"), helveticaBold))
                cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
                cell.VerticalAlignment = 5
                headerTempTable.AddCell(cell)

                cell = New PdfPCell(New Phrase(GestionTraduction.Traduire("Unité/kg"), helveticaBold))
                cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
                cell.VerticalAlignment = 5
                headerTempTable.AddCell(cell)
                ' Body rows use 7 pt, after the 10 pt header row.
                helvetica.Size = 7
                helveticaBold.Size = 7
                For Each nutriment As NutrimentProduit In _produitEnCours.ListeNutriments
                    ' Null nutriments and those whose Etat is not Visible are skipped entirely, so
                    ' every printed row still gets all four cells.
                    If Not (IsNothing(nutriment) OrElse nutriment.Etat.Visible <> Visibility.Visible) Then
                        'nom
                        cell = New PdfPCell(New Phrase(nutriment.Nom, helveticaBold))
                        cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
                        cell.VerticalAlignment = 5
                        headerTempTable.AddCell(cell)
                        'Ms
                        Dim ms As String
                        ms = String.Empty
                        ' A missing Ms flag is written back to the nutriment as True. Printing
                        ' therefore changes the product's data, and such a nutriment is shown with
                        ' X.
                        If IsNothing(nutriment.Ms) Then nutriment.Ms = True
                        If nutriment.Ms Then
                            ms = "X"
                        End If
                        cell = New PdfPCell(New Phrase(ms, helvetica))
                        cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
                        cell.VerticalAlignment = 5
                        headerTempTable.AddCell(cell)

                        'valeur
                        cell = New PdfPCell(New Phrase(Arrondi(Val(nutriment.Valeur)), helvetica))
                        cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_RIGHT
                        cell.VerticalAlignment = 5
                        headerTempTable.AddCell(cell)

                        ' An empty cell is still added when there is no unit, which keeps the row
                        ' at four cells.
                        If Not (nutriment.NomUnite = "") Then
                            cell = New PdfPCell(New Phrase(nutriment.NomUnite, helvetica))
                        Else
                            cell = New PdfPCell(New Phrase("", helvetica))
                        End If
                        cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_RIGHT
                        cell.VerticalAlignment = 5
                        headerTempTable.AddCell(cell)
                    End If
                Next

                ' Placed at ConvertX(10) plus half the page width and at the same top as the left
                ' table, so the two tables sit side by side.
                headerTempTable.WriteSelectedRows(0, -1, ((ConvertX(10)) + ((doc.PageSize.Width) / 2)), ConvertY(40), canvas)

                'Insertion du logo JALVELIO'
                If Not GestionInterfaces.ApplicationJalveLio.Icownic Then
                    ' The logo is skipped when Icownic is set or when GetURL returns no address.
                    Dim url As Uri = GetURL()
                    If Not IsNothing(url) Then
                        Dim logo As Image = Image.GetInstance(url)
                        'Redimentionnage de l'image en adéquation avec le format A5 (01/10/2019) Correction ticket 6275
                        logo.ScaleToFit(doc.PageSize.Width, doc.PageSize.Width * logo.Height / logo.Width)
                        logo.SetAbsolutePosition((doc.PageSize.Width - logo.ScaledWidth) / 2, 0.0F)
                        doc.Add(logo)
                    End If
                End If
                ' Closing completes the PDF before Process.Start hands it to the system's default
                ' viewer. Any exception in this method is logged and not rethrown, so
                ' ImprimerFichierPDF sees a normal return.
                doc.Close()
                Mouse.OverrideCursor = Cursors.Arrow

                Process.Start(nomFichierPDF)

            Catch ex As Exception
                Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod())
                Mouse.OverrideCursor = Cursors.Arrow
            End Try

        End Sub

    End Class

End Namespace
