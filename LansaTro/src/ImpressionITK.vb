' Renders an ITK as a landscape A4 PDF road book through the shared doc and canvas. SetITK stores
' the ITK. ImprimerFichierPDF then picks a theme colour and a page count from
' Type_itkX.Code_atelier and draws each page with ImprimerPageITK before closing the document.
' Each page combines a header with logo, a framed section title, ration tables from ListeTableaux
' (ImprimerTableITK), comment boxes from ListeCommentaires (ImprimerBlockCommentaires), a product
' strip from ListeProduitsEolia (ImprimerBlockEolia), bottom logos and a dated footer. The lists
' are usually indexed by page number, and every drawing method reads _itkCouleur, so the colour
' must be chosen before any page is drawn.
Imports System
Imports System.Net.Mail
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.DataGrid
Imports System.Windows.Controls.DataGridColumn
Imports System.Windows.Controls.Primitives
Imports System.Windows.Shapes
Imports System.Windows.Resources
Imports System.Windows.Media
Imports System.Windows.Ink
Imports System.Windows.Input
Imports System.Security
Imports System.ComponentModel
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.IO

Public Class ImpressionITK
    Inherits IImpression

    ''' <summary>
    ''' ITK being printed; SetITK must run before ImprimerFichierPDF, whose first Select reads its
    ''' Type_itkX.
    ''' </summary>
    Private _itkEnCours As ITK
    ''' <summary>
    ''' Theme colour set once per document by ImprimerFichierPDF and reused for titles, borders,
    ''' header cells and labels on every page.
    ''' </summary>
    Private _itkCouleur As Color

    ''' <summary>
    ''' Only stores the reference; nothing is drawn until ImprimerFichierPDF runs.
    ''' </summary>
    Public Sub SetITK(ByVal itk As ITK)
        _itkEnCours = itk
    End Sub

    Public Overrides Function GetImpressionName() As String
        Return "fileRoadBook"
    End Function

    ''' <summary>
    ''' Retourne le format du document à créer
    ''' </summary>
    ''' <returns>Reactangle pour indiquer le format</returns>
    Public Overrides Function GetPageRotation() As iTextSharp.text.Rectangle
        ' A4 turned to landscape, so the page width is the long side that the centring and
        ' right-hand footer calculations below rely on.
        Return PageSize.A4.Rotate()
    End Function


    ''' <summary>
    ''' Ajoute une impression de l'ITK à l'impression en cours
    ''' </summary>
    Public Overrides Function ImprimerFichierPDF() As Boolean
        ' Drives the whole document: colour, page count, then one NewPage plus ImprimerPageITK per
        ' page, and finally closes doc.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Déclaration des variables locales
        Dim nbPages As Integer
        Dim hasDonneesCommentaires As Boolean = False
        Dim noPage As Integer = 0


        'Initialisation des couleurs
        Select Case _itkEnCours.Type_itkX.Code_atelier
            Case 1 'vl
                _itkCouleur = Color.FromRgb(117, 175, 219)
            Case 2 'Jb
                Select Case _itkEnCours.Code_race
                    Case 11
                        _itkCouleur = Color.FromRgb(117, 175, 219)
                    Case Else
                        _itkCouleur = Color.FromRgb(205, 146, 29)
                End Select

            Case 3 'bl
                _itkCouleur = Color.FromRgb(205, 146, 29)
            Case 4 'cl 
                _itkCouleur = Color.FromRgb(32, 157, 161)
            Case 5 'va
                _itkCouleur = Color.FromRgb(0, 128, 0)
            Case 6 'bv
                _itkCouleur = Color.FromRgb(205, 146, 29)
            Case 7 'bv2
                _itkCouleur = Color.FromRgb(32, 157, 161)
        End Select

        'Initialisation des tableaux, commentaires et eolia
        Select Case _itkEnCours.Type_itkX.Code_atelier
            Case 1, 2, 5, 6
                nbPages = 2
            Case 3
                nbPages = 1
            Case 4, 7
                nbPages = 3
        End Select

        ' Tableaux Rations
        ' Impression de chaque page
        For noPage = 0 To (nbPages - 1)
            ' A new page is started before each page is drawn, so even the first page goes through
            ' NewPage.
            doc.NewPage()
            ImprimerPageITK(noPage)
        Next
        ' The document is closed here, so no further page can be added by the caller after this
        ' method returns.
        doc.Close()
        Mouse.OverrideCursor = Cursors.Arrow
    End Function

    ''' <summary>
    ''' Ajoute une page de l'ITK à l'impression en cours
    ''' </summary>
    Private Sub ImprimerPageITK(ByVal noPage As Integer)
        ' Draws one complete page for index noPage. Any exception is caught and logged at the end,
        ' so a failure leaves the rest of that page undrawn but the loop in ImprimerFichierPDF
        ' still goes on to the next page.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim fontSize, getFontWidth As Single
            Dim lineCount As Integer
            Dim fichierLogo As Uri
            Dim imageLogo As iTextSharp.text.Image
            Dim pageRect As iTextSharp.text.Rectangle

            Dim texteTxt As String


            ' Nom de l'exploitation
            canvas.SetFontAndSize(bf_helv_bold, 16)
            fontSize = Utilities.PointsToMillimeters(16) 'Essai pour trouver la taille de font correspondante en MM
            ' The baseline is placed at 10 mm plus the font height in millimetres, so the top of
            ' the text sits about 10 mm from the top edge.
            AddTextAligned(0, _itkEnCours.EleveurX.Nom_exploitation, ConvertX(8), ConvertY(10 + fontSize), 0)

            'Titre
            canvas.SetRGBColorFill(_itkCouleur.R, _itkCouleur.G, _itkCouleur.B)
            canvas.SetFontAndSize(bf_helv_bold, 22)
            fontSize = Utilities.PointsToMillimeters(22) 'Essai pour trouver la taille de font correspondante en MM
            texteTxt = Traduire("NUTRI ROAD BOOK", False, False, "")
            getFontWidth = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(texteTxt, True)) 'largeur du texte demandé
            ' Centred horizontally: x = (page width − text width) / 2 in millimetres; with a 297
            ' mm page and an 80 mm title this gives 108.5 mm.
            AddTextAligned(0, texteTxt, ConvertX((Utilities.PointsToMillimeters(doc.PageSize.Width) - getFontWidth) / 2), ConvertY(15 + fontSize), 0)
            ' Fill is reset to black after each coloured text so later text is not drawn in the
            ' theme colour.
            canvas.SetRGBColorFill(0, 0, 0)

            'Logo
            Select Case _itkEnCours.Type_itkX.Code_atelier
                Case 1
                    nomImage = "VL.png"
                Case 2
                    Select Case _itkEnCours.Code_race
                        Case 11
                            nomImage = "VL.png"
                        Case Else
                            nomImage = "JB.jpg"
                    End Select
                Case 3
                    nomImage = "JB.jpg"
                Case 4
                    nomImage = "BL.jpg"
                Case 5
                    nomImage = "CL.jpg"
                Case 6
                    nomImage = "VA.jpg"
                Case 7
                    nomImage = "BV.jpg"
            End Select
            ' The logo block is skipped entirely when the file is absent, so a missing image never
            ' raises here.
            If File.Exists(REP_APPLI & "/Images/Logos/" & nomImage) Then
                fichierLogo = New Uri(REP_APPLI & "/Images/Logos/" & nomImage, UriKind.Absolute)
                imageLogo = iTextSharp.text.Image.GetInstance(fichierLogo)
                ' Fits the image to the full page width while keeping its aspect ratio, since the
                ' height bound is the width times height/width.
                imageLogo.ScaleToFit(doc.PageSize.Width, doc.PageSize.Width * imageLogo.Height / imageLogo.Width)
                ' Centred horizontally, with its top edge 25 mm below the top of the page.
                imageLogo.SetAbsolutePosition((doc.PageSize.Width - imageLogo.ScaledWidth) / 2, ConvertY(Utilities.PointsToMillimeters(imageLogo.ScaledHeight) + 25))
                doc.Add(imageLogo)

                ' The coloured panel is drawn for every value of LOGO_SOCIETE except one.
                If LOGO_SOCIETE <> "CYNOBEX" Then

                    ' The panel runs from the logo's left edge to x = 70 mm, over the logo's full
                    ' scaled height starting 25 mm from the top.
                    Dim cell As New iTextSharp.text.Rectangle((doc.PageSize.Width - imageLogo.ScaledWidth) / 2, ConvertY(25), ConvertX(70), ConvertY(Utilities.PointsToMillimeters(imageLogo.ScaledHeight) + 25))
                    cell.BackgroundColor = New iTextSharp.text.BaseColor(_itkCouleur.R, _itkCouleur.G, _itkCouleur.B)
                    cell.Border = iTextSharp.text.Rectangle.LEFT_BORDER Or iTextSharp.text.Rectangle.RIGHT_BORDER Or iTextSharp.text.Rectangle.TOP_BORDER Or iTextSharp.text.Rectangle.BOTTOM_BORDER
                    pageRect = cell
                    doc.Add(pageRect)
                End If

            End If

            'Cadre container
            Dim cellC As New iTextSharp.text.Rectangle(ConvertX(10), ConvertY(68), ConvertX(Utilities.PointsToMillimeters(doc.PageSize.Width) - 10), ConvertY(180))
            cellC.BorderColor = New iTextSharp.text.BaseColor(_itkCouleur.R, _itkCouleur.G, _itkCouleur.B)
            cellC.Border = iTextSharp.text.Rectangle.LEFT_BORDER Or iTextSharp.text.Rectangle.RIGHT_BORDER Or iTextSharp.text.Rectangle.TOP_BORDER Or iTextSharp.text.Rectangle.BOTTOM_BORDER
            ' The border width is given in millimetres and converted, because Rectangle widths are
            ' expressed in points.
            cellC.BorderWidth = Utilities.MillimetersToPoints(1)
            pageRect = cellC
            doc.Add(pageRect)

            'affichage titre
            canvas.SetRGBColorFill(_itkCouleur.R, _itkCouleur.G, _itkCouleur.B)
            canvas.SetFontAndSize(bf_helv_bold, 14)
            fontSize = Utilities.PointsToMillimeters(14) 'Essai pour trouver la taille de font correspondante en MM
            ' The section title depends on workshop and page. Each page index from
            ' ImprimerFichierPDF has a branch here: codes 1, 2, 5 and 6 use pages 0 and 1, code 3
            ' page 0, and codes 4 and 7 pages 0 to 2.
            Select Case _itkEnCours.Type_itkX.Code_atelier
                Case 1
                    If noPage = 0 Then
                        texteTxt = Traduire("LACTATION", False, False, "")
                    Else
                        texteTxt = Traduire("TARISSEMENT", False, False, "")
                    End If
                Case 2
                    If noPage = 0 Then
                        texteTxt = Traduire("DE LA NAISSANCE A 6 MOIS", False, False, "")
                    Else
                        texteTxt = Traduire("DE 6 MOIS AU VELAGE", False, False, "")
                    End If

                Case 3
                    texteTxt = Traduire("ENGRAISSEMENT", False, False, "")
                Case 4, 7
                    Select Case noPage
                        Case 0
                            texteTxt = Traduire("PREPARATION MISE BAS", False, False, "")
                        Case 1
                            texteTxt = Traduire("LACTATION", False, False, "")
                        Case 2
                            texteTxt = Traduire("FLUSHING", False, False, "")
                    End Select
                Case 5
                    If noPage = 0 Then
                        texteTxt = Traduire("AUTOUR DE LA MISE BAS", False, False, "")
                    Else
                        texteTxt = Traduire("LACTATION", False, False, "")
                    End If
                Case 6
                    If noPage = 0 Then
                        texteTxt = Traduire("ALLAITEMENT", False, False, "")
                    Else
                        texteTxt = Traduire("GESTATION", False, False, "")
                    End If
            End Select
            ' The title width is measured with the 14 pt bold font set just above; the white strip
            ' below depends on this width.
            getFontWidth = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(texteTxt, True)) 'largeur du texte demandé

            'fond blanc texte
            Dim cellB As New iTextSharp.text.Rectangle(ConvertX(14), ConvertY(67), ConvertX(14 + getFontWidth + 3), ConvertY(70))
            cellB.BackgroundColor = New iTextSharp.text.BaseColor(255, 255, 255)
            pageRect = cellB
            doc.Add(pageRect)

            ' The text starts at 15 mm, 1 mm inside the strip that begins at 14 mm; the strip ends
            ' 3 mm past the text width.
            AddTextAligned(0, texteTxt, ConvertX(15), ConvertY(65 + fontSize), 0)

            canvas.SetRGBColorFill(0, 0, 0)

            'Affichage tableaux 
            Select Case _itkEnCours.Type_itkX.Code_atelier
                Case 1
                    If noPage = 0 Then
                        ImprimerTableITK(_itkEnCours.ListeTableaux(0), 15, 200, 73, 150, 0, 0)
                    Else
                        ' The side-by-side tables share the larger item count plus the header row
                        ' so their rows get the same height; with 5 and 7 items, both use 8.
                        lineCount = System.Math.Max(_itkEnCours.ListeTableaux(1).Items.Count, _itkEnCours.ListeTableaux(2).Items.Count) + 1
                        ImprimerTableITK(_itkEnCours.ListeTableaux(1), 15, 100, 73, 150, lineCount, 0)
                        ImprimerTableITK(_itkEnCours.ListeTableaux(2), 110, 195, 73, 150, lineCount, 0)
                    End If
                Case 2
                    If noPage = 0 Then
                        ' Code 2 page 0 starts the table at x = 90, leaving x 15–80 free for the
                        ' "Ration 0-2 mois" comment box drawn further down.
                        ImprimerTableITK(_itkEnCours.ListeTableaux(0), 90, 200, 73, 150, 0, 0)
                    Else
                        ' The two stacked tables share 75 mm of height in proportion to their item
                        ' counts. With 4 and 6 items, the first spans 73 to 73 + 75×4/10 = 103 mm
                        ' and the second starts 2 mm lower, at 105 mm, and runs to 150.
                        lineCount = _itkEnCours.ListeTableaux(1).Items.Count + _itkEnCours.ListeTableaux(2).Items.Count
                        ' When both lists are empty, both tables are skipped, which also keeps the
                        ' divisor above zero.
                        If lineCount > 0 Then
                            ImprimerTableITK(_itkEnCours.ListeTableaux(1), 15, 200, 73, 73 + (75 * _itkEnCours.ListeTableaux(1).Items.Count) / lineCount, 0, 0)
                            ImprimerTableITK(_itkEnCours.ListeTableaux(2), 15, 200, 73 + (75 * _itkEnCours.ListeTableaux(1).Items.Count) / lineCount + 2, 150, 0, 0)
                        End If
                    End If
                Case 3
                    ImprimerTableITK(_itkEnCours.ListeTableaux(noPage), 15, 200, 73, 150, 0, 0)
                Case 4
                    'Pas de table en page 3
                    If noPage < 2 Then
                        ' noPage is passed so ImprimerTableITK can apply the special column layout
                        ' used on page 1 of code 4.
                        ImprimerTableITK(_itkEnCours.ListeTableaux(noPage), 15, 200, 73, 150, 0, noPage)
                    End If
                Case 5
                    If noPage = 0 Then
                        lineCount = _itkEnCours.ListeTableaux(0).Items.Count + _itkEnCours.ListeTableaux(1).Items.Count
                        If lineCount > 0 Then
                            ' Same proportional split of the 75 mm height as for code 2 page 1,
                            ' applied here to tables 0 and 1.
                            ImprimerTableITK(_itkEnCours.ListeTableaux(0), 15, 200, 73, 73 + (75 * _itkEnCours.ListeTableaux(0).Items.Count) / lineCount, 0, 0)
                            ImprimerTableITK(_itkEnCours.ListeTableaux(1), 15, 200, 73 + (75 * _itkEnCours.ListeTableaux(0).Items.Count) / lineCount + 2, 150, 0, 0)
                        End If
                    Else
                        ' maxRows = 1 makes the computed row height 77 mm, so it is always capped
                        ' at the 9 mm maximum inside ImprimerTableITK.
                        ImprimerTableITK(_itkEnCours.ListeTableaux(2), 15, 200, 73, 150, 1, 0)
                    End If
                Case 6
                    ' The table ends at x = 150 instead of 200; the comment box still sits at x =
                    ' 210.
                    ImprimerTableITK(_itkEnCours.ListeTableaux(noPage), 15, 150, 73, 150, 0, 0)
                Case 7
                    If noPage < 2 Then
                        ' noPage is passed for code 7 so that page 1 shows the Sevrage text in the
                        ' fifth column.
                        ImprimerTableITK(_itkEnCours.ListeTableaux(noPage), 15, 200, 73, 150, 0, noPage)
                    End If
            End Select


            'Affichage commentaires
            Select Case _itkEnCours.Type_itkX.Code_atelier
                Case 1
                    ImprimerBlockCommentaires(_itkEnCours.ListeCommentaires(noPage), 210, 73, Traduire("Commentaires", False, False, ""))
                Case 2
                    If noPage = 0 Then
                        ' On page 0, code 2 uses two comment lists: index 0 at the left beside the
                        ' shifted table, and index 1 on the right. Page 1 then uses index 2.
                        ImprimerBlockCommentaires(_itkEnCours.ListeCommentaires(0), 15, 73, Traduire("Ration 0-2 mois", False, False, ""))
                        ImprimerBlockCommentaires(_itkEnCours.ListeCommentaires(1), 210, 73, Traduire("Commentaires", False, False, ""))
                    Else
                        ImprimerBlockCommentaires(_itkEnCours.ListeCommentaires(2), 210, 73, Traduire("Commentaires", False, False, ""))
                    End If
                Case 3
                    ImprimerBlockCommentaires(_itkEnCours.ListeCommentaires(noPage), 210, 73, Traduire("Commentaires", False, False, ""))
                Case 4, 7
                    If noPage < 2 Then
                        ImprimerBlockCommentaires(_itkEnCours.ListeCommentaires(noPage), 210, 73, Traduire("Commentaires", False, False, ""))
                    Else
                        'Sur la troisieme page, pas de tableau, donc on decale commentaires a gauche
                        ImprimerBlockCommentaires(_itkEnCours.ListeCommentaires(noPage), 15, 73, Traduire("Commentaires", False, False, ""))
                    End If
                Case 5
                    ImprimerBlockCommentaires(_itkEnCours.ListeCommentaires(noPage), 210, 73, Traduire("Commentaires", False, False, ""))
                Case 6
                    ImprimerBlockCommentaires(_itkEnCours.ListeCommentaires(noPage), 210, 73, Traduire("Commentaires", False, False, ""))
            End Select

            'Affichage des produits eolia
            ImprimerBlockEolia(_itkEnCours.ListeProduitsEolia(noPage))


            'affichage logo solutions
            texteTxt = REP_APPLI & GestionInterfaces.ApplicationJalveLio.GetLogoPath
            If texteTxt <> "" Then
                If File.Exists(texteTxt) Then
                    fichierLogo = New Uri(texteTxt, UriKind.Absolute)
                    imageLogo = iTextSharp.text.Image.GetInstance(fichierLogo)
                    ' The width cap is 550 mm in points; the lower of this cap and the image's own
                    ' width is kept.
                    Dim maxWidth As Single = Utilities.MillimetersToPoints(550)
                    If imageLogo.Width < maxWidth Then
                        maxWidth = imageLogo.Width
                    End If
                    ' For an image narrower than the cap, the ratio is 1 and the target height is
                    ' 24 mm. A wider image gets a proportionally smaller height.
                    Dim maxHeigt As Single = Utilities.MillimetersToPoints(24) * (maxWidth / imageLogo.Width)
                    ' Fits the image to that height, keeping the aspect ratio, since the width
                    ' bound is the height times width/height.
                    imageLogo.ScaleToFit(maxHeigt * imageLogo.Width / imageLogo.Height, maxHeigt)
                    ' Bottom-left placement at x = 10 mm; y is derived from 190 mm plus the scaled
                    ' height, minus 6 mm.
                    imageLogo.SetAbsolutePosition(ConvertX(10), ConvertY(190 + Utilities.PointsToMillimeters(imageLogo.ScaledHeight) - 6))
                    doc.Add(imageLogo)

                    'affichage logo ideal
                    texteTxt = GestionInterfaces.ApplicationJalveLio.GetIdealSystem
                    If texteTxt <> "" Then
                        fichierLogo = New Uri(texteTxt, UriKind.Absolute)
                        imageLogo = iTextSharp.text.Image.GetInstance(fichierLogo)
                        ' Scaled to a fixed 14 mm height, with the width following the aspect
                        ' ratio, and placed at x = 100 mm.
                        imageLogo.ScaleToFit(Utilities.MillimetersToPoints(14) * imageLogo.Width / imageLogo.Height, Utilities.MillimetersToPoints(14))
                        imageLogo.SetAbsolutePosition(ConvertX(100), ConvertY(190 + Utilities.PointsToMillimeters(imageLogo.ScaledHeight) + 0))
                        doc.Add(imageLogo)
                    End If
                End If
            End If


            ' Footer
            canvas.SetFontAndSize(bf_helv, 10)
            fontSize = Utilities.PointsToMillimeters(10) ' essai pour trouver la taille de font correspondante en mm
            ' The footer baseline sits 6 mm above the bottom edge plus the font height, so the
            ' text bottom is about 6 mm from the edge.
            AddTextAligned(0, Traduire("Document non contractuel", False, False, ""), ConvertX(190), ConvertY(Utilities.PointsToMillimeters(doc.PageSize.Height) - 6 + fontSize), 0)

            ' French output reads "le dd/MM/yyyy à HH:mm"; other languages show the same date and
            ' time separated by spaces. Both start 45 mm from the right edge.
            If LANGUE_ABBR = "FR" Then
                AddTextAligned(0, "le " & Format(Now, "dd/MM/yyyy") & " à " & Format(Now, "HH:mm"), ConvertX(Utilities.PointsToMillimeters(doc.PageSize.Width) - 45), ConvertY(Utilities.PointsToMillimeters(doc.PageSize.Height) - 6 + fontSize), 0)
            Else
                AddTextAligned(0, Format(Now, "dd/MM/yyyy") & "   " & Format(Now, "HH:mm"), ConvertX(Utilities.PointsToMillimeters(doc.PageSize.Width) - 45), ConvertY(Utilities.PointsToMillimeters(doc.PageSize.Height) - 6 + fontSize), 0)
            End If

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try 'Gestion des erreurs
    End Sub 'ImprimerPageITK

    ''' <summary>
    ''' Draws the product strip: a coloured heading at y = 152 mm, then one row per product with
    ''' fixed columns. The name is at 15 mm, the Periode label and value at 65 and 85 mm, the
    ''' Quantité label and value at 115 and 135 mm, and the Commentaire label and value at 165 and
    ''' 195 mm.
    ''' </summary>
    Private Sub ImprimerBlockEolia(ByVal donnees As List(Of ProduitEoliaITK))
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim fontSize As Single
        Dim texteTxt, commentaire As String
        Dim longText As String = ""
        Dim longPeriode As String = ""
        Dim longCommentaire As String = ""
        Dim i As Integer
        Try
            'libelle
            canvas.SetRGBColorFill(_itkCouleur.R, _itkCouleur.G, _itkCouleur.B)
            canvas.SetFontAndSize(bf_helv, 12)
            fontSize = Utilities.PointsToMillimeters(12) 'Essai pour trouver la taille de font correspondante en MM
            texteTxt = Traduire("Les + efficacité / securité", False, False, "")
            AddTextAligned(0, texteTxt, ConvertX(15), ConvertY(152 + fontSize), 0)
            canvas.SetRGBColorFill(0, 0, 0)

            'Calcul taille max
            For i = 0 To donnees.Count - 1
                canvas.SetFontAndSize(bf_helv_bold, 12)
                If Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(longText, True)) < Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(If(donnees(i).ProduitX.Nom, ""), True)) Then
                    longText = donnees(i).ProduitX.Nom
                End If
                canvas.SetFontAndSize(bf_helv, 12)
                ' Period and quantity are compared into the same variable, so the wider of the two
                ' values across all rows drives the 33 mm limit.
                If Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(longPeriode, True)) < Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(If(donnees(i).Periode, ""), True)) Then
                    longPeriode = donnees(i).Periode
                End If
                If Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(longPeriode, True)) < Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(If(donnees(i).Quantite, ""), True)) Then
                    longPeriode = donnees(i).Quantite
                End If
                commentaire = donnees(i).Commentaire
                ' Line breaks are turned into spaces so each comment is measured, and later drawn,
                ' as a single line.
                commentaire = Replace(commentaire, vbCr, " ")
                commentaire = Replace(commentaire, vbLf, " ")
                ' A comment that is Nothing is replaced by an empty string, so it measures as zero
                ' width.
                If (IsNothing(commentaire)) Then commentaire = ""
                If Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(longCommentaire, True)) < Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(commentaire, True)) Then
                    longCommentaire = commentaire
                End If
            Next
            'Calcul taille du font pour nom
            canvas.SetFontAndSize(bf_helv_bold, 12)
            ' A single font size is shrunk in 0.1 pt steps from 12 pt. The name must fall below 48
            ' mm, then the period or quantity below 33 mm, then the comment below 94 mm. Each loop
            ' starts from the size the previous one reached, so the final size satisfies all
            ' three.
            fontSize = 12
            While Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(longText, True)) >= 48
                fontSize = fontSize - 0.1
                canvas.SetFontAndSize(bf_helv_bold, fontSize)
            End While
            ' The bold font is re-applied because the measuring loop above left the regular 12 pt
            ' font set.
            canvas.SetFontAndSize(bf_helv_bold, fontSize)
            'Calcul taille du font pour periode
            While Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(longPeriode, True)) >= 33  'now we need to rescale it
                fontSize = fontSize - 0.1
                canvas.SetFontAndSize(bf_helv_bold, fontSize)
            End While
            'calcul taille pour commentaire
            While Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(longCommentaire, True)) >= 94
                fontSize = fontSize - 0.1
                canvas.SetFontAndSize(bf_helv_bold, fontSize)
            End While

            'affichage donnees
            For i = 0 To donnees.Count - 1
                'Nom
                canvas.SetFontAndSize(bf_helv_bold, fontSize)
                AddTextAligned(0, donnees(i).ProduitX.Nom, ConvertX(15), ConvertY(152 + Utilities.PointsToMillimeters(fontSize) + ((i + 1) * 5)), 0)
                'periode
                canvas.SetRGBColorFill(_itkCouleur.R, _itkCouleur.G, _itkCouleur.B)
                AddTextAligned(0, Traduire("Periode : ", False, False, ""), ConvertX(65), ConvertY(152 + Utilities.PointsToMillimeters(fontSize) + ((i + 1) * 5)), 0)
                canvas.SetRGBColorFill(0, 0, 0)
                canvas.SetFontAndSize(bf_helv, fontSize)
                AddTextAligned(0, If(donnees(i).Periode, ""), ConvertX(85), ConvertY(152 + Utilities.PointsToMillimeters(fontSize) + ((i + 1) * 5)), 0)
                'quantité
                canvas.SetFontAndSize(bf_helv_bold, fontSize)
                canvas.SetRGBColorFill(_itkCouleur.R, _itkCouleur.G, _itkCouleur.B)
                AddTextAligned(0, Traduire("Quantité : ", False, False, ""), ConvertX(115), ConvertY(152 + Utilities.PointsToMillimeters(fontSize) + ((i + 1) * 5)), 0)
                canvas.SetRGBColorFill(0, 0, 0)
                canvas.SetFontAndSize(bf_helv, fontSize)
                AddTextAligned(0, If(donnees(i).Quantite, ""), ConvertX(135), ConvertY(152 + Utilities.PointsToMillimeters(fontSize) + ((i + 1) * 5)), 0)
                'commentaire
                canvas.SetFontAndSize(bf_helv_bold, fontSize)
                canvas.SetRGBColorFill(_itkCouleur.R, _itkCouleur.G, _itkCouleur.B)
                AddTextAligned(0, Traduire("Commentaire : ", False, False, ""), ConvertX(165), ConvertY(152 + Utilities.PointsToMillimeters(fontSize) + ((i + 1) * 5)), 0)
                canvas.SetRGBColorFill(0, 0, 0)
                canvas.SetFontAndSize(bf_helv, fontSize)
                ' The comment is flattened again here because the measuring pass kept only the
                ' widest string, not each row's text.
                commentaire = donnees(i).Commentaire
                commentaire = Replace(commentaire, vbCr, " ")
                commentaire = Replace(commentaire, vbLf, " ")
                AddTextAligned(0, If(commentaire, ""), ConvertX(195), ConvertY(152 + Utilities.PointsToMillimeters(fontSize) + ((i + 1) * 5)), 0)
            Next
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try 'Gestion des erreurs
    End Sub


    ''' <summary>
    ''' Draws a 65 × 47 mm framed box at (xPos, yPos). The header sits on a white strip over the top
    ''' border, and the wrapped comment text fills a grey area inside the box. Text that does not
    ''' fit in the box height is dropped.
    ''' </summary>
    Private Sub ImprimerBlockCommentaires(ByVal commentaire As String, ByVal xPos As Single, ByVal yPos As Single, ByVal header As String)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            'affichage bordure point
            Dim cell As New iTextSharp.text.Rectangle(ConvertX(xPos), ConvertY(yPos), ConvertX(xPos + 65), ConvertY(yPos + 47))
            Dim pageRect As iTextSharp.text.Rectangle
            cell.BorderColor = New iTextSharp.text.BaseColor(_itkCouleur.R, _itkCouleur.G, _itkCouleur.B)
            cell.Border = iTextSharp.text.Rectangle.LEFT_BORDER Or iTextSharp.text.Rectangle.RIGHT_BORDER Or iTextSharp.text.Rectangle.TOP_BORDER Or iTextSharp.text.Rectangle.BOTTOM_BORDER
            ' A thin 0.3 mm border, compared with the 1 mm main frame.
            cell.BorderWidth = Utilities.MillimetersToPoints(0.3)
            pageRect = cell
            doc.Add(pageRect)

            'affichage header
            canvas.SetRGBColorFill(_itkCouleur.R, _itkCouleur.G, _itkCouleur.B)
            canvas.SetFontAndSize(bf_helv, 12)
            Dim getFontSize As Single = Utilities.PointsToMillimeters(12)
            Dim getFontWidth As Single = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(header, True)) 'largeur du texte demandé

            'fond blanc texte
            cell = New iTextSharp.text.Rectangle(ConvertX(xPos + 2), ConvertY(yPos - 1), ConvertX(xPos + 4 + getFontWidth), ConvertY(yPos + 1))
            cell.BackgroundColor = New iTextSharp.text.BaseColor(255, 255, 255)
            pageRect = cell
            doc.Add(pageRect)

            AddTextAligned(0, header, ConvertX(xPos + 3), ConvertY(yPos - 2 + getFontSize), 0)
            canvas.SetRGBColorFill(0, 0, 0)


            Dim charcount As Integer 'index caractere
            Dim lineCount As Single 'Nombre de lignes du texte
            Dim mot As String 'mot sans espace
            Dim ligne As String 'Ligne complete
            Dim cmt As String 'Commentaire

            'affichage background
            cell = New iTextSharp.text.Rectangle(ConvertX(xPos + 4), ConvertY(yPos + 4), ConvertX(xPos + 61), ConvertY(yPos + 43))
            cell.BackgroundColor = New iTextSharp.text.BaseColor(230, 230, 230)
            pageRect = cell
            doc.Add(pageRect)

            'affichage du texte
            ligne = "" 'Ligne en cours
            mot = ""
            cmt = commentaire
            charcount = 1
            ' lineCount holds a y position in millimetres, not a count. It starts at yPos + 3.2
            ' and gains 1 before and 4 after each drawn line, so lines are 5 mm apart.
            lineCount = yPos + 3.2


            Dim x As Single
            ' Word-wrap loop: it reads one word, appends it to the current line or flushes the
            ' line, and handles CR LF breaks. It stops when the text is used up or the y position
            ' passes the grey area's bottom at yPos + 43.
            While (charcount <= Len(cmt) And lineCount <= (yPos + 43))
                'remplissage mot
                While cmt <> "" And InStr(vbCrLf & " ", Mid(cmt, charcount, 1)) = 0 And Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(mot, True)) < 52
                    mot = mot & Mid(cmt, charcount, 1)
                    charcount += 1
                End While
                'remplissage ligne
                If ligne = "" Then
                    ligne = mot 'Premier mot
                Else
                    ' If adding the word would make the line wider than 54 mm, the current line is
                    ' drawn and the word starts the next one. Otherwise the word is appended after
                    ' a space.
                    If Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(ligne & mot, True)) > 54 Then
                        x = xPos + 6
                        lineCount += 1
                        'on ajoute la ligne si c'est plein
                        AddTextAligned(0, ligne, ConvertX(x), ConvertY(lineCount + getFontSize), 0)
                        lineCount += 4
                        ligne = mot
                    Else
                        'on continue sur la meme ligne
                        ligne = ligne & " " & mot
                    End If
                End If
                'gestion cas vbCrLf
                If "" & vbCrLf = Mid(cmt, charcount, 2) Then
                    x = xPos + 6
                    lineCount += 1
                    'on ajoute la ligne dans tous les cas
                    AddTextAligned(0, ligne, ConvertX(x), ConvertY(lineCount + getFontSize), 0)
                    lineCount += 4
                    ligne = ""
                End If
                mot = ""
                ' Skips one separator character. For CR LF, the LF is skipped on the next pass
                ' after producing an empty word.
                If InStr(vbCrLf & " ", Mid(cmt, charcount, 1)) > 0 Then charcount += 1
            End While
            x = xPos + 6
            lineCount += 1
            'on ajoute la derniere ligne
            If lineCount <= yPos + 43 Then
                AddTextAligned(0, ligne, ConvertX(x), ConvertY(lineCount + getFontSize), 0)
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    '''
    '''<summary>Impression des tableaux d'ITK</summary>
    '''<param name="donnees" type="DataGrid">Le DataGrid ne contenant que les lignes a imprimer</param>
    '''<param name="startX" type="Decimal">La position X du coin superieur gauche du tableau</param>
    '''<param name="endX" type="Decimal">La position X du coin inferieur droit du tableau</param>
    '''<param name="startY" type="Decimal">La position Y du coin superieur gauche du tableau</param>
    '''<param name="endY" type="Decimal">La position Y du coin inferieur droit du tableau</param>
    '''<param name="maxRows" type="Integer">Le nombre de lignes pleines à afficher</param>
    '''
    Private Sub ImprimerTableITK(ByVal donnees As DataGrid, ByVal startX As Integer, ByVal endX As Integer, ByVal startY As Integer, ByVal endY As Integer, Optional ByVal maxRows As Integer = 0, Optional ByVal noPage As Integer = 0)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim tab As List(Of TableauRation) = donnees.ItemsSource
        Try
            Dim fontSize As Single
            Dim cnt, nbCols As Integer
            Dim table As PdfPTable
            Dim cell As PdfPCell
            If (IsNothing(tab)) Then Exit Sub
            ' Without an explicit maxRows, the row count is the number of items plus one header
            ' row.
            If (maxRows = 0) Then maxRows = tab.Count + 1
            If (maxRows = 0) Then maxRows = 1
            ' The row height in millimetres is the available height divided by the rows, capped at
            ' 9. For example, 73 to 150 with 10 items gives 77 / 11 = 7 mm, while 5 items would
            ' give 12.8 mm, which is capped to 9.
            fontSize = (endY - startY) / maxRows
            ' The same value sets each cell's fixed height in millimetres and, plus one, the font
            ' size in points, so shorter rows also get smaller text.
            If fontSize > 9 Then fontSize = 9
            'Comptage des elements affiches de la grid
            nbCols = 0
            For Each col In donnees.Columns
                If col.Visibility = System.Windows.Visibility.Visible Then
                    nbCols = nbCols + 1
                End If
            Next
            'initialisation taille table par defaut taille 
            Select Case nbCols
                Case 2
                    table = New PdfPTable(2)
                    table.TotalWidth = Utilities.MillimetersToPoints(endX - startX)
                    table.SetWidths(New Single() {3, 1})
                Case 3
                    table = New PdfPTable(3)
                    table.TotalWidth = Utilities.MillimetersToPoints(endX - startX)
                    table.SetWidths(New Single() {3, 1, 1})
                Case 4
                    table = New PdfPTable(4)
                    table.TotalWidth = Utilities.MillimetersToPoints(endX - startX)
                    table.SetWidths(New Single() {3, 1, 1, 1})
                Case 5
                    table = New PdfPTable(5)
                    table.TotalWidth = Utilities.MillimetersToPoints(endX - startX)
                    If _itkEnCours.Type_itkX.Code_atelier <> 4 Or noPage <> 1 Then
                        table.SetWidths(New Single() {3, 1, 1, 1, 1})
                    Else
                        ' On page 1 of code 4, the fourth column is narrowed to 0.3 units. Over
                        ' 185 mm out of 6.3 units, it spans about x 161.8 to 170.6 mm, the band
                        ' where the vertical title is drawn below.
                        table.SetWidths(New Single() {3, 1, 1, 0.3, 1})
                    End If
                Case 6
                    table = New PdfPTable(6)
                    table.TotalWidth = Utilities.MillimetersToPoints(endX - startX)
                    table.SetWidths(New Single() {3, 1, 1, 1, 1, 1})
                Case 7
                    table = New PdfPTable(7)
                    table.TotalWidth = Utilities.MillimetersToPoints(endX - startX)
                    table.SetWidths(New Single() {3, 1, 1, 1, 1, 1, 1})
                Case 8
                    table = New PdfPTable(8)
                    table.TotalWidth = Utilities.MillimetersToPoints(endX - startX)
                    table.SetWidths(New Single() {3, 1, 1, 1, 1, 1, 1, 1})
                Case Else
                    Exit Sub
            End Select
            'Affichage des headers
            helvetica.Size = fontSize + 1
            For cnt = 0 To nbCols - 1

                cell = New PdfPCell(New Phrase(donnees.Columns(cnt).Header, helvetica))
                cell.FixedHeight = Utilities.MillimetersToPoints(fontSize)
                cell.BackgroundColor = New iTextSharp.text.BaseColor(_itkCouleur.R, _itkCouleur.G, _itkCouleur.B)
                cell.BorderColor = New iTextSharp.text.BaseColor(_itkCouleur.R, _itkCouleur.G, _itkCouleur.B)
                cell.VerticalAlignment = iTextSharp.text.Rectangle.ALIGN_MIDDLE
                table.AddCell(cell)
            Next

            'Affichage de la table
            If donnees.Items.Count = 0 Then
                table.WriteSelectedRows(0, -1, ConvertX(startX), ConvertY(startY), canvas)
                Exit Sub
            End If
            ' Cells are filled by column position: column 0 is the product name and columns 1 to 7
            ' are Quantite1 to Quantite7. Each quantity goes through Val, which gives 0 for text
            ' that does not start with a number, and then Arrondi.
            For Each line In tab
                For cnt = 0 To nbCols - 1
                    If donnees.Columns(cnt).Visibility = System.Windows.Visibility.Visible Then
                        Select Case cnt
                            Case 0 'produit
                                cell = New PdfPCell(New Phrase(If(line.Produit.Nom, ""), helvetica))
                            Case 1 'quantite 1
                                cell = New PdfPCell(New Phrase(Arrondi(Val(line.Quantite1)), helvetica))
                            Case 2 'quantite 2
                                cell = New PdfPCell(New Phrase(Arrondi(Val(line.Quantite2)), helvetica))
                            Case 3 'quantite 3
                                ' On page 1 of code 4, the fourth column is left empty and later
                                ' filled with the theme colour to form the narrow band.
                                If _itkEnCours.Type_itkX.Code_atelier <> 4 Or noPage <> 1 Then
                                    cell = New PdfPCell(New Phrase(Arrondi(Val(line.Quantite3)), helvetica))
                                Else
                                    'test si jb alors mettre grisé
                                    cell = New PdfPCell(New Phrase("", helvetica))
                                End If
                            Case 4 'quantite 4
                                If _itkEnCours.Type_itkX.Code_atelier <> 7 Or noPage <> 1 Then
                                    'test si bv alors mettre grisé
                                    cell = New PdfPCell(New Phrase(Arrondi(Val(line.Quantite4)), helvetica))
                                Else
                                    ' On page 1 of code 7, the fifth column shows the row's
                                    ' Sevrage text instead of Quantite4.
                                    cell = New PdfPCell(New Phrase(If(line.Sevrage, ""), helvetica))
                                End If
                            Case 5 'quantite 5
                                cell = New PdfPCell(New Phrase(Arrondi(Val(line.Quantite5)), helvetica))
                            Case 6 'quantite 6
                                cell = New PdfPCell(New Phrase(Arrondi(Val(line.Quantite6)), helvetica))
                            Case 7 'quantite 7
                                cell = New PdfPCell(New Phrase(Arrondi(Val(line.Quantite7)), helvetica))
                            Case Else
                                cell = New PdfPCell()
                        End Select
                        'test si JB grise
                        If cnt = 3 AndAlso _itkEnCours.Type_itkX.Code_atelier = 4 AndAlso noPage = 1 Then
                            cell.BackgroundColor = New iTextSharp.text.BaseColor(_itkCouleur.R, _itkCouleur.G, _itkCouleur.B)
                        Else
                            cell.BorderColor = New iTextSharp.text.BaseColor(_itkCouleur.R, _itkCouleur.G, _itkCouleur.B)
                        End If
                        cell.FixedHeight = Utilities.MillimetersToPoints(fontSize)
                        ' Every column except the product name is right-aligned.
                        If cnt <> 0 Then cell.HorizontalAlignment = iTextSharp.text.Rectangle.ALIGN_RIGHT
                        cell.VerticalAlignment = iTextSharp.text.Rectangle.ALIGN_MIDDLE
                        table.AddCell(cell)
                    End If
                Next
            Next
            ' WriteSelectedRows(0, −1) writes all rows at an absolute position. The table's
            ' TotalWidth, set above from endX − startX, sets the width and the row heights set how
            ' far down it goes.
            table.WriteSelectedRows(0, -1, ConvertX(startX), ConvertY(startY), canvas)

            'Affichage du titre, vertical pour les JB page 1
            If _itkEnCours.Type_itkX.Code_atelier = 4 AndAlso noPage = 1 Then
                canvas.SetRGBColorFill(255, 255, 255)
                canvas.SetFontAndSize(bf_helv, 12)
                Dim getFontSize As Single = Utilities.PointsToMillimeters(12)
                Dim texte As String = UCase(Traduire("SEVRAGE", False, False, ""))
                For cnt = 0 To Len(texte)
                    Dim hauteur = (fontSize * (tab.Count + 1) - 2) / Len(texte)
                    AddTextAligned(0, Mid(texte, cnt + 1, 1), ConvertX(165), ConvertY(75 + (hauteur * cnt) + getFontSize), 0)
                Next
            End If

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try 'Gestion des erreurs

    End Sub

End Class
