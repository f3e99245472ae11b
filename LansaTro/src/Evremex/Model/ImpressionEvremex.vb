' Builds a one-page PDF sheet for a mineral recipe with iTextSharp, drawing text and pictures onto
' the inherited canvas and document. One of the setters must load the recipe into _evremexRecette
' first, optionally with a saved price and price date. Imprimer then picks the file name,
' initialises the print and calls ImprimerFichierPDF. ImprimerFichierPDF draws the background, the
' mix name, the composition, the option slots, the price band and the farmer band in that order,
' and Imprimer then closes the file and can show it. Every section positions items in millimetres
' through the inherited ConvertX/ConvertY and shares the canvas font and fill colour, so each
' coloured heading resets the fill to black afterwards.
Imports itextsharp.text
Imports itextsharp.text.pdf
Imports itextsharp.text.pdf.draw
Imports System.IO
Imports System.Resources
Imports System.Windows.Input
Imports LansaTro.Evremex.DAO
Imports LansaTro.Evremex.Controller
Imports LansaTro.Evremex.Model
Imports LansaTro.Evremex.Repository
Imports LansaTro.Evremex.Services
Imports LansaTro.Produits.Model
Namespace Evremex.Model
Partial Public Class ImpressionEvremex
    Inherits Global.LansaTro.IImpression
    Implements IImpression

#Region "Variables privées"
    ''' <summary>
    ''' Price per tonne printed in the price band in place of the recipe's own price. Nothing means
    ''' "use the recipe price". It is never cleared, so a value set once stays for later prints.
    ''' </summary>
    Private _prixSauvegarde As Single?
    ''' <summary>
    ''' Date printed as the price calculation date. When Nothing, today's date is printed instead.
    ''' </summary>
    Private _dateCalculPrix As DateTime?
    ''' <summary>
    ''' Recipe being printed, filled by the setters. ImprimerFichierPDF returns False while it is
    ''' Nothing.
    ''' </summary>
    Private _evremexRecette As MineralEvremex

    ''' <summary>
    ''' Fill colour of the COMPOSITION and MODE D'EMPLOI headings and of the OPTION headings drawn
    ''' through the instance ImprimerMix.
    ''' </summary>
    Private _evremexCouleurDark As System.Windows.Media.Color = System.Windows.Media.Color.FromRgb(&HF5, &HAB, &H38)
    Private _evremexCouleurLight As System.Windows.Media.Color = System.Windows.Media.Color.FromRgb(&HFB, &HD4, &H54)
#End Region

    ''' <summary>
    ''' Base name that Imprimer passes to GetNewFileName when no file name is given.
    ''' </summary>
    Public Overrides Function GetImpressionName() As String
        Return "fileEvremex"
    End Function

    ''' <summary>
    ''' Returns the name that the latest Imprimer call stored in NomFichierPDF.
    ''' </summary>
    Public Overrides Function GetNomFichier() As String Implements IImpression.GetNomFichier
        Return NomFichierPDF
    End Function

    ''' <summary>
    ''' Sets NomFichierPDF before InitialiserImpression runs. If drawing reports False, the file is
    ''' closed through FermerDocumentEtFichier, a message is shown and the PDF is not displayed. An
    ''' exception is logged, and the method then goes on to close and show the file.
    ''' </summary>
    Public Overrides Sub Imprimer(Optional nomFichierImpression As String = "", Optional afficherFichier As Boolean = True) Implements IImpression.Imprimer
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' An empty name makes a new file name from "fileEvremex".
        If nomFichierImpression = "" Then
            NomFichierPDF = GetNewFileName(GetImpressionName())
        Else
            NomFichierPDF = nomFichierImpression
        End If

        ' ImprimerFichierPDF writes through doc and canvas, so the print has to be initialised
        ' before it is called.
        Call InitialiserImpression()
        Try
            If ImprimerFichierPDF() = False Then
                Mouse.OverrideCursor = Cursors.Arrow
                FermerDocumentEtFichier()
                MsgBox(GestionTraduction.Traduire("Ce document n'a pas pu être imprimé"))
                Exit Sub
            End If
        Catch ex As Exception
            Mouse.OverrideCursor = Cursors.Arrow
            Call Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try

        ' Closing the document before the file stream flushes the PDF content. Errors here are
        ' ignored so that the cursor is still restored.
        Try
            doc.Close()
            Fichier.Close()
        Catch ex As Exception

        End Try

        Mouse.OverrideCursor = Cursors.Arrow

        If afficherFichier Then
            ShowFilePdf()
        End If

    End Sub

    ''' <summary>
    ''' Stores the price as given, with no per-kg conversion. A Nothing price or date leaves any
    ''' earlier stored value in place rather than clearing it.
    ''' </summary>
    Public Sub SetEvremexRecette(ByVal evremexRecette As MineralEvremex, Optional ByVal prix As Single? = Nothing, Optional ByVal dateCalculPrix As DateTime? = Nothing) Implements IImpression.SetEvremexRecette
        _evremexRecette = evremexRecette
        If Not IsNothing(prix) Then
            _prixSauvegarde = prix
        End If
        If Not IsNothing(dateCalculPrix) Then
            _dateCalculPrix = dateCalculPrix
        End If
    End Sub

    ''' <summary>
    ''' Friend overload used with a price in euros per kg. It converts that price to the per-tonne
    ''' value that the price band expects.
    ''' </summary>
    Friend Sub SetProduit(produitEnCours As MineralEvremex, Optional ByVal prix As Single? = Nothing, Optional ByVal dateCalculPrix As DateTime? = Nothing) Implements IImpression.SetProduit
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        _evremexRecette = produitEnCours
        If Not IsNothing(prix) Then
            ' Converts the per-kilogram price to the per-tonne figure that the price band prints
            ' with "/tonne". For example, 0.85 per kg is stored as 850. SetEvremexRecette
            ' stores its price unconverted, so its callers must already pass a per-tonne price.
            _prixSauvegarde = If(prix IsNot Nothing, prix * 1000, Nothing) 'Les prix du evremex sont en euro par kg
        End If
        If Not IsNothing(dateCalculPrix) Then
            _dateCalculPrix = dateCalculPrix
        End If
    End Sub

    ''' <summary>
    ''' Loads the recipe from the repository by the regional product's base and formula codes, and
    ''' replaces any recipe set before.
    ''' </summary>
    Friend Sub SetProduitRegional(produitEnCours As ProduitRegional)
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim repository As Repository.IEvremexRepository = EvremexService.RenvoieRepository()
        Dim _controller As New MineralController(MineralController.CreerMineralEvremex(repository), repository)
        _evremexRecette = _controller.GetEvremexByFormule(produitEnCours.Code_evremex_base, produitEnCours.Code_evremex_formule)
    End Sub

    ''' <summary>
    ''' Products located at the farmer are looked up by recipe ID, and every other location by base
    ''' and formula codes. A farmer product with no recipe code leaves the previously set recipe
    ''' untouched.
    ''' </summary>
    Public Sub SetProduit(produit As ProduitMetier) Implements IImpression.SetProduit
        Dim repository As Repository.IEvremexRepository = EvremexService.RenvoieRepository()
        Dim _controller As New MineralController(MineralController.CreerMineralEvremex(repository), repository)
        If produit.Location <> EnumsApplication.Location.ELEVEUR Then
            _evremexRecette = _controller.GetEvremexByFormule(produit.GetCodeBase, produit.GetCodeFormule)
        Else
            Dim codeRecette As Integer? = produit.GetCodeRecette
            If Not IsNothing(codeRecette) Then
                _evremexRecette = _controller.GetEvremexByID(codeRecette, Nothing)
            End If
        End If
    End Sub

#Region "Méthodes privatives"
    ''' <summary>
    ''' Draws the whole page. The background is added before the recipe check, so the page is
    ''' already started when False is returned for a missing recipe.
    ''' </summary>
    Public Overrides Function ImprimerFichierPDF() As Boolean
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            doc.NewPage()

            Dim nomFichierImage As String = ""
            Dim image As Image

            nomFichierImage = Declarations.REP_APPLI & "/Images/Evremex/201904 Fond de fiche Cristal Mix def.png"
            If File.Exists(nomFichierImage) Then
                image = Image.GetInstance(New Uri(nomFichierImage, UriKind.Absolute))
                ' Fits the background to the page width while keeping its aspect ratio. For
                ' example, a 1000×1400 image on a 595-point-wide page becomes 595×833 points.
                image.ScaleToFit(doc.PageSize.Width, doc.PageSize.Width * image.Height / image.Width)
                ' Centres the picture horizontally and anchors its bottom edge at the bottom of
                ' the page.
                image.SetAbsolutePosition((doc.PageSize.Width - image.ScaledWidth) / 2, 0)
                doc.Add(image)
            End If

            If IsNothing(_evremexRecette) Then
                Return False
            End If
            ImprimerNomEvremex()
            ImprimerCompositionEvremex()
            ' After the loop, numMix is one past the last filled slot. With two mixes it ends at
            ' 3, so the padding loop below prints an empty "OPTION 3" heading.
            Dim numMix As Integer = 1
            For Each mix As Mix In _evremexRecette.Combinaison.Mixes
                ImprimerMix(_evremexRecette.Combinaison.Mixes(numMix - 1), numMix)
                numMix += 1
            Next
            ' Unless the Icownic setting is on, slots up to 3 are filled with headings only. With
            ' three or more mixes the range is empty and nothing is added.
            If Not (Declarations.GestionInterfaces.ApplicationJalveLio.Icownic) Then
                For i As Integer = numMix To 3
                    ImprimerMix(Nothing, i)
                Next
            End If
            ImprimerBandeauPrix()
            ImprimerBandeauEleveur()
        Catch ex As Exception
            Call Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
        Return True
    End Function

    Private Sub ImprimerNomEvremex()
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim txtWidth As Single
        ' The name is drawn in white at x 66 mm, y 59 mm. The font size in millimetres is added to
        ' y so the text's top, rather than its baseline, sits at the given position.
        Dim txt As String = _evremexRecette.Combinaison.RenvoieNomMix()
        Dim xPos As Single = 66
        Dim yPos As Single = 59

        canvas.SetRGBColorFill(255, 255, 255)
        canvas.SetFontAndSize(bf_helv_bold, 14)
        txtWidth = Utilities.PointsToMillimeters(14)
        Call AddTextAligned(0, txt, ConvertX(xPos), ConvertY(yPos + txtWidth))
        canvas.SetRGBColorFill(0, 0, 0)
    End Sub

    ''' <summary>
    ''' Writes the COMPOSITION heading, one row per nutrient that has a value, and then the dosage
    ''' section. The dosage section is placed relative to the last nutrient row.
    ''' </summary>
    Private Sub ImprimerCompositionEvremex()
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim txtWidth As Single
        Dim txt As String
        Dim xPos As Single = 12
        Dim yPos As Single = 70
        Dim xPosNomNutriment As Single = 14
        Dim xPosQuantiteNutriment As Single = 53
        Dim yPosTabNutriment As Single = 77
        ' Holds the offset of the last printed nutrient row. If no nutrient has a value, it keeps
        ' this 12 mm default for placing the MODE D'EMPLOI section.
        Dim yPosNutriment As Single = 12
        'Titre Composition
        txt = GestionTraduction.Traduire("COMPOSITION :")
        canvas.SetRGBColorFill(_evremexCouleurDark.R, _evremexCouleurDark.G, _evremexCouleurDark.B)
        canvas.SetFontAndSize(bf_helv_bold, 10)
        txtWidth = Utilities.PointsToMillimeters(10)
        Call AddTextAligned(0, txt, ConvertX(xPos), ConvertY(yPos + txtWidth))
        canvas.SetRGBColorFill(0, 0, 0)

        'Tableau des nutriments
        canvas.SetFontAndSize(bf_helv, 8)
        txtWidth = Utilities.PointsToMillimeters(8)
        Dim numNutriment As Integer = 0
        For Each nutriment As Nutriment In _evremexRecette.Combinaison.ListeNutriments
            ' Nutrients without a value are skipped and take no row, so printed rows stay 5 mm
            ' apart with no gaps.
            If Not IsNothing(nutriment.Valeur) Then
                yPosNutriment = numNutriment * 5
                txt = nutriment.Nom
                Call AddTextAligned(0, txt, ConvertX(xPosNomNutriment), ConvertY(yPosTabNutriment + yPosNutriment + txtWidth))
                Dim v As String
                ' Values from 1000 up get a space before the last three integer digits. For
                ' example, 12500 prints as "12 500" and 850.25 as "850.25".
                If Val(nutriment.Valeur) < 1000 Then
                    v = Format(nutriment.Valeur, "##0.###") & " " & nutriment.NomUnite
                Else
                    v = Format(nutriment.Valeur, "### ##0.###") & " " & nutriment.NomUnite
                End If
                Call AddTextAligned(0, v, ConvertX(xPosQuantiteNutriment), ConvertY(yPosTabNutriment + yPosNutriment + txtWidth))
                numNutriment += 1
            End If
        Next

        txt = GestionTraduction.Traduire("MODE D'EMPLOI :")
        canvas.SetRGBColorFill(_evremexCouleurDark.R, _evremexCouleurDark.G, _evremexCouleurDark.B)
        canvas.SetFontAndSize(bf_helv_bold, 10)
        txtWidth = Utilities.PointsToMillimeters(10)
        ' Placed 8 mm below the last nutrient row. With four printed nutrients the last offset is
        ' 15, so the heading sits at 77 + 8 + 15 = 100 mm and the dose line at 107 mm.
        Call AddTextAligned(0, txt, ConvertX(xPos), ConvertY(yPosTabNutriment + 8 + yPosNutriment + txtWidth))
        canvas.SetRGBColorFill(0, 0, 0)

        canvas.SetFontAndSize(bf_helv, 8)
        txtWidth = Utilities.PointsToMillimeters(8)
        Dim codeAtelier As Integer = _evremexRecette.Combinaison.Atelier.Code
        Dim codeFormule As Integer = _evremexRecette.Combinaison.Formule.CodeFormule
        ' Dosage is looked up by workshop code, base code and formula code. When no entry or value
        ' is found, the dose line is omitted and the heading stays.
        Dim modeEmploi As EvremexModeEmploi = EvremexParametresRepository.GetModesEmploi(codeAtelier, _evremexRecette.Combinaison.Base.Code, codeFormule)
        If Not IsNothing(modeEmploi) AndAlso Not IsNothing(modeEmploi.Valeur) Then
            txt = modeEmploi.Valeur & " g / " & _evremexRecette.Combinaison.Atelier.NomTraduction & " / jour"
            Call AddTextAligned(0, txt, ConvertX(xPosNomNutriment), ConvertY(yPosTabNutriment + 15 + yPosNutriment + txtWidth))
        End If
    End Sub

    ''' <summary>
    ''' Codes 1 to 4 map to the same picture file, and any other code gives an empty name. The
    ''' caller then checks a directory path, which File.Exists reports as absent, so no picture is
    ''' drawn.
    ''' </summary>
    Private Function RenvoieNomImageConditionnement(codeConditionnement As Integer) As String
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim nomFichier As String = ""
        Select Case codeConditionnement

            Case 1
                nomFichier = "big bag Cynobex 2.png"
            Case 3
                nomFichier = "big bag Cynobex 2.png"
            Case 2
                nomFichier = "big bag Cynobex 2.png"
            Case 4
                nomFichier = "big bag Cynobex 2.png"
        End Select
        Return nomFichier
    End Function

    ''' <summary>
    ''' Codes 1 to 3 map to one picture file. Other codes give an empty name, and no picture is
    ''' drawn for them.
    ''' </summary>
    Private Function RenvoieNomImagePresentation(codePresentation As Integer) As String
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim nomFichier As String = ""
        Select Case codePresentation
            Case 1
                nomFichier = "semoulette.png"

            Case 3
                nomFichier = "semoulette.png"
            Case 2
                nomFichier = "semoulette.png"
        End Select
        Return nomFichier
    End Function

    ''' <summary>
    ''' Draws four columns of the band at y 218 mm, 50 mm apart from x 10: price, presentation,
    ''' packaging and volume. Each column has a picture placed to the right of its text.
    ''' </summary>
    Private Sub ImprimerBandeauPrix()
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim txt As String
        Dim txtWidth As Single
        Dim xPos As Single
        Dim yPos As Single = 218
        Dim nomFichierImage As String
        Dim image As Image
        Dim hauteurPictos As Single
        Dim hauteurMorceauBandeau As Single = 40
        Dim xPosImageCarre As Single

        canvas.SetFontAndSize(bf_helv, 10)
        txtWidth = Utilities.PointsToMillimeters(10)
        xPos = 10

        ' When no price was supplied, the recipe's own price is printed. It is not stored, so a
        ' later print on the same instance asks the current recipe again.
        Dim prix As Single? = _prixSauvegarde
        If IsNothing(prix) Then
            prix = _evremexRecette.RenvoiePrix()
        End If
        ' The "##0.##" format drops trailing zeros, so 850 prints as "850" and 12.5 as "12.5".
        Call ImprimerTesteBandeau(xPos, yPos, Format(prix, "##0.##") & " " & Declarations.SYMBOLE_MONETAIRE & GestionTraduction.Traduire("/tonne"), False)
        xPosImageCarre = xPos
        nomFichierImage = Declarations.REP_APPLI & "/Images/Evremex/" & "fotolia_122605934.jpg"
        hauteurPictos = 45
        If File.Exists(nomFichierImage) Then
            image = Image.GetInstance(New Uri(nomFichierImage, UriKind.Absolute))
            ' Passing hauteurPictos as the width and the width scaled by the aspect ratio as the
            ' height makes the picture hauteurPictos points wide. For example, a 400×200 image
            ' becomes 45×22.5.
            image.ScaleToFit(hauteurPictos, hauteurPictos * image.Height / image.Width)
            ' Subtracting the scaled height from the converted y puts the picture's top edge at
            ' the band line, since the PDF position is the picture's bottom-left corner.
            image.SetAbsolutePosition(ConvertX(xPosImageCarre + 22), ConvertY(yPos - 0.5) - (hauteurPictos * image.Height / image.Width))
            doc.Add(image)
        End If

        xPos = 60
        Call ImprimerTesteBandeau(xPos, yPos, _evremexRecette.Combinaison.Formule.Presentation.Nom, False)
        xPosImageCarre = xPos
        nomFichierImage = Declarations.REP_APPLI & "/Images/Evremex/" & RenvoieNomImagePresentation(_evremexRecette.Combinaison.Formule.Presentation.Code)
        hauteurPictos = 50
        If File.Exists(nomFichierImage) Then
            image = Image.GetInstance(New Uri(nomFichierImage, UriKind.Absolute))
            image.ScaleToFit(hauteurPictos, hauteurPictos * image.Height / image.Width)
            image.SetAbsolutePosition(ConvertX(xPosImageCarre + 22), ConvertY(yPos) - (hauteurPictos * image.Height / image.Width))
            doc.Add(image)
        End If

        xPos = 110
        txt = GestionTraduction.Traduire(_evremexRecette.Combinaison.Conditionnement.NomImpression)
        Call ImprimerTesteBandeau(xPos, yPos, txt, False)

        xPosImageCarre = xPos
        nomFichierImage = Declarations.REP_APPLI & "/Images/Evremex/" & RenvoieNomImageConditionnement(_evremexRecette.Combinaison.Conditionnement.Code)
        hauteurPictos = 26
        If File.Exists(nomFichierImage) Then
            image = Image.GetInstance(New Uri(nomFichierImage, UriKind.Absolute))
            image.ScaleToFit(hauteurPictos, hauteurPictos * image.Height / image.Width)
            image.SetAbsolutePosition(ConvertX(xPosImageCarre + 27), ConvertY(yPos + 0.5) - (hauteurPictos * image.Height / image.Width))
            doc.Add(image)
        End If

        xPos = 160
        ' Val turns the stored volume into a number before " tonnes" is appended.
        txt = Val(_evremexRecette.Volume.Valeur) & GestionTraduction.Traduire(" tonnes")
        Call ImprimerTesteBandeau(xPos, yPos, txt, False)
        xPosImageCarre = xPos
        nomFichierImage = Declarations.REP_APPLI & "/Images/Evremex/" & "Poids.png"
        hauteurPictos = 22
        If File.Exists(nomFichierImage) Then
            image = Image.GetInstance(New Uri(nomFichierImage, UriKind.Absolute))
            image.ScaleToFit(hauteurPictos, hauteurPictos * image.Height / image.Width)
            image.SetAbsolutePosition(ConvertX(xPosImageCarre + 27), ConvertY(yPos + 0.5) - (hauteurPictos * image.Height / image.Width))
            doc.Add(image)
        End If
    End Sub

    ''' <summary>
    ''' Draws text split into lines inside a 40 mm wide band cell. Text starts 3 mm in, or is
    ''' centred in the cell when centre is True.
    ''' </summary>
    Private Sub ImprimerTesteBandeau(xPos As Single, yPos As Single, texte As String, centre As Boolean)
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim nbLignes As Integer = 1
        Dim i As Integer
        Dim tabStrings() As String
        Dim txtWidth As Single
        Dim xPosString As Single
        Dim tabDeltaY() As Single
        Dim fontSize As Single = 10
        txtWidth = Utilities.PointsToMillimeters(fontSize)


        ' Splits on the two literal characters backslash and n, because VB does not treat "\n" as
        ' an escape. One line is drawn 4 mm down; two or more lines start at 1 mm and are 6 mm
        ' apart, so two lines sit at 1 and 7 mm.
        tabStrings = Split(texte, "\n")
        nbLignes = tabStrings.Length
        i = 1
        Select Case nbLignes
            Case 1
                tabDeltaY = {4}
            Case 2
                tabDeltaY = {1, 7}
            Case Else
                ReDim tabDeltaY(nbLignes - 1)
                For i = 0 To nbLignes - 1
                    tabDeltaY(i) = 1 + 6 * i
                Next
        End Select
        For i = 0 To tabStrings.Count - 1
            If centre = False Then
                xPosString = 3
            Else
                Dim largeurBandeau As Single = 40
                Dim largeurString As Single = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(tabStrings(i), True))
                ' Centres the string in the 40 mm cell. For example, a 30 mm string starts 5 mm
                ' in.
                xPosString = (largeurBandeau - largeurString) / 2
            End If

            Call AddTextAligned(0, tabStrings(i), ConvertX(xPos + xPosString), ConvertY(yPos + tabDeltaY(i) + txtWidth))
        Next
    End Sub

    ''' <summary>
    ''' Prints nothing unless the recipe has a farmer. The left column at x 12 mm holds farmer
    ''' details on 6 mm lines from y 245, and the right column at x 112 mm holds the daily quantity
    ''' and the comments.
    ''' </summary>
    Private Sub ImprimerBandeauEleveur()
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim txtWidth As Single
        Dim yPos As Single = 245
        Dim xPos As Single
        Dim largeurMaxLigneTexte As Single = 60
        Dim hauteurLigneTexte As Single = 6
        Dim numLigneText As Integer
        Dim lignedebut As Single
        Dim texte As String

        numLigneText = 1
        canvas.SetFontAndSize(bf_helv, 9)
        lignedebut = Utilities.PointsToMillimeters(9)
        xPos = 12
        If Not IsNothing(_evremexRecette.Eleveur) Then
            Dim eleveur As Eleveur = _evremexRecette.Eleveur
            texte = GestionTraduction.Traduire("Raison sociale : ") & eleveur.Nom_exploitation
            txtWidth = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(texte, True))
            Call AddTextAligned(0, texte, ConvertX(xPos), ConvertY(yPos + (numLigneText - 1) * hauteurLigneTexte + lignedebut))
            numLigneText += 1

            texte = GestionTraduction.Traduire("Adresse : ") & eleveur.Adresse1 & " " & eleveur.Code_postal & " " & eleveur.Ville
            txtWidth = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(texte, True))

            ' If the full address is wider than 60 mm, it is split over two lines. The second line
            ' is indented by the width of the "Adresse : " label so it lines up under the value.
            If txtWidth > largeurMaxLigneTexte Then
                texte = GestionTraduction.Traduire("Adresse : ") & eleveur.Adresse1 & " " & eleveur.Code_postal
                Dim largeurAdresseCourte As Single = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(texte, True))
                Dim texteAdresse As String = GestionTraduction.Traduire("Adresse : ")
                ' The first choice keeps the postcode on the first line and moves only the town
                ' down. If that still reaches 60 mm, only the street stays on the first line.
                If largeurAdresseCourte < largeurMaxLigneTexte Then
                    Call AddTextAligned(0, texte, ConvertX(xPos), ConvertY(yPos + (numLigneText - 1) * hauteurLigneTexte + lignedebut))
                    numLigneText += 1
                    texte = eleveur.Ville
                    Call AddTextAligned(0, texte, ConvertX(xPos + Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(texteAdresse, True))), ConvertY(yPos + (numLigneText - 1) * hauteurLigneTexte + lignedebut))
                Else
                    texte = GestionTraduction.Traduire("Adresse : ") & eleveur.Adresse1
                    Call AddTextAligned(0, texte, ConvertX(xPos), ConvertY(yPos + (numLigneText - 1) * hauteurLigneTexte + lignedebut))
                    numLigneText += 1
                    texte = eleveur.Code_postal & " " & eleveur.Ville
                    Call AddTextAligned(0, texte, ConvertX(xPos + Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(texteAdresse, True))), ConvertY(yPos + (numLigneText - 1) * hauteurLigneTexte + lignedebut))
                End If
            Else
                Call AddTextAligned(0, texte, ConvertX(xPos), ConvertY(yPos + (numLigneText - 1) * hauteurLigneTexte + lignedebut))
            End If
            numLigneText += 1

            texte = GestionTraduction.Traduire("Adresse mail : ") & eleveur.email
            txtWidth = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(texte, True))
            Call AddTextAligned(0, texte, ConvertX(xPos), ConvertY(yPos + (numLigneText - 1) * hauteurLigneTexte + lignedebut))

            numLigneText += 1
            texte = GestionTraduction.Traduire("Nombre d'animaux : ") & _evremexRecette.NbAnimaux & " " & _evremexRecette.Combinaison.Atelier.NomTraduction
            txtWidth = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(texte, True))
            Call AddTextAligned(0, texte, ConvertX(xPos), ConvertY(yPos + (numLigneText - 1) * hauteurLigneTexte + lignedebut))

            numLigneText += 1
            If Not IsNothing(_dateCalculPrix) Then
                texte = GestionTraduction.Traduire("Date de calcul du prix : ") & Format(_dateCalculPrix, "dd/MM/yyyy")
            Else
                texte = GestionTraduction.Traduire("Date de calcul du prix : ") & Format(Date.Now, "dd/MM/yyyy")
            End If
            txtWidth = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(texte, True))
            Call AddTextAligned(0, texte, ConvertX(xPos), ConvertY(yPos + (numLigneText - 1) * hauteurLigneTexte + lignedebut))

            Dim xPosCol2 As Single = 112
            Dim codeFormule As Integer = _evremexRecette.Combinaison.Formule.CodeFormule
            ' This lookup uses the workshop's Code_atelier, while the composition section uses its
            ' Code.
            Dim modeEmploi As EvremexModeEmploi = EvremexParametresRepository.GetModesEmploi(_evremexRecette.Combinaison.Atelier.Code_atelier, _evremexRecette.Combinaison.Base.Code, codeFormule)
            Dim doseEleveur As Single = 0
            If Not IsNothing(modeEmploi) Then
                doseEleveur = Val(modeEmploi.Valeur)
            End If
            ' The dose in grams per animal is turned into kilograms for the whole herd. For
            ' example, 50 g × 120 animals / 1000 = 6 kg per day.
            Dim doseEleveurTotal As Single = doseEleveur * _evremexRecette.NbAnimaux / 1000
            texte = GestionTraduction.Traduire("Distribuer ") & doseEleveurTotal & GestionTraduction.Traduire(" kg / jour pour ") & _evremexRecette.NbAnimaux & " " & _evremexRecette.Combinaison.Atelier.NomTraduction
            txtWidth = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(texte, True))
            ' Drawn on the first farmer line. The comment block starts one line lower.
            Call AddTextAligned(0, texte, ConvertX(xPosCol2), ConvertY(yPos + lignedebut))

            Call ImprimerBlockCommentaires(xPosCol2, yPos + hauteurLigneTexte, hauteurLigneTexte)
        End If
    End Sub

    ''' <summary>
    ''' Word-wraps the recipe comment under a heading. Text lines are indented 6 mm and at most 80
    ''' mm wide. Lines are placed deltaY apart and only while they stay within 18 mm of yPos, so
    ''' with 6 mm lines at most three text lines fit. An empty comment prints nothing, not even the
    ''' heading.
    ''' </summary>
    Private Sub ImprimerBlockCommentaires(xPos As Single, yPos As Single, deltaY As Single)
        Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim txtWidth As Single
        Dim pos As Integer
        Dim ligneComplete As String
        Dim texte As String
        Dim mot As String
        Dim hauteurLigneTexte As Single
        Dim xPosTexte As Single
        Dim yPosTexte As Single
        Dim largeurLigneTexte As Single = 80
        Dim yMax As Single = 18

        Try
            texte = _evremexRecette.Commentaire
            If texte = "" Then Exit Sub
            canvas.SetFontAndSize(bf_helv, 9)
            txtWidth = Utilities.PointsToMillimeters(9)
            ' StrConv ProperCase capitalises each word of LOGO_SOCIETE before the whole heading is
            ' translated.
            Call AddTextAligned(0, GestionTraduction.Traduire("Conseil de votre TC " & StrConv(Declarations.LOGO_SOCIETE, VbStrConv.ProperCase) & " :"), ConvertX(xPos), ConvertY(yPos + txtWidth))

            pos = 1
            ligneComplete = ""
            mot = ""
            yPosTexte = yPos + deltaY
            ' pos is 1-based for Mid. The loop stops when the text is consumed or the next line
            ' would fall below the 18 mm limit.
            While pos <= Len(texte) And yPosTexte <= yPos + yMax
                ' Collects one word up to a space, CR or LF. A word is also cut once it reaches 78
                ' mm, so an over-long word is split across lines.
                While texte <> "" And InStr(vbCrLf & " ", Mid(texte, pos, 1)) = 0 And Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(mot, True)) < largeurLigneTexte - 2
                    mot += Mid(texte, pos, 1)
                    pos += 1
                End While
                If ligneComplete = "" Then
                    ligneComplete = mot
                ElseIf Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(ligneComplete + mot, True)) > largeurLigneTexte Then
                    xPosTexte = xPos + 6
                    Call AddTextAligned(0, ligneComplete, ConvertX(xPosTexte), ConvertY(yPosTexte + txtWidth))
                    yPosTexte += deltaY
                    ligneComplete = mot
                Else
                    ligneComplete = ligneComplete & " " & mot
                End If
                ' A CRLF at the stop position flushes the current line at once. The CR is skipped
                ' below and the LF on the next pass, as an empty word.
                If vbCrLf = Mid(texte, pos, 2) Then
                    xPosTexte = xPos + 6
                    Call AddTextAligned(0, ligneComplete, ConvertX(xPosTexte), ConvertY(yPosTexte + txtWidth))
                    yPosTexte += deltaY
                    ligneComplete = ""
                End If
                mot = ""
                If InStr(vbCrLf & " ", Mid(texte, pos, 1)) > 0 Then pos += 1
            End While
            xPosTexte = xPos + 6
            ' The remaining partial line is drawn only if it still fits within the 18 mm limit.
            If yPosTexte <= yPos + yMax Then
                Call AddTextAligned(0, ligneComplete, ConvertX(xPosTexte), ConvertY(yPosTexte + txtWidth))
            End If
        Catch ex As Exception
            Call Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Forwards to the five-argument base overload with 0 as the last argument, so the drawing code
    ''' here can pass four.
    ''' </summary>
    Private Overloads Sub AddTextAligned(alignment As Integer, text As String, x As Single, y As Single)
        AddTextAligned(alignment, text, x, y, 0)
    End Sub

    ''' <summary>Option slot numero in the right column (x 112 mm, 45 mm per slot from y 70, chosen); Nothing prints the heading only.</summary>
    Friend Shared Sub ImprimerMix(impression As Global.LansaTro.IImpression, mix As Mix, numero As Integer, couleur As System.Windows.Media.Color)
        Dim xPos As Single = 112
        Dim yPos As Single = 70 + (numero - 1) * 45
        ' The heading uses the caller's colour, and the fill is reset to black before the mix name
        ' so later text is not tinted.
        impression.canvas.SetRGBColorFill(couleur.R, couleur.G, couleur.B)
        impression.canvas.SetFontAndSize(impression.bf_helv_bold, 10)
        impression.AddTextAligned(0, GestionTraduction.Traduire("OPTION") & " " & numero & " :", impression.ConvertX(xPos), impression.ConvertY(yPos + Utilities.PointsToMillimeters(10)), 0)
        impression.canvas.SetRGBColorFill(0, 0, 0)
        If IsNothing(mix) Then Return
        impression.canvas.SetFontAndSize(impression.bf_helv, 8)
        impression.AddTextAligned(0, mix.Nom, impression.ConvertX(xPos + 2), impression.ConvertY(yPos + 6 + Utilities.PointsToMillimeters(8)), 0)
        Dim chemin As String = mix.NomImage
        ' NomImage is used as a full path first, and otherwise as a path relative to the
        ' application folder.
        If Not File.Exists(chemin) Then chemin = Declarations.REP_APPLI & chemin
        If File.Exists(chemin) Then
            Dim image As Image = Image.GetInstance(New Uri(chemin, UriKind.Absolute))
            ' Fits the picture in a 60 × 32 mm box without distortion, with its top edge 9 mm
            ' below the slot heading.
            image.ScaleToFit(impression.ConvertX(60), impression.ConvertX(32))
            image.SetAbsolutePosition(impression.ConvertX(xPos + 2), impression.ConvertY(yPos + 9) - image.ScaledHeight)
            impression.doc.Add(image)
        End If
    End Sub

    ''' <summary>
    ''' Instance form that draws on this sheet with the dark title colour.
    ''' </summary>
    Private Sub ImprimerMix(mix As Mix, numero As Integer)
        ImprimerMix(Me, mix, numero, _evremexCouleurDark)
    End Sub
End Class
End Namespace
