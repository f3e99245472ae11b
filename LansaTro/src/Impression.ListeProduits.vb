' Builds an A4 PDF listing the products of one location level and opens it with the system's
' default handler; two private helpers also read calculation data and indicator codes for the
' ration held in RationEnCours. The print routine runs in a fixed order: open the output stream,
' create the shared doc, pdfWriter and canvas, stamp the date and title, build a PdfPTable with
' its header row, add one row per product, write the table in page-sized slices, close the
' document and launch the file. The helpers take no part in printing; they only depend on
' RationEnCours and its model being loaded.
Option Explicit On

Imports System.IO
Imports System.Data.SqlServerCe
Imports Microsoft.Win32
Imports System.Windows.Forms.AxHost
Imports System.Windows.Input
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.html
Imports LansaTro.BaseRepository


Partial Module Impression

    ''' <summary> Imprime la liste des produits présents dans la BDD SQL Compact </summary>
    Public Sub ImprimerListeProduits(ByVal typeProduit As Declarations.Location)

        Mouse.OverrideCursor = Cursors.Wait
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        'Création du fichier de sortie
        Dim OK = False
        Dim i = 0
        Dim fluxDeSortie As FileStream = Nothing
        Dim REP_OUT_final As String = REP_TEMP & "file.pdf"
        ' If an existing file cannot be overwritten (for example because an earlier copy is still open in a
        ' viewer), i is raised and file1.pdf, file2.pdf… are tried in turn. REP_OUT_final keeps
        ' the name that actually opened, because that is the file launched at the end.
        While Not OK = True
            Try
                If i = 0 Then
                    fluxDeSortie = New FileStream(REP_TEMP & "file.pdf", FileMode.Create)
                    REP_OUT_final = REP_TEMP & "file.pdf"
                Else
                    fluxDeSortie = New FileStream(REP_TEMP & "file" & i & ".pdf", FileMode.Create)
                    REP_OUT_final = REP_TEMP & "file" & i & ".pdf"
                End If
                OK = True
            Catch ex As Exception
                OK = False
                ' A failure on a file that does not exist yet is not a file held open elsewhere,
                ' so the routine stops there instead of trying the next name forever.
                If Not File.Exists(If(i = 0, REP_TEMP & "file.pdf", REP_TEMP & "file" & i & ".pdf")) Then
                    Mouse.OverrideCursor = Cursors.Arrow
                    ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                    Exit Sub
                End If
                i = i + 1
            End Try
        End While

        Mouse.OverrideCursor = Cursors.Wait

        ' Création du document PDF
        doc = New iTextSharp.text.Document(PageSize.A4)
        ' doc, pdfWriter and canvas are module-level fields, so they are replaced here and other
        ' routines in the module draw through the same canvas.
        pdfWriter = PdfWriter.GetInstance(doc, fluxDeSortie)

        ' Ouverture du document
        doc.Open()
        canvas = pdfWriter.DirectContent

        ' Création de la page
        doc.NewPage()

        canvas.SetFontAndSize(bf_helv, 8)
        Dim size As Single = iTextSharp.text.Utilities.PointsToMillimeters(8)
        Dim txt As String
        If LANGUE_ABBR = "FR" Then
            txt = "Imprimé le " & Format(Now, "dd/MM/yyyy") & " à " & Format(Now, "HH:mm")
        Else
            txt = Format(Now, "dd/MM/yyyy") & "   " & Format(Now, "HH:mm")
        End If
        ' The width is converted to millimetres so the stamp can end 5 mm from the right edge;
        ' positions are worked out in millimetres before ConvertX and ConvertY receive them.
        Dim width As Single = iTextSharp.text.Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(txt, True))
        AddTextAligned(0, txt, ConvertX(iTextSharp.text.Utilities.PointsToMillimeters(doc.PageSize.Width) - width - 5), ConvertY(5 + size), 0)

        ' Ecriture du titre
        canvas.SetFontAndSize(bf_helv_bold, 16)
        size = iTextSharp.text.Utilities.PointsToMillimeters(16)
        Select Case typeProduit
            Case Declarations.Location.ELEVEUR
                txt = Traduire("Liste des produits des éleveurs", False, False, "")
            Case Declarations.Location.REGIONAL
                If GestionInterfaces.ApplicationJalveLio.Icownic Then
                    txt = Traduire("Liste des produits des clients", False, False, "")
                Else
                    txt = Traduire("Liste des produits régionaux", False, False, "")
                End If
            Case Declarations.Location.NATIONAL
                txt = Traduire("Liste des produits nationaux", False, False, "")
            Case Declarations.Location.MONDIAL
                txt = Traduire("Liste des produits mondiaux", False, False, "")
        End Select
        width = iTextSharp.text.Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(txt, True))
        ' Centring: the title starts at half of (page width minus text width), all in millimetres.
        AddTextAligned(0, txt, ConvertX((iTextSharp.text.Utilities.PointsToMillimeters(doc.PageSize.Width) - width) / 2), ConvertY(10 + size), 0)

        Dim table As iTextSharp.text.pdf.PdfPTable
        Select Case typeProduit
            Case Declarations.Location.ELEVEUR
                ' The column count must match the header cells added below: 5 for breeders, 4 for
                ' regional and national (no breeder column), 3 for worldwide (no breeder and no
                ' price).
                table = New iTextSharp.text.pdf.PdfPTable(5)
                table.TotalWidth = doc.PageSize.Width - ConvertX(20)
                'définition de la taille des colonnes
                table.SetWidths(New Single() {1, 5, 5, 5, 1})
            Case Declarations.Location.REGIONAL, Declarations.Location.NATIONAL
                table = New iTextSharp.text.pdf.PdfPTable(4)
                table.TotalWidth = doc.PageSize.Width - ConvertX(20)
                'définition de la taille des colonnes
                table.SetWidths(New Single() {1, 5, 5, 1})
            Case Declarations.Location.MONDIAL
                table = New iTextSharp.text.pdf.PdfPTable(3)
                table.TotalWidth = doc.PageSize.Width - ConvertX(20)
                'définition de la taille des colonnes
                table.SetWidths(New Single() {1, 5, 5})
            Case Else
                table = New iTextSharp.text.pdf.PdfPTable(1)
        End Select

        ' helvetica and helveticaBold are shared font objects, so the size set here (10 for
        ' headers, 8 for rows further down) stays in effect for later users of these fonts.
        helvetica.Size = 10
        helveticaBold.Size = 10
        'création des titres de colonnes pour le tableau 
        For Each titre In New String() {"№", "Libellé", "Type", "Eleveur", "Prix"}
            ' Both tests together skip "Eleveur" unless breeders are listed and skip "Prix" for
            ' worldwide products, giving the same columns as the table created above.
            If titre <> "Eleveur" Or typeProduit = Declarations.Location.ELEVEUR Then
                If titre <> "Prix" Or typeProduit <> Declarations.Location.MONDIAL Then
                    Dim cell As PdfPCell = New PdfPCell(New Phrase(Traduire(titre, False, False, ""), helveticaBold))
                    cell.HorizontalAlignment = PdfPCell.ALIGN_LEFT
                    cell.VerticalAlignment = PdfPCell.ALIGN_MIDDLE
                    cell.Border = PdfPCell.TOP_BORDER + PdfPCell.LEFT_BORDER
                    If titre = "Prix" Then
                        cell.Border = PdfPCell.TOP_BORDER + PdfPCell.LEFT_BORDER + PdfPCell.RIGHT_BORDER
                    End If
                    ' For worldwide lists "Type" is the last column, so it takes the right border
                    ' that "Prix" has elsewhere.
                    If typeProduit = Declarations.Location.MONDIAL And titre = "Type" Then
                        cell.Border = PdfPCell.TOP_BORDER + PdfPCell.LEFT_BORDER + PdfPCell.RIGHT_BORDER
                    End If
                    cell.PaddingTop = 5
                    cell.PaddingBottom = 5
                    table.AddCell(cell)
                End If
            End If
        Next

        ' Declared without a type, so the list and its items are late-bound: each item must expose
        ' Nom, CategorieX and Prix_kg, and EleveurX for breeders, or the member access fails at
        ' run time.
        Dim listeElements
        Select Case typeProduit
            Case Declarations.Location.ELEVEUR
                listeElements = ProduitRepository.GetListeElements(False, True, False, False)
            Case Declarations.Location.REGIONAL
                listeElements = ProduitRegionalRepository.GetListeElementsParam(False, CODE_REGION_BASE, True, False)
            Case Declarations.Location.NATIONAL
                listeElements = (From el As ProduitNational In db.ProduitNational _
                                        Where el.Code_pays = CODE_PAYS_BASE And el.Obsolete = False Select el).OrderBy(Function(el) el.Nom).ToList
            Case Declarations.Location.MONDIAL
                listeElements = ProduitMondialRepository.GetListeElements(False, False)
            Case Else
                listeElements = Nothing
        End Select

        'Ajout des données au tableau
        helvetica.Size = 8
        helveticaBold.Size = 8
        ' Ecriture des lignes de la grille
        Dim id As Integer = 1
        For Each element In listeElements

            'Code élement
            Dim cell As PdfPCell = New PdfPCell(New Phrase(CStr(id), helvetica))
            cell.HorizontalAlignment = PdfPCell.ALIGN_LEFT
            cell.VerticalAlignment = PdfPCell.ALIGN_MIDDLE
            table.AddCell(cell)

            'Nom de l'élement
            cell = New PdfPCell(New Phrase(CStr(element.Nom), helvetica))
            cell.HorizontalAlignment = PdfPCell.ALIGN_LEFT
            cell.VerticalAlignment = PdfPCell.ALIGN_MIDDLE
            table.AddCell(cell)

            'Type de l'élement
            If Not IsNothing(element.CategorieX) Then
                cell = New PdfPCell(New Phrase(CType(element.CategorieX, Categorie).Nom, helvetica))
            Else
                cell = New PdfPCell(New Phrase("", helvetica))
            End If
            cell.HorizontalAlignment = PdfPCell.ALIGN_LEFT
            cell.VerticalAlignment = PdfPCell.ALIGN_MIDDLE
            table.AddCell(cell)

            If typeProduit = Declarations.Location.ELEVEUR Then
                'Eleveur de l'élement
                If Not IsNothing(element.EleveurX) Then
                    cell = New PdfPCell(New Phrase(CStr(element.EleveurX.Nom_exploitation), helvetica))
                Else
                    cell = New PdfPCell(New Phrase("", helvetica))
                End If
                cell.HorizontalAlignment = PdfPCell.ALIGN_LEFT
                cell.VerticalAlignment = PdfPCell.ALIGN_MIDDLE
                table.AddCell(cell)
            End If

            ' Prices are printed with two decimals, for example 3.5 becomes "3.50".
            If typeProduit <> Declarations.Location.MONDIAL Then
                'Prix de l'élement
                cell = New PdfPCell(New Phrase(Format(element.Prix_kg, "0.00"), helvetica))
                cell.HorizontalAlignment = PdfPCell.ALIGN_LEFT
                cell.VerticalAlignment = PdfPCell.ALIGN_MIDDLE
                table.AddCell(cell)
            End If

            id = id + 1
        Next

        '' Ecriture du tableau
        Dim nbLignesParPages As Integer = 60
        ' Breeder rows hold one more column, and the page takes 50 of them instead of 60.
        If typeProduit = Declarations.Location.ELEVEUR Then
            nbLignesParPages = 50
        End If
        If listeElements.Count > nbLignesParPages Then
            ' Example with 130 products and 60 per page: iMax is 2. Slice 0 writes table rows 1 to
            ' 60, slice 1 writes rows 61 to 120, and slice 2 caps indMax at 130 and writes rows
            ' 121 to 130.
            Dim iMax As Integer = CInt(listeElements.Count \ nbLignesParPages)
            For i = 0 To iMax
                Dim indMax As Integer = (i * nbLignesParPages) + nbLignesParPages
                If listeElements.Count < indMax Then
                    indMax = listeElements.Count
                End If
                ' Row 0 is the header, so it is written again at the top of every page. The data
                ' follows 5 mm lower. The end index passed to WriteSelectedRows is exclusive,
                ' which is why 1 is added to indMax.
                table.WriteSelectedRows(0, 1, ConvertX(10), ConvertY(25), canvas)
                table.WriteSelectedRows((i * nbLignesParPages) + 1, indMax + 1, ConvertX(10), ConvertY(30), canvas)
                ' A new page is only opened while products remain, so no blank page follows the
                ' last slice.
                If indMax < listeElements.Count Then
                    doc.NewPage()
                End If
            Next i
        Else
            ' Short lists fit on one page: -1 writes every row, header included.
            table.WriteSelectedRows(0, -1, ConvertX(10), ConvertY(25), canvas)
        End If

        doc.Close()

        Mouse.OverrideCursor = Cursors.Arrow

        ' Lecture du PDF
        Try
            ' The file that actually opened in the retry loop is launched, not always file.pdf.
            System.Diagnostics.Process.Start(REP_OUT_final)
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

        Mouse.OverrideCursor = Cursors.Arrow

    End Sub

    'Renvoie les données de calcul d'une page modèle de ration
    Private Function RenvoieDonneesModele(ByVal noPage As Integer, Optional ByVal isIndicateurCommun As Boolean = False) As DonneesCalcul
        ' Returns the calculation data shown on one page of the ration model. noPage 0, 1 and 2
        ' select the model's page 1, 2 and 3 settings. Any other value leaves codeEtapePage at 0,
        ' so the step numbered 0 is looked up and, when there is none, step 4.5 is used.
        Dim codeEtapePage As Double
        Dim codeNiveauCI As Integer

        Dim resultats As DonneesCalcul = Nothing
        'récupération des constantes de la page modèle traitée
        If noPage = 0 Then
            codeEtapePage = RationEnCours.ModeleX.Code_etape_page1.Value
            ' Val turns the model's level code into a number so it can be compared with the suffix
            ' of each level code below.
            codeNiveauCI = Val(RationEnCours.ModeleX.Code_niveau_CI_page1)
        End If
        If noPage = 1 Then
            codeEtapePage = RationEnCours.ModeleX.Code_etape_page2.Value
            codeNiveauCI = Val(RationEnCours.ModeleX.Code_niveau_CI_page2)
        End If
        If noPage = 2 Then
            codeEtapePage = RationEnCours.ModeleX.Code_etape_page3.Value
            codeNiveauCI = Val(RationEnCours.ModeleX.Code_niveau_CI_page3)
        End If

        'récupération des données associées au ration modèle
        Dim etapeCalcul As EtapeCalcul = (From rat As EtapeCalcul In RationEnCours.ListeEtapesCalcul Where rat.Numero = codeEtapePage Select rat).SingleOrDefault

        ' Step numbers above 9 hold their data per level, so the level matching the page is picked
        ' unless the common indicator was asked for.
        If (codeEtapePage > 9 AndAlso Not IsNothing(etapeCalcul)) And isIndicateurCommun = False Then

            ' The suffix after the last underscore is compared with the page's level. For "CI_3",
            ' InStrRev gives 3 (1-based) and Substring(3) returns "3", which matches codeNiveauCI
            ' 3.
            resultats = (From niv As NiveauCI In etapeCalcul.ListeNiveauCI Where niv.Code_de_Niveau.Substring(InStrRev(niv.Code_de_Niveau, "_")) = codeNiveauCI Select niv.Donnees).SingleOrDefault

            If IsNothing(resultats) Then
                ' When no level matches, the data of step 4.5 is used.
                etapeCalcul = (From rat As EtapeCalcul In RationEnCours.ListeEtapesCalcul Where rat.Numero = 4.5 Select rat).SingleOrDefault
                resultats = etapeCalcul.Donnees
            End If
        End If
        ' Step 4.5 is also the source when the page's step is missing, or when common indicators
        ' are requested for a step above 9.
        If IsNothing(etapeCalcul) Or (codeEtapePage > 9 And isIndicateurCommun = True) Then
            etapeCalcul = (From rat As EtapeCalcul In RationEnCours.ListeEtapesCalcul Where rat.Numero = 4.5 Select rat).SingleOrDefault
        End If
        If IsNothing(resultats) Then
            resultats = etapeCalcul.Donnees
        End If

        Return resultats

    End Function

    ''' <summary>
    ''' Maps a button code to an indicator code. Any code not listed falls out of the Select and the
    ''' Function returns 0, the default Integer.
    ''' </summary>
    Private Function RenvoieCodeIndicateur(ByVal codeBouton As Integer, ByVal codeProduction As Integer) As Integer
        Select Case codeBouton
            Case 7
                Return 1
            Case 24
                Return 6
            Case 25
                Return 7
            Case 28
                Return 14
            Case 8
                Return 2
            Case 22
                ' The indicator depends on the production type. Productions 5 to 12, 53 and 56 get
                ' 21 and the others get 20, read here from RationEnCours rather than from the
                ' codeProduction argument.
                If RationEnCours.Code_production = 5 Or
                    RationEnCours.Code_production = 6 Or
                    RationEnCours.Code_production = 7 Or
                    RationEnCours.Code_production = 8 Or
                    RationEnCours.Code_production = 53 Or
                    RationEnCours.Code_production = 9 Or
                    RationEnCours.Code_production = 10 Or
                    RationEnCours.Code_production = 11 Or
                    RationEnCours.Code_production = 12 Or
                    RationEnCours.Code_production = 56 Then
                    Return 21
                Else
                    Return 20
                End If
            Case 23
                Return 22
            Case 9
                Return 3
            Case 32
                ' Same production set as button 22, but tested on the codeProduction argument: 24
                ' for those productions, 23 otherwise.
                Select Case codeProduction
                    Case 5, 6, 7, 8, 53, 9, 10, 11, 12, 56
                        Return 24
                    Case Else
                        Return 23
                End Select
            Case 40
                Return 42
            Case 19
                Return 44
            Case 43
                Return 45
            Case 45
                Return 47
            Case 44
                Return 48
            Case 41
                Return 49
            Case 42
                Return 50
            Case 46
                Return 51
            Case 47
                Return 52
        End Select
    End Function

End Module
