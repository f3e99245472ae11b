' Builds one page summarising an Evremex recipe. It draws a background form, the mix name, the
' nutrient composition and daily dose, three mix slots, a band of price, presentation, packaging
' and weight each with a picture, and a farmer block ending in a wrapped advice comment.
' SetEvremexRecette must be called first: it stores the recipe and caches the workshop and formula
' codes that the dose lookups against db use. ImprimerFichierPDF runs the sections in a fixed
' order; an exception in any section is logged and skips every section after it. Positions are in
' millimetres and are passed through ConvertX and ConvertY.
Imports System.Data.Linq.SqlClient
Imports iTextSharp.text.pdf
Imports System.Data.SqlServerCe
Imports iTextSharp.text
Imports iTextSharp.text.Utilities
Imports System.Windows.Media

Partial Public Class ImpressionEvremex
    Inherits IImpression
    Private _evremexRecette As EvremexRecette
    ''' <summary>
    ''' RGB fill colours. The dark one colours the section headings and is passed to each mix slot.
    ''' </summary>
    Private _evremexCouleurDark As System.Windows.Media.Color = System.Windows.Media.Color.FromRgb(245, 171, 56)
    Private _evremexCouleurLight As System.Windows.Media.Color = System.Windows.Media.Color.FromRgb(251, 212, 84)
    ''' <summary>
    ''' Both are cached by SetEvremexRecette so that the farmer block's dose lookup does not
    ''' recompute them.
    ''' </summary>
    Private codeAtelier As Integer
    Private formule As Integer

#Region "Declarations"
    Overrides Function GetImpressionName() As String
        Return "fileEvremex"
    End Function

    ''' <summary>
    ''' This must run before printing. With no recipe set, the first section fails on a null
    ''' reference, and the error is logged by ImprimerFichierPDF's handler.
    ''' </summary>
    Public Sub SetEvremexRecette(ByVal evremexRecette As EvremexRecette)
        _evremexRecette = evremexRecette
        codeAtelier = _evremexRecette.Code_atelier
        formule = _evremexRecette.RenvoieCodeFormule()
    End Sub
#End Region

#Region "Impression"
    Overrides Function ImprimerFichierPDF() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim imageImpressionURL As Uri
            Dim imageImpression As iTextSharp.text.Image

            doc.NewPage()

            'Image de fond
            Dim imageFormulaire As String = "201904 Fond de fiche Cristal Mix def.png"
            ' The background form is loaded from the application folder and drawn first, fitted to
            ' the page width and anchored at the bottom.
            imageImpressionURL = New Uri(REP_APPLI & "/Images/Evremex/" & imageFormulaire, UriKind.Absolute)

            If Not IsNothing(imageImpressionURL) Then
                imageImpression = iTextSharp.text.Image.GetInstance(imageImpressionURL)
                imageImpression.ScaleToFit(doc.PageSize.Width, doc.PageSize.Width * imageImpression.Height / imageImpression.Width)
                imageImpression.SetAbsolutePosition((doc.PageSize.Width - imageImpression.ScaledWidth) / 2, 0)
                doc.Add(imageImpression)
            End If

            ' The order matters only for layering and for the error path. A failure in one section
            ' ends the page at that point, because all sections share the single Try.
            ImprimerNomEvremex()
            ImprimerCompositionEvremex()
            ImprimerMix(_evremexRecette.EvremexMix1X, 1)
            ImprimerMix(_evremexRecette.EvremexMix2X, 2)
            ImprimerMix(_evremexRecette.EvremexMix3X, 3)
            ImprimerBandeauPrix()
            ImprimerBandeauEleveur()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

    End Function

    Private Sub ImprimerNomEvremex()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim hauteurTexte As Single
        Dim texte As String = _evremexRecette.RenvoieNomMix()
        Dim xPosText As Single = 66.0
        ' The name's top edge sits 59 mm down, and the font height is added so the text sits one
        ' 14-point line below that edge. The fill is set to white for this text and reset to black
        ' afterwards, so later sections start from black.
        Dim yPosText As Single = 118 - 59
        Dim widthRect As Single = 20.0
        Dim heightRect As Single = 12.0

        canvas.SetRGBColorFill(255, 255, 255)
        canvas.SetFontAndSize(bf_helv_bold, 14)
        hauteurTexte = PointsToMillimeters(14)
        AddTextAligned(0, texte, ConvertX(xPosText), ConvertY(yPosText + hauteurTexte), 0)
        canvas.SetRGBColorFill(0, 0, 0)

    End Sub

    Private Sub ImprimerCompositionEvremex()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim hauteurTexte As Single
        Dim texte As String = Traduire("COMPOSITION :", False, False, "")
        Dim xPosText As Single = 12.0
        Dim yPosText As Single = 70.0
        Dim xPosCode As Single = 14.0
        Dim heightRect As Single = 20.0
        Dim deltaY As Single = 12.0
        Dim xPosValeur As Single = 53.0

        canvas.SetRGBColorFill(_evremexCouleurDark.R, _evremexCouleurDark.G, _evremexCouleurDark.B)
        canvas.SetFontAndSize(bf_helv_bold, 10)
        hauteurTexte = PointsToMillimeters(10)
        AddTextAligned(0, texte, ConvertX(xPosText), ConvertY(yPosText + hauteurTexte), 0)
        canvas.SetRGBColorFill(0, 0, 0)

        canvas.SetFontAndSize(bf_helv, 8)
        hauteurTexte = PointsToMillimeters(8)
        Dim no As Integer = 0
        ' Nutrient rows start at 77 mm and step 5 mm per row. Example: three nutrients land at 77,
        ' 82 and 87, leaving deltaY at 10.
        yPosText = 77
        For Each evremexRecetteNutriment As EvremexRecetteNutriment In _evremexRecette.ListeNutriments
            ' After the loop, deltaY holds the last row's offset. With an empty list it keeps its
            ' initial 12, so the usage heading below never overlaps the rows.
            deltaY = no * 5
            texte = evremexRecetteNutriment.NutrimentX.NomTraduction()
            AddTextAligned(0, texte, ConvertX(xPosCode), ConvertY(yPosText + deltaY + hauteurTexte), 0)
            AddTextAligned(0, evremexRecetteNutriment.Valeur & " " & evremexRecetteNutriment.NutrimentModuleRegionalX.Unite_mesureX.Nom, ConvertX(xPosValeur), ConvertY(yPosText + deltaY + hauteurTexte), 0)
            no = no + 1
        Next

        texte = Traduire("MODE D'EMPLOI :", False, False, "")
        canvas.SetRGBColorFill(_evremexCouleurDark.R, _evremexCouleurDark.G, _evremexCouleurDark.B)
        canvas.SetFontAndSize(bf_helv_bold, 10)
        hauteurTexte = PointsToMillimeters(10)
        AddTextAligned(0, texte, ConvertX(xPosText), ConvertY(yPosText + 8 + deltaY + hauteurTexte), 0)
        canvas.SetRGBColorFill(0, 0, 0)

        canvas.SetFontAndSize(bf_helv, 8)
        hauteurTexte = PointsToMillimeters(8)
        Dim codeAtelier = _evremexRecette.Code_atelier
        Dim formule = _evremexRecette.RenvoieCodeFormule()
        ' SingleOrDefault gives Nothing when no usage record matches the workshop, base and
        ' formula. It throws when several match, which aborts the rest of the page.
        Dim evremexModeEmploiX As EvremexModeEmploi = ( _
                From source In db.EvremexModeEmploi _
                Where _
                    source.Code_atelier = codeAtelier And _
                    source.Code_evremex_base = _evremexRecette.Code_evremex_base And _
                    source.Code_evremex_formule = formule _
                Select source).SingleOrDefault()
        ' The dose line is printed only when a record exists and has a value. It reads as grams
        ' per animal of the workshop per day.
        If Not IsNothing(evremexModeEmploiX) AndAlso Not IsNothing(evremexModeEmploiX.Valeur) Then
            texte = evremexModeEmploiX.Valeur & " g / " & _evremexRecette.AtelierX.Nom & " / jour"
            AddTextAligned(0, texte, ConvertX(xPosCode), ConvertY(yPosText + 15 + deltaY + hauteurTexte), 0)
        End If

    End Sub

    ''' <summary>
    ''' Codes 1 to 4 all map to one picture file. Any other code returns an empty name, so only the
    ''' image folder is used as the picture path.
    ''' </summary>
    Private Function RenvoieNomImageConditionnement(conditionnement As EvremexConditionnement) As String
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim imageConditionnante = ""

        Select Case conditionnement.Code_evremex_conditionnement
            Case 1
                imageConditionnante = "big bag Cynobex 2.png"
            Case 3
                imageConditionnante = "big bag Cynobex 2.png"
            Case 2
                imageConditionnante = "big bag Cynobex 2.png"
            Case 4
                imageConditionnante = "big bag Cynobex 2.png"
        End Select
        Return imageConditionnante

    End Function

    ''' <summary>
    ''' Codes 1 to 3 map to one picture file. Any other code returns an empty name.
    ''' </summary>
    Private Function RenvoieNomImagePresentation(presentation As EvremexPresentation) As String
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim imagePresentation As String = ""

        Select Case presentation.Code_evremex_presentation
            Case 1
                imagePresentation = "semoulette.png"
            Case 3
                imagePresentation = "semoulette.png"
            Case 2
                imagePresentation = "semoulette.png"
        End Select
        Return imagePresentation

    End Function

    Private Sub ImprimerBandeauPrix()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim xPosImage As Single
        Dim yPos As Single = 218.0
        Dim heigthText As Single = 40.0
        Dim xPosImageSupp As Single = 17.0
        Dim hauteurTexte As Single
        Dim imageImpressionURL As Uri
        Dim imageImpression As iTextSharp.text.Image
        Dim imageFormulaire = ""
        Dim nomImage = ""
        Dim yPosImage = 0

        'Bandeau fond blanc impression
        canvas.SetFontAndSize(bf_helv, 10)
        hauteurTexte = PointsToMillimeters(10)

        'Prix
        xPosImage = 10.0
        ' The "##0.##" format keeps at most two decimals and drops the decimal point for whole
        ' numbers. Example: 152.456 prints as "152.46" and 150 as "150".
        ImprimerTesteBandeau(xPosImage, yPos, Format(_evremexRecette.RenvoiePrix, "##0.##") & " " & SYMBOLE_MONETAIRE & Traduire("/tonne", False, False, ""))
        ' Image
        nomImage = "fotolia_122605934.jpg"
        yPosImage = 45
        ' yPosImage is used as the target width in points. The limit height keeps the aspect
        ' ratio, so the picture is fitted to that width. Subtracting the scaled height from the
        ' converted band position puts the picture's top edge at the band line. Example: a 300 by
        ' 200 picture at width 45 becomes 30 high.
        imageImpressionURL = New Uri(REP_APPLI & "/Images/Evremex/" & nomImage, UriKind.Absolute)
        If Not IsNothing(imageImpressionURL) Then
            imageImpression = iTextSharp.text.Image.GetInstance(imageImpressionURL)
            imageImpression.ScaleToFit(yPosImage, yPosImage * imageImpression.Height / imageImpression.Width)
            imageImpression.SetAbsolutePosition(ConvertX(xPosImage + 22), ConvertY(yPos - 0.5) - yPosImage * imageImpression.Height / imageImpression.Width)
            doc.Add(imageImpression)
        End If

        'Présentation
        xPosImage = 60.0
        ImprimerTesteBandeau(xPosImage, yPos, _evremexRecette.EvremexPresentationX.Nom)
        ' Image
        imageFormulaire = RenvoieNomImagePresentation(_evremexRecette.EvremexPresentationX)
        yPosImage = 50
        imageImpressionURL = New Uri(REP_APPLI & "/Images/Evremex/" & imageFormulaire, UriKind.Absolute)
        If Not IsNothing(imageImpressionURL) Then
            imageImpression = iTextSharp.text.Image.GetInstance(imageImpressionURL)
            imageImpression.ScaleToFit(yPosImage, yPosImage * imageImpression.Height / imageImpression.Width)
            imageImpression.SetAbsolutePosition(ConvertX(xPosImage + 22), ConvertY(yPos) - yPosImage * imageImpression.Height / imageImpression.Width)
            doc.Add(imageImpression)
        End If

        'Conditionnement
        xPosImage = 110.0
        ' Format pour faire passer à la ligne si besoin 
        Dim conditionnement = Traduire(_evremexRecette.EvremexConditionnementX.Nom_impression, False, False, "")
        ' The translated packaging name may contain the two characters backslash and n, which
        ' ImprimerTesteBandeau treats as a line break.
        ImprimerTesteBandeau(xPosImage, yPos, conditionnement)
        ' Image
        imageFormulaire = RenvoieNomImageConditionnement(_evremexRecette.EvremexConditionnementX)
        yPosImage = 26
        imageImpressionURL = New Uri(REP_APPLI & "/Images/Evremex/" & imageFormulaire, UriKind.Absolute)
        If Not IsNothing(imageImpressionURL) Then
            imageImpression = iTextSharp.text.Image.GetInstance(imageImpressionURL)
            imageImpression.ScaleToFit(yPosImage, yPosImage * imageImpression.Height / imageImpression.Width)
            imageImpression.SetAbsolutePosition(ConvertX(xPosImage + 27), ConvertY(yPos + 0.5) - yPosImage * imageImpression.Height / imageImpression.Width)
            doc.Add(imageImpression)
        End If

        'Poids
        xPosImage = 160.0
        ' Val reads the leading number of the volume, giving 0 when it does not start with a
        ' digit.
        Dim poids = Val(_evremexRecette.Volume) & Traduire(" tonnes", False, False, "")
        ImprimerTesteBandeau(xPosImage, yPos, poids)
        ' Image 
        imageFormulaire = "Poids.png"
        yPosImage = 22
        imageImpressionURL = New Uri(REP_APPLI & "/Images/Evremex/" & imageFormulaire, UriKind.Absolute)
        If Not IsNothing(imageImpressionURL) Then
            imageImpression = iTextSharp.text.Image.GetInstance(imageImpressionURL)
            imageImpression.ScaleToFit(yPosImage, yPosImage * imageImpression.Height / imageImpression.Width)
            imageImpression.SetAbsolutePosition(ConvertX(xPosImage + 27), ConvertY(yPos + 0.5) - yPosImage * imageImpression.Height / imageImpression.Width)
            doc.Add(imageImpression)
        End If

    End Sub

    ''' <summary>
    ''' Splits the text into lines and draws them within a 40 mm column. They are left-aligned 3 mm
    ''' in, or centred on that width when centre is True.
    ''' </summary>
    Private Sub ImprimerTesteBandeau(xPos As Single, yPos As Single, texte As String, Optional ByVal centre As Boolean = False)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim deltaY = 1
        Dim titres As String()
        Dim hauteurTitre = 8.0
        Dim hauteurTexte As Single
        Dim no, nbTitres As Integer
        Dim titre1 As String
        Dim titre2 As String
        Dim ligne As String
        Dim intervalle As Single()
        Dim xPosInter As Single

        hauteurTexte = PointsToMillimeters(10)
        ' VB strings have no escape sequences, so the separator is the literal two-character
        ' sequence backslash followed by n, not a newline.
        titres = Split(texte, "\n")
        nbTitres = titres.Length
        no = 1
        titre1 = ""
        titre2 = ""
        ligne = texte
        ' The vertical offsets keep a single line in the middle of the band. Two lines go at 1 and
        ' 7 mm. Three or more go 6 mm apart from 1 mm: 1, 7, 13 and so on.
        Select Case nbTitres
            Case 1
                ReDim Preserve intervalle(0)
                intervalle(0) = 4
            Case 2
                ReDim Preserve intervalle(1)
                intervalle(0) = 1
                intervalle(1) = 7
            Case Else
                ReDim Preserve intervalle(nbTitres - 1)
                For i As Integer = 0 To nbTitres - 1
                    intervalle(i) = 1 + 6 * i
                Next i
        End Select

        For no = 0 To titres.Count - 1

            If Not centre Then
                xPosInter = 3
            Else
                Dim widthCase = 40 ' mm
                Dim widthTitre = PointsToMillimeters(canvas.GetEffectiveStringWidth(titres(no), True))
                ' Example: a 30 mm wide line in the 40 mm column starts 5 mm in.
                xPosInter = (widthCase - widthTitre) / 2
            End If

            AddTextAligned(0, titres(no), ConvertX(xPos + xPosInter), ConvertY(yPos + intervalle(no) + hauteurTexte), 0)

        Next no

    End Sub

    ''' <summary>
    ''' Draws the farmer's details as 6 mm lines from 245 mm on the left. The daily quantity and the
    ''' advice comment go in a column at 112 mm.
    ''' </summary>
    Private Sub ImprimerBandeauEleveur()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim xPosEleveur As Single
        Dim yPos As Single = 245.0
        Dim widthEleveur As Single = 60.0
        Dim heightCase As Single = 6.0
        Dim heightTexte As Single
        Dim texte As String
        Dim largeurCase As Single
        Dim nbLigne As Integer = 1

        'Bandeau éleveur
        canvas.SetFontAndSize(bf_helv, 9)
        heightTexte = PointsToMillimeters(9)
        xPosEleveur = 12

        'Nom Exploitation
        texte = Traduire("Raison sociale : ", False, False, "") + _evremexRecette.EleveurX.Nom_exploitation
        largeurCase = PointsToMillimeters(canvas.GetEffectiveStringWidth(texte, True))
        AddTextAligned(0, texte, ConvertX(xPosEleveur), ConvertY(yPos + (nbLigne - 1) * heightCase + heightTexte), 0)

        'Adresse en 2 lignes
        nbLigne = nbLigne + 1
        texte = Traduire("Adresse : ", False, False, "") + _evremexRecette.EleveurX.Adresse1 & " " & _evremexRecette.EleveurX.Code_postal & " " & _evremexRecette.EleveurX.Ville
        largeurCase = PointsToMillimeters(canvas.GetEffectiveStringWidth(texte, True))
        ' When the full address is wider than 60 mm, it is split over two lines. The first
        ' fallback drops the town, which then goes on its own line. If that line is still too
        ' wide, the first line holds only the street and the second holds the postcode and town.
        ' Either second line is indented by the width of the "Adresse" label, so it aligns under
        ' the value.
        If largeurCase > widthEleveur Then
            texte = Traduire("Adresse : ", False, False, "") + _evremexRecette.EleveurX.Adresse1 & " " & _evremexRecette.EleveurX.Code_postal

            largeurCase = PointsToMillimeters(canvas.GetEffectiveStringWidth(texte, True))
            Dim texte2 As String = Traduire("Adresse : ", False, False, "")
            If largeurCase < widthEleveur Then
                AddTextAligned(0, texte, ConvertX(xPosEleveur), ConvertY(yPos + (nbLigne - 1) * heightCase + heightTexte), 0)
                nbLigne = nbLigne + 1
                texte = _evremexRecette.EleveurX.Ville
                AddTextAligned(0, texte, ConvertX(xPosEleveur + PointsToMillimeters(canvas.GetEffectiveStringWidth(texte2, True))), ConvertY(yPos + (nbLigne - 1) * heightCase + heightTexte), 0)
            Else
                texte = Traduire("Adresse : ", False, False, "") + _evremexRecette.EleveurX.Adresse1
                AddTextAligned(0, texte, ConvertX(xPosEleveur), ConvertY(yPos + (nbLigne - 1) * heightCase + heightTexte), 0)
                nbLigne = nbLigne + 1
                texte = _evremexRecette.EleveurX.Code_postal & " " & _evremexRecette.EleveurX.Ville
                AddTextAligned(0, texte, ConvertX(xPosEleveur + PointsToMillimeters(canvas.GetEffectiveStringWidth(texte2, True))), ConvertY(yPos + (nbLigne - 1) * heightCase + heightTexte), 0)
            End If
        Else
            AddTextAligned(0, texte, ConvertX(xPosEleveur), ConvertY(yPos + (nbLigne - 1) * heightCase + heightTexte), 0)
        End If

        'Courriel
        nbLigne = nbLigne + 1
        texte = Traduire("Adresse mail : ", False, False, "") + _evremexRecette.EleveurX.email
        largeurCase = PointsToMillimeters(canvas.GetEffectiveStringWidth(texte, True))
        AddTextAligned(0, texte, ConvertX(xPosEleveur), ConvertY(yPos + (nbLigne - 1) * heightCase + heightTexte), 0)

        'Nombre d'animaux
        nbLigne = nbLigne + 1
        texte = Traduire("Nombre d'animaux : ", False, False, "") & _evremexRecette.NbAnimaux & " " & _evremexRecette.AtelierX.Nom
        largeurCase = PointsToMillimeters(canvas.GetEffectiveStringWidth(texte, True))
        AddTextAligned(0, texte, ConvertX(xPosEleveur), ConvertY(yPos + (nbLigne - 1) * heightCase + heightTexte), 0)

        'Quantité à distribuer par jour
        xPosEleveur = 112
        ' Same lookup as in the composition block, but keyed on the fields cached by
        ' SetEvremexRecette.
        Dim evremexModeEmploi As EvremexModeEmploi = ( _
                From source In db.EvremexModeEmploi _
                Where _
                    source.Code_atelier = codeAtelier And _
                    source.Code_evremex_base = _evremexRecette.Code_evremex_base And _
                    source.Code_evremex_formule = formule _
                Select source).SingleOrDefault()
        ' The dose stays 0 when no usage record exists, so the quantity then prints as 0.
        Dim valeur As Single = 0.0
        If Not IsNothing(evremexModeEmploi) Then
            valeur = Val(evremexModeEmploi.Valeur)
        End If
        ' The dose is in grams per animal per day, so dividing by 1000 gives kilograms for the
        ' whole herd. Example: 150 g for 200 animals gives 30 kg.
        Dim qtte = valeur * _evremexRecette.NbAnimaux / 1000
        texte = Traduire("Distribuer ", False, False, "") & qtte & Traduire(" kg / jour pour ", False, False, "") & _evremexRecette.NbAnimaux & " " & _evremexRecette.AtelierX.Nom
        largeurCase = PointsToMillimeters(canvas.GetEffectiveStringWidth(texte, True))
        AddTextAligned(0, texte, ConvertX(xPosEleveur), ConvertY(yPos + heightTexte), 0)
        ' The advice block starts one 6 mm line below the quantity and uses 6 mm line spacing.
        ImprimerBlockCommentaires(xPosEleveur, yPos + heightCase, heightCase)

    End Sub

    ''' <summary>
    ''' Prints the recipe comment under a heading, wrapped to an 80 mm width and indented 6 mm. At
    ''' most three lines fit, at deltaY, 2 × deltaY and 3 × deltaY below yPos, because printing
    ''' stops once the height passes yPos + 18.
    ''' </summary>
    Private Sub ImprimerBlockCommentaires(xPos As Single, yPos As Single, deltaY As Single)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim heightTexte As Single
        Dim no As Integer
        Dim ligne, indicateur As String
        Dim ligneTemp As String
        Dim hauteur As Single
        Dim xPosInter As Single
        Dim widthCase As Single = 80
        Dim heightCase As Single = 18


        Try

            ' In VB, comparing with "" also matches Nothing, so a missing comment prints nothing,
            ' not even the heading.
            Select Case _evremexRecette.Commentaire
                Case ""
                    Return
            End Select

            canvas.SetFontAndSize(bf_helv, 9)
            heightTexte = PointsToMillimeters(9)
            Dim texte = Traduire("Conseil de votre TC " & StrConv(LOGO_SOCIETE, VbStrConv.ProperCase) & " :", False, False, "")
            AddTextAligned(0, texte, ConvertX(xPos), ConvertY(yPos + heightTexte), 0)

            no = 1
            ligne = ""
            indicateur = ""
            ligneTemp = _evremexRecette.Commentaire
            hauteur = yPos + deltaY
            ' Each pass reads one word and either appends it to the current line or flushes that
            ' line and starts a new one.
            Do While no <= Len(ligneTemp) And hauteur <= yPos + heightCase
                ' A word ends at a space, CR or LF, or once its width reaches 78 mm. A word longer
                ' than that is split across lines.
                Do While ligneTemp <> "" And InStr(Chr(10) & Chr(13) & " ", Mid(ligneTemp, no, 1)) = 0 And _
                PointsToMillimeters(canvas.GetEffectiveStringWidth(indicateur, True)) < widthCase - 2
                    indicateur = indicateur + Mid(ligneTemp, no, 1)
                    no = no + 1
                Loop
                If ligne = "" Then
                    ligne = indicateur
                ElseIf PointsToMillimeters(canvas.GetEffectiveStringWidth(ligne & indicateur, True)) > widthCase Then
                    xPosInter = xPos + 6
                    AddTextAligned(0, ligne, ConvertX(xPosInter), ConvertY(hauteur + heightTexte), 0)
                    hauteur = hauteur + deltaY
                    ligne = indicateur
                Else
                    ligne = ligne + " " + indicateur
                End If
                ' Only a CR LF pair forces a line break. A lone CR or LF acts like a space.
                If Chr(13) & Chr(10) = Mid(ligneTemp, no, 2) Then
                    xPosInter = xPos + 6
                    AddTextAligned(0, ligne, ConvertX(xPosInter), ConvertY(hauteur + heightTexte), 0)
                    hauteur = hauteur + deltaY
                    ligne = ""
                End If
                indicateur = ""
                ' This skips the separator that ended the word. At the end of the text, Mid
                ' returns "", which InStr also counts as found, so the index still advances and
                ' the loop ends.
                If InStr(Chr(10) & Chr(13) & " ", Mid(ligneTemp, no, 1)) > 0 Then no = no + 1
            Loop
            xPosInter = xPos + 6
            ' The last partial line is printed only if it still fits within the 18 mm block.
            If hauteur <= yPos + heightCase Then
                AddTextAligned(0, ligne, ConvertX(xPosInter), ConvertY(hauteur + heightTexte), 0)
            End If

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try

    End Sub

#End Region


    ''' <summary>
    ''' This passes the page, the mix slot number and the heading colour to the shared mix printer.
    ''' It builds a model Mix from the record's code and name, or passes Nothing when the slot has
    ''' no mix.
    ''' </summary>
    Private Sub ImprimerMix(mix As Evremex.DAO.EvremexMix, numero As Integer)
        Evremex.Model.ImpressionEvremex.ImprimerMix(Me, If(IsNothing(mix), Nothing, New Evremex.Model.Mix(mix.Code_evremex_mix, mix.Nom)), numero, _evremexCouleurDark)
    End Sub

End Class
