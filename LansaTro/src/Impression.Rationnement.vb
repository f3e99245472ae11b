' Draws ration printouts into PDF files with iTextSharp, using the module's shared document,
' writer, canvas and fonts, and placing text through ConvertX and ConvertY from millimetre
' coordinates. ImprimerTableauRation draws one step's products as a captioned three-column table
' (fresh mass, dry mass) at a button's scaled position and returns the table's height. It draws on
' the module's canvas, so that canvas must already be set when it is called. ImprimerRationnement
' picks a free temporary file name, builds a one-page A4 report with a summary table and an
' optional logo, then opens the file.
Imports iTextSharp.text.pdf
Imports iTextSharp.text
Imports System.IO
Imports System.Windows.Input

Partial Module Impression


    'Tableau 3 colonnes
    Private Function ImprimerTableauRation(ByVal myBouton As ModeleBouton, ByVal etape As EtapeCalcul, ByVal texte As String) As Single
        ' Draws the caption and then the table for one calculation step. It returns the table
        ' height in millimetres so the caller can place what comes after it. Any exception is
        ' logged and gives a fixed height of 30 instead.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try

            canvas.SetFontAndSize(bf_helv_bold_italic, 14 * myBouton.Ech)
            ' The font size is converted to millimetres and added to Ypos, which offsets the
            ' caption by one line height.
            Dim tailleTexte As Single = Utilities.PointsToMillimeters(14 * myBouton.Ech)
            AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, texte, ConvertX(CSng(myBouton.Xpos + (2.5 * myBouton.Ech))), ConvertY(CSng(myBouton.Ypos + 0 * myBouton.Ech + tailleTexte)), 0)

            'Initialisation
            Dim etapeTmp As EtapeCalcul = etape
            Dim nbColonnes As Integer = 3
            Dim hauteurTotale As Single
            ' TotalWidth must be set for WriteSelectedRows to lay out the table. The relative
            ' widths below split the 80 mm into 48, 16 and 16 mm.
            Dim tableau_3_Colonnes As New PdfPTable(nbColonnes) With {.TotalWidth = Utilities.MillimetersToPoints(80)}
            Dim WidthCells() As Single = {0.6F, 0.2F, 0.2F}
            tableau_3_Colonnes.SetWidths(WidthCells)

            'Affichage du total de la quantité de matière brute avec 1 chiffre après la virgule
            Dim quantite_Mb_Totale As Single = 0
            ' Val reads only the leading number and ignores the culture, so "12.5" gives 12.5,
            ' "1,5" gives 1 and a non-numeric string gives 0. The fresh-mass total is summed here,
            ' while the dry-mass total is summed in the row loop below.
            For Each produitX As ProduitCalcul In etapeTmp.Donnees.ListeProduitCumulee
                quantite_Mb_Totale += Val(produitX.Quantite_MB)
            Next

            'Affichage de l'en-tête
            helveticaBold.Size = 7.8 * myBouton.Ech
            ' Cells fill the table left to right and wrap every three cells, so these three
            ' headers make up the first row.
            Dim cell_compo_3_Colonnes As New PdfPCell(New Phrase(TraitementChaines.Traduire("Composition", False, False, ""), helveticaBold))
            tableau_3_Colonnes.AddCell(cell_compo_3_Colonnes)
            Dim cell_Masse_MB_3_Colonnes As New PdfPCell(New Phrase(TraitementChaines.Traduire("kg MB", False, False, ""), helveticaBold))
            tableau_3_Colonnes.AddCell(cell_Masse_MB_3_Colonnes)
            'Gestion de la masse de matiere seche (MS)
            Dim cell_Masse_MS_3_Colonnes As New PdfPCell(New Phrase(TraitementChaines.Traduire("kg MS", False, False, ""), helveticaBold))
            tableau_3_Colonnes.AddCell(cell_Masse_MS_3_Colonnes)

            'Affichage des éléments du tableau pour chaque produit calculé
            helvetica.Size = 8 * myBouton.Ech

            'Affichage de la masse
            Dim masseMSTotale As Single = 0
            Dim qteDecimal As Integer
            Dim formatDecimales As String

            'La liste a été précédament cumulée
            Dim liste As List(Of ProduitCalcul) = etapeTmp.Donnees.ListeProduitCumulee

            'Pour tous ses éléments
            For Each produitX As ProduitCalcul In liste
                ' Decimal places come from each product's category. For example, 2 gives the
                ' format "###0.00", so 3.456 prints as "3.46". A negative count makes New String
                ' throw, which sends the method to its fallback height of 30.
                qteDecimal = produitX.ProduitX.CategorieX.Nb_decimales
                formatDecimales = New String("0"c, qteDecimal)

                'Nom du produit
                tableau_3_Colonnes.AddCell(New PdfPCell(New Phrase(produitX.ProduitX.Nom, helvetica)))
                'Quantité de matière brute
                Dim cellule_3_Colonnes As New PdfPCell(New Phrase(Format(Val(produitX.Quantite_MB), "###0." & formatDecimales), helvetica))
                cellule_3_Colonnes.HorizontalAlignment = iTextSharp.text.Element.ALIGN_RIGHT
                tableau_3_Colonnes.AddCell(cellule_3_Colonnes)
                'Quantité de matière sèche (MS)
                cellule_3_Colonnes = New PdfPCell(New Phrase(Format(Val(produitX.Quantite_MS), "###0." & formatDecimales), helvetica))
                cellule_3_Colonnes.HorizontalAlignment = iTextSharp.text.Element.ALIGN_RIGHT
                tableau_3_Colonnes.AddCell(cellule_3_Colonnes)
                ' Uses the same Val parsing as the fresh-mass total, so both totals treat
                ' unreadable quantities as 0.
                masseMSTotale += Val(produitX.Quantite_MS)
            Next

            'Affichage de la masse totale 
            tableau_3_Colonnes.AddCell(New PdfPCell(New Phrase(TraitementChaines.Traduire("Total MB et MS", False, False, ""), helveticaBold)))


            Dim cellule_totale_kg_MB_MS As PdfPCell
            ' Totals under 1 kg get two decimals and others get one, so 0.456 prints as "0.46" and
            ' 12.34 as "12.3".
            If quantite_Mb_Totale < 1 Then
                cellule_totale_kg_MB_MS = New PdfPCell(New Phrase(Format(quantite_Mb_Totale, "###0.00"), helvetica))
            Else
                cellule_totale_kg_MB_MS = New PdfPCell(New Phrase(Format(quantite_Mb_Totale, "###0.0"), helvetica))
            End If

            cellule_totale_kg_MB_MS.HorizontalAlignment = iTextSharp.text.Element.ALIGN_RIGHT
            tableau_3_Colonnes.AddCell(cellule_totale_kg_MB_MS)

            If masseMSTotale < 1 Then
                cellule_totale_kg_MB_MS = New PdfPCell(New Phrase(Format(masseMSTotale, "###0.00"), helvetica))
            Else
                cellule_totale_kg_MB_MS = New PdfPCell(New Phrase(Format(masseMSTotale, "###0.0"), helvetica))
            End If

            cellule_totale_kg_MB_MS.HorizontalAlignment = iTextSharp.text.Element.ALIGN_RIGHT
            tableau_3_Colonnes.AddCell(cellule_totale_kg_MB_MS)

            'Affichage du contenu du tableau
            tableau_3_Colonnes.WriteSelectedRows(0, -1, ConvertX(CSng(myBouton.Xpos + 2.5)), ConvertY(CSng(myBouton.Ypos + 7.5)), canvas)

            'Calcul de la hauteur totale du tableau
            hauteurTotale = 0
            ' Row heights are read after the rows have been written, when they are laid out for
            ' the fixed width. The sum is then converted from points back to millimetres.
            For row As Integer = 0 To tableau_3_Colonnes.Rows.Count - 1
                hauteurTotale += tableau_3_Colonnes.GetRowHeight(row)
            Next


            'Renvoie de la hauteur totale du tableau
            Return Utilities.PointsToMillimeters(hauteurTotale)
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return 30
        End Try
    End Function

    Public Sub ImprimerRationnement(tableauRationnement As List(Of BilanRationnement), poids As Integer, qteColonnes As Integer, listeTitres As List(Of String))
        ' Produces the ration report on one A4 page: the date at top right, a centred title and
        ' reference weight, the summary table, and the logo at the bottom. qteColonnes has to
        ' equal 2 plus the number of titles, and also 2 plus the number of non-null values in each
        ' row. Cells simply wrap, so any mismatch shifts the columns.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim fichierOK As Boolean = False
        Dim nFich As Integer = 0
        Dim fs As FileStream = Nothing
        ' nomFichier records the name that actually opened, so that Process.Start later opens that
        ' same file.
        Dim nomFichier As String = REP_TEMP + "file.pdf"
        ' Each failed open of an existing file moves on to the next numbered name, so the output
        ' goes to file.pdf, then file1.pdf, file2.pdf and so on, until a stream opens.
        While fichierOK = False
            Try
                If nFich = 0 Then
                    ' FileMode.Create overwrites an existing file. Opening fails while another
                    ' program still holds that file, for example a viewer showing an earlier
                    ' printout.
                    fs = New FileStream(REP_TEMP + "file.pdf", FileMode.Create)
                    nomFichier = REP_TEMP + "file.pdf"
                Else
                    fs = New FileStream(REP_TEMP + "file" & nFich & ".pdf", FileMode.Create)
                    nomFichier = REP_TEMP + "file" & nFich & ".pdf"
                End If
                fichierOK = True
            Catch ex As Exception
                'En cas d'erreur c'est qu'un fichier est déjà ouvert
                ' Any other failure, such as a missing folder, is reported and nothing is printed.
                If Not File.Exists(If(nFich = 0, REP_TEMP + "file.pdf", REP_TEMP + "file" & nFich & ".pdf")) Then
                    Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                    Exit Sub
                End If
                fichierOK = False
                nFich = nFich + 1
            End Try
        End While

        Mouse.OverrideCursor = Cursors.Wait

        doc = New Document(PageSize.A4)
        ' The writer sends the PDF to fs. Closing the document flushes it and, by default, also
        ' closes fs.
        pdfWriter = PdfWriter.GetInstance(doc, fs)

        doc.Open()

        ' canvas is the shared module field that the text and table drawing below all use.
        canvas = pdfWriter.DirectContent

        doc.NewPage()


        'Affichage de la date avec mise en forme
        canvas.SetFontAndSize(bf_helv, 8)
        Dim taille As Single = Utilities.PointsToMillimeters(8)
        Dim texte As String

        ' Only French gets a full sentence. Every other language gets the date and time separated
        ' by spaces, with nothing translated.
        If LANGUE_ABBR = "FR" Then
            texte = "Imprimé le " & Format(Now, "dd/MM/yyyy") & " à " & Format(Now, "HH:mm")
        Else
            texte = Format(Now, "dd/MM/yyyy") & "   " & Format(Now, "HH:mm")
        End If
        ' The text is measured so it can be right-aligned with a 5 mm margin. On a page about 210
        ' mm wide, a 30 mm string starts at about 175 mm.
        Dim largeur As Single = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(texte, True))
        AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, texte, ConvertX(Utilities.PointsToMillimeters(doc.PageSize.Width) - largeur - 5), ConvertY(5 + taille), 0)

        'Affichage du titre
        canvas.SetFontAndSize(bf_helv_bold, 16)
        taille = Utilities.PointsToMillimeters(16)
        texte = TraitementChaines.Traduire("BILAN RATIONNEMENT", False, False, "")
        largeur = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(texte, True))
        ' Centred horizontally: x is half of the page width minus the text width.
        AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, texte, ConvertX((Utilities.PointsToMillimeters(doc.PageSize.Width) - largeur) / 2), ConvertY(10 + taille), 0)

        'Affichage du poids
        canvas.SetFontAndSize(bf_helv, 14)
        taille = Utilities.PointsToMillimeters(14)
        texte = TraitementChaines.Traduire("Poids référence : ", False, False, "") & poids
        largeur = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(texte, True))
        AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, texte, ConvertX((Utilities.PointsToMillimeters(doc.PageSize.Width) - largeur) / 2), ConvertY(18 + taille), 0)


        ' Only 5, 6 or 7 columns get custom widths, where the first column is twice as wide as the
        ' others. Any other count keeps equal widths.
        Dim tableau As New PdfPTable(qteColonnes)
        tableau.TotalWidth = doc.PageSize.Width * 0.9

        With tableau
            Select Case qteColonnes
                Case 5 : .SetWidths({2.0F, 1.0F, 1.0F, 1.0F, 1.0F})
                Case 6 : .SetWidths({2.0F, 1.0F, 1.0F, 1.0F, 1.0F, 1.0F})
                Case 7 : .SetWidths({2.0F, 1.0F, 1.0F, 1.0F, 1.0F, 1.0F, 1.0F})
            End Select
        End With

        helvetica.Size = 8
        helveticaBold.Size = 8

        'Affichage du titre en kg MB
        Dim cell As New PdfPCell(New Phrase(TraitementChaines.Traduire("Composition en kg MB", False, False, ""), helveticaBold))
        cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
        cell.VerticalAlignment = iTextSharp.text.Element.ALIGN_CENTER
        tableau.AddCell(cell)

        'Affichage des entêtes de colonne 
        cell = New PdfPCell(New Phrase(TraitementChaines.Traduire("Mélange", False, False, ""), helveticaBold))
        cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
        cell.VerticalAlignment = iTextSharp.text.Element.ALIGN_CENTER
        tableau.AddCell(cell)

        ' With one title per value column, the label, the "Mélange" header and these titles fill
        ' exactly one header row.
        For Each titre In listeTitres
            cell = New PdfPCell(New Phrase(titre, helveticaBold))
            cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
            cell.VerticalAlignment = iTextSharp.text.Element.ALIGN_CENTER
            tableau.AddCell(cell)
        Next

        'Affichage du tableau
        For Each ligneDeTableau As BilanRationnement In tableauRationnement
            ' The row label is bold and right-aligned, while the header row above is left-aligned.
            cell = New PdfPCell(New Phrase(ligneDeTableau.Nom, helveticaBold))
            cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_RIGHT
            cell.VerticalAlignment = iTextSharp.text.Element.ALIGN_CENTER
            tableau.AddCell(cell)

            ' "#0.#" shows at most one decimal, so 12.34 prints as "12.3" and 5.0 as "5".
            cell = New PdfPCell(New Phrase(Format(ligneDeTableau.QuantiteMelange, "#0.#"), helvetica))
            cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_RIGHT
            cell.VerticalAlignment = iTextSharp.text.Element.ALIGN_CENTER
            tableau.AddCell(cell)

            'Valeur 1
            If IsNothing(ligneDeTableau.Valeur1) = False Then
                ' A null value adds no cell rather than an empty one, which shifts that row's
                ' later cells. Since there are only five values, a row can hold at most seven
                ' cells.
                cell = New PdfPCell(New Phrase(Format(ligneDeTableau.Valeur1, "#0.#"), helvetica))
                cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_RIGHT
                cell.VerticalAlignment = iTextSharp.text.Element.ALIGN_CENTER
                tableau.AddCell(cell)
            End If

            'Valeur 2
            If IsNothing(ligneDeTableau.Valeur2) = False Then
                cell = New PdfPCell(New Phrase(Format(ligneDeTableau.Valeur2, "#0.#"), helvetica))
                cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_RIGHT
                cell.VerticalAlignment = iTextSharp.text.Element.ALIGN_CENTER
                tableau.AddCell(cell)
            End If

            'Valeur 3
            If IsNothing(ligneDeTableau.Valeur3) = False Then
                cell = New PdfPCell(New Phrase(Format(ligneDeTableau.Valeur3, "#0.#"), helvetica))
                cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_RIGHT
                cell.VerticalAlignment = iTextSharp.text.Element.ALIGN_CENTER
                tableau.AddCell(cell)
            End If

            'Valeur 4
            If IsNothing(ligneDeTableau.Valeur4) = False Then
                cell = New PdfPCell(New Phrase(Format(ligneDeTableau.Valeur4, "#0.#"), helvetica))
                cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_RIGHT
                cell.VerticalAlignment = iTextSharp.text.Element.ALIGN_CENTER
                tableau.AddCell(cell)
            End If

            'Valeur 5
            If IsNothing(ligneDeTableau.Valeur5) = False Then
                cell = New PdfPCell(New Phrase(Format(ligneDeTableau.Valeur5, "#0.#"), helvetica))
                cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_RIGHT
                cell.VerticalAlignment = iTextSharp.text.Element.ALIGN_CENTER
                tableau.AddCell(cell)
            End If
        Next

        ' x is the 5% margin in points and y is 40 mm from the top after conversion. A last row
        ' with missing cells is not complete, so it is not written.
        tableau.WriteSelectedRows(0, -1, doc.PageSize.Width * 0.1 / 2, ConvertY(40), canvas)

        'Affichage du logo
        Dim chemin As Uri = GetURL()

        If Not IsNothing(chemin) Then
            ' The logo is scaled to the page width with its aspect ratio kept, then centred at the
            ' bottom edge, where y is 0.
            Dim logo As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(chemin)
            logo.ScaleToFit(doc.PageSize.Width, doc.PageSize.Width * logo.Height / logo.Width)
            logo.SetAbsolutePosition((doc.PageSize.Width - logo.ScaledWidth) / 2, 0)
            doc.Add(logo)
        End If

        ' Closing writes the finished PDF so the file is complete before it is opened.
        doc.Close()

        Mouse.OverrideCursor = Cursors.Arrow

        Try
            ' Opens the file with the program associated with .pdf. A failure here is only logged,
            ' and the file stays in the temporary folder.
            Process.Start(nomFichier)
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

    End Sub

End Module
