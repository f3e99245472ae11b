' Draws the carbon-footprint indicator of a ration onto an iTextSharp PDF page: images, translated
' headings and the computed value, all placed inside a box defined by a ModeleBouton offset (Xpos,
' Ypos) and scale (Ech). The Friend entry points copy their arguments into the shared fields
' myBouton, noPage and etape, then test a flag on
' Declarations.GestionInterfaces.ApplicationJalveLio to choose one of two styles: a horizontal
' gauge, or a vertical scale with a moving arrow. ImprimerCO2 stands apart and works only from its
' own parameters. Each drawing takes its data from the step when one is given, otherwise from
' RenvoieDonneesModele, and stops without drawing when the global impact is zero or less. Offsets
' are worked out in millimetres and turned into page coordinates through ConvertX/ConvertY; images
' go through doc and text through canvas.
Imports LansaTro.Rations.Indicateurs.ViewModel
Imports LansaTro.Rations.Indicateurs.Views
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.IO

Namespace Rations.Impression.Model
''' <summary>
''' Prints the CO2 block in a full, mini (with or without heading) or maxi layout, using the drawing
''' helpers inherited from ImpressionBase.
''' </summary>
Public Class ImpressionCarbonometre
    Inherits ImpressionBase
    ''' <summary>
    ''' Button whose position and scale every private printer reads; each Friend entry point sets it
    ''' before dispatching.
    ''' </summary>
    Dim myBouton As ModeleBouton
    ''' <summary>
    ''' Page number passed to RenvoieDonneesModele when no calculation step is supplied.
    ''' </summary>
    Dim noPage As Integer
    ''' <summary>
    ''' Optional calculation step; when it is not Nothing its Donnees replace the model data for the
    ''' current page.
    ''' </summary>
    Dim etape As EtapeCalcul
    ''' <summary>
    ''' Stores the ration, canvas and document on the inherited members that every printer below
    ''' draws through.
    ''' </summary>
    Sub New(rationEnCours As Ration, canvas As PdfContentByte, doc As Document)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Me.canvas = canvas
        Me.RationEnCours = rationEnCours
        Me.doc = doc
    End Sub

    ''' <summary>
    ''' Imprime le bouton CO2
    ''' </summary>
    ''' <param name="myBouton"></param>
    ''' <param name="noPage"></param>
    ''' <remarks></remarks>
    Friend Sub ImprimerCO2(myBouton As ModeleBouton, noPage As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim fontSize As Single
        Dim stringWidth As Single
        Dim myString As String
        Dim ajout As Single
        Dim image As Image = Nothing
        Try
            ' Data for the page are fetched once and give both the CO2 value tested below and the
            ' input for the alternative view.
            Dim donnees = RenvoieDonneesModele(noPage, True)
            Dim valeurImpact As Single = donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.CO2

            ' The block is skipped when the impact is zero or negative, unless ADMINISTRATEUR is
            ' set, in which case it is drawn anyway. And evaluates both sides, which has no side
            ' effect here.
            If valeurImpact <= 0 And Not ADMINISTRATEUR Then Exit Sub

            ' The flag selects the vertical-scale layout with a heading and arrow; otherwise the
            ' GES image is drawn with a symbol and the value beside it.
            If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
                Dim co2View As New CO2View
                ' The view is refreshed with the ration and data before its TopArrow is read
                ' further down to pick the arrow height.
                co2View.Rafraichit(Me.RationEnCours, donnees)
                myString = GestionTraduction.Traduire("Impact climatique", False, False, "", CodesApplicationJalvelio.Inexistant)
                canvas.SetFontAndSize(bf_helv, 14 * myBouton.Ech)
                ' The font size is set in points on the canvas, but its millimetre equivalent is
                ' added to Ypos so the baseline sits one text height below the top of the button.
                fontSize = Utilities.PointsToMillimeters(14 * myBouton.Ech)
                stringWidth = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(myString, True))
                AddTextAligned(0, myString, ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos + fontSize), 0)

                If File.Exists(REP_APPLI & "/Images/Icownic/MatriCIEL.jpg") Then
                    image = Image.GetInstance(New Uri(REP_APPLI & "/Images/Icownic/MatriCIEL.jpg", UriKind.Absolute))
                    ' The fit box is 50 mm wide (converted to points) with a height kept in the
                    ' image's own ratio, so the picture ends up 50 mm wide.
                    image.ScaleToFit(Utilities.MillimetersToPoints(50 * myBouton.Ech), Utilities.MillimetersToPoints(50 * myBouton.Ech) * image.Height / image.Width)
                    ' Adding the scaled height to the offset places the lower-left anchor that
                    ' SetAbsolutePosition expects, so the top edge lands 20 mm below the heading
                    ' area.
                    image.SetAbsolutePosition(ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos + 20 * myBouton.Ech + Utilities.PointsToMillimeters(image.ScaledHeight)))
                    doc.Add(image)
                End If

                If File.Exists(REP_APPLI & "/Images/Icownic/impact climatique.png") Then
                    image = Image.GetInstance(New Uri(REP_APPLI & "/Images/Icownic/impact climatique.png", UriKind.Absolute))
                    ' Height is a share of the page height: for example RenvoieHauteur = 30 on a
                    ' 842-point page with Ech = 1 gives 252.6 points.
                    Dim hauteur As Single = RenvoieHauteur(myBouton) * doc.PageSize.Height / 100 * myBouton.Ech
                    ' The fit box keeps the image's aspect ratio, so height is the binding
                    ' dimension.
                    image.ScaleToFit(hauteur * image.Width / image.Height, hauteur)
                    image.SetAbsolutePosition(ConvertX(myBouton.Xpos + 55 * myBouton.Ech), ConvertY(myBouton.Ypos + Utilities.PointsToMillimeters(image.ScaledHeight)))
                    doc.Add(image)

                    If File.Exists(REP_APPLI & "/Images/Icownic/new arrow.png") Then
                        ' TopArrow 0, 1 and 2 move the arrow 20, 35 and 50 mm below Ypos (times
                        ' Ech); any other value leaves ajout at its default of 0.
                        Dim nombreFleche As Single = co2View.TopArrow
                        If nombreFleche = 0 Then
                            ajout = 20 * myBouton.Ech
                        ElseIf nombreFleche = 1 Then
                            ajout = 35 * myBouton.Ech
                        ElseIf nombreFleche = 2 Then
                            ajout = 50 * myBouton.Ech
                        End If
                        image = Image.GetInstance(New Uri(REP_APPLI & "/Images/Icownic/new arrow.png", UriKind.Absolute))
                        hauteur = RenvoieHauteur(myBouton) * doc.PageSize.Height / 100 * myBouton.Ech
                        image.ScaleToFit(Utilities.MillimetersToPoints(10 * myBouton.Ech), Utilities.MillimetersToPoints(10 * myBouton.Ech) * image.Height / image.Width)
                        ' The arrow is placed 71 mm right of the button, at the vertical offset
                        ' chosen above.
                        image.SetAbsolutePosition(ConvertX(myBouton.Xpos + 71 * myBouton.Ech), ConvertY(myBouton.Ypos + ajout + Utilities.PointsToMillimeters(image.ScaledHeight)))
                        doc.Add(image)
                    End If
                End If

            Else
                ' Every text drawn later in this branch is positioned relative to this image and
                ' is skipped when the file is missing and image stays Nothing.
                If File.Exists(REP_APPLI & "/Images/Indicateurs/GES.jpg") Then
                    image = Image.GetInstance(New Uri(REP_APPLI & "/Images/Indicateurs/GES.jpg", UriKind.Absolute))
                    image.ScaleToFit(Utilities.MillimetersToPoints(40 * myBouton.Ech), Utilities.MillimetersToPoints(40 * myBouton.Ech) * image.Height / image.Width)
                    image.SetAbsolutePosition(ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos + Utilities.PointsToMillimeters(image.ScaledHeight)))
                    doc.Add(image)
                End If

                ' Boolean? comparisons: if the comparison yields Nothing, "= True" is not True and
                ' the milk-based unit and thresholds below are used.
                Dim isBrebis As Boolean? = RationEnCours.Code_production = CodesProductions.Brebis
                Dim isChevre As Boolean? = RationEnCours.Code_production = CodesProductions.Chevre
                If (isBrebis = True Or isChevre = True) Then
                    myString = "(" & GestionTraduction.Traduire("En kg d'équivalent CO2/kg GMQ", False, False, "", CodesApplicationJalvelio.Inexistant) & ")"
                    ' Three bands choose the vertical shift of the value next to the image; for
                    ' example 17.0 falls between 16.5 and 17.5 and gives -2.65 * Ech.
                    If valeurImpact > 17.5 Then
                        ajout = 7.22 * myBouton.Ech
                    ElseIf valeurImpact < 16.5 Then
                        ajout = -10.84 * myBouton.Ech
                    Else
                        ajout = -2.65 * myBouton.Ech
                    End If
                Else
                    myString = "(" & GestionTraduction.Traduire("En kg d'équivalent CO2/l lait", False, False, "", CodesApplicationJalvelio.Inexistant) & ")"
                    ' The four listed production codes use thresholds 0.7 and 1; a value of 0.85
                    ' falls in the middle band and gives -2.65 * Ech.
                    If {CodesProductions.VLDL, CodesProductions.VLML, CodesProductions.VLFL,
                        CodesProductions.VLRobot}.Contains(CType(RationEnCours.Code_production, CodesProductions)) Then
                        If valeurImpact > 1 Then
                            ajout = 7.22 * myBouton.Ech
                        ElseIf valeurImpact < 0.7 Then
                            ajout = -10.84 * myBouton.Ech
                        Else
                            ajout = -2.65 * myBouton.Ech
                        End If
                    Else
                        ' Any other production code uses thresholds 0.9 and 1.1; 1.2 exceeds 1.1
                        ' and gives 7.22 * Ech.
                        If valeurImpact > 1.1 Then
                            ajout = 7.22 * myBouton.Ech
                        ElseIf valeurImpact < 0.9 Then
                            ajout = -10.84 * myBouton.Ech
                        Else
                            ajout = -2.65 * myBouton.Ech
                        End If
                    End If
                End If

                ' The symbol is drawn only when this font file exists on disk; the value text
                ' further down is drawn in either case.
                If File.Exists("c:/windows/fonts/wingding_0.ttf") Then
                    Dim bfWingding As BaseFont = BaseFont.CreateFont("c:/windows/fonts/wingding_0.ttf", "Cp1252", True)
                    fontSize = Utilities.PointsToMillimeters(27 * myBouton.Ech)
                    canvas.SetFontAndSize(bfWingding, 27 * myBouton.Ech)
                    ' The symbol starts at 78% of the image width and sits at half the image
                    ' height plus the band shift chosen above.
                    If Not IsNothing(image) Then AddTextAligned(0, "ç", ConvertX(myBouton.Xpos + Utilities.PointsToMillimeters(image.ScaledWidth) * 0.78), ConvertY(myBouton.Ypos + ajout + Utilities.PointsToMillimeters(image.ScaledHeight) * 0.5 + fontSize), 0)
                End If
                ' The width of "ç", measured with the current canvas font, shifts the numeric
                ' value to the right of the symbol.
                stringWidth = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth("ç", True))
                canvas.SetFontAndSize(bf_helv_bold, 18 * myBouton.Ech)
                fontSize = Utilities.PointsToMillimeters(18 * myBouton.Ech)
                ' The value is rounded through FunctionsApplication.Arrondi and drawn in bold 18
                ' points, 1 mm after the symbol and 0.5 mm lower.
                If Not IsNothing(image) Then AddTextAligned(0, CStr(FunctionsApplication.Arrondi(valeurImpact)), ConvertX(myBouton.Xpos + Utilities.PointsToMillimeters(image.ScaledWidth) * 0.78 + stringWidth + 1 * myBouton.Ech), ConvertY(myBouton.Ypos + ajout + Utilities.PointsToMillimeters(image.ScaledHeight) * 0.5 + 0.5 * myBouton.Ech + fontSize), 0)

                canvas.SetFontAndSize(bf_helv, 10 * myBouton.Ech)
                fontSize = Utilities.PointsToMillimeters(10 * myBouton.Ech)
                stringWidth = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(myString, True))
                ' The unit caption is centred under the image: its left edge is half the image
                ' width minus half the text width.
                If Not IsNothing(image) Then AddTextAligned(0, myString, ConvertX(myBouton.Xpos + Utilities.PointsToMillimeters(image.ScaledWidth) / 2 - stringWidth / 2), ConvertY(myBouton.Ypos + Utilities.PointsToMillimeters(image.ScaledHeight) + fontSize), 0)
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub
    ''' <summary>
    ''' Imprimer le carbonomètre sans entete
    ''' c'est lui qui sera imprimé dans le classement
    ''' il sera le contenu d'une ligne du tableau de classement
    ''' </summary>
    ''' <param name="myBouton"></param>
    ''' <param name="noPage"></param>
    ''' <param name="etape"></param>
    ''' <remarks></remarks>
    Friend Sub ImprimerCO2MiniSansEntete(myBouton As ModeleBouton, Optional noPage As Integer = 3, Optional etape As EtapeCalcul = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' The fields must be set before dispatching, because the private printers take no
        ' arguments and read only these fields.
        Me.myBouton = myBouton
        Me.noPage = noPage
        Me.etape = etape
        ' The same flag as in ImprimerCO2 chooses between the vertical-scale drawing and the gauge
        ' drawn without heading.
        If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
            ImprimerImpactClimatiqueMini()
        Else
            ImprimerCarbonometreMiniSansEntete()
        End If
    End Sub
    ''' <summary>
    ''' Imprimer le carbonomètre avec entete et quantités (page ration)
    ''' </summary>
    ''' <param name="myBouton"></param>
    ''' <param name="noPage"></param>
    ''' <param name="etape"></param>
    ''' <remarks></remarks>
    Friend Sub ImprimerCO2Mini(myBouton As ModeleBouton, Optional noPage As Integer = 3, Optional etape As EtapeCalcul = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Me.myBouton = myBouton
        Me.noPage = noPage
        Me.etape = etape
        ' The vertical-scale layout has no heading-less form, so this entry point and
        ' ImprimerCO2MiniSansEntete call the same method in that mode.
        If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
            ImprimerImpactClimatiqueMini()
        Else
            ImprimerCarbonometreMiniAvecEntete()
        End If
    End Sub

    ''' <summary>
    ''' IMprimer le classement maxi
    ''' </summary>
    ''' <param name="myBouton"></param>
    ''' <param name="noPage"></param>
    ''' <param name="etape"></param>
    ''' <remarks></remarks>
    Friend Sub ImprimerCO2Maxi(myBouton As ModeleBouton, Optional noPage As Integer = 3, Optional etape As EtapeCalcul = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Me.myBouton = myBouton
        Me.noPage = noPage
        Me.etape = etape
        ' In gauge mode the maxi layout reuses the mini gauge with heading and adds the indicator
        ' list to its right.
        If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
            ImprimerImpactClimatiqueMaxi()
        Else
            ImprimerCarbonometreMaxi()
        End If
    End Sub

    ''' <summary>
    ''' Imprime le carbonometre mini sans entete
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ImprimerCarbonometreMiniSansEntete()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' True means no heading, so the gauge starts directly at Ypos.
        ImprimerCarbonometreMini(True)
    End Sub
    Private Sub ImprimerCarbonometreMiniAvecEntete()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ImprimerCarbonometreMini(False)
    End Sub
    ''' <summary>
    ''' Draws the gauge background, the coloured scale, an arrow with a vertical marker at the
    ''' computed position, and the value with its unit.
    ''' </summary>
    Private Sub ImprimerCarbonometreMini(sansEntete As Boolean)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            Dim myString As String
            Dim fontSize As Single
            Dim stringWidth As Single
            Dim image As Image = Nothing
            Dim donnees As DonneesCalcul
            ' A supplied step takes precedence over the page data; if both yield Nothing the
            ' method draws nothing.
            If IsNothing(etape) Then
                donnees = RenvoieDonneesModele(noPage, True)
            Else
                donnees = etape.Donnees
            End If
            If IsNothing(donnees) Then Exit Sub

            ' The second argument False is passed through to the view model unchanged.
            Dim co2ViewModel As New Indicateurs.ViewModel.CO2MiniViewModel(donnees.IndicateurDonneesViewModel.CO2, False)

            ' Zero or negative impact means the gauge is not drawn at all, heading included.
            If co2ViewModel.ImactGlobal <= 0 Then Exit Sub

            Dim positionYBouton As Single = myBouton.Ypos
            If Not sansEntete Then
                myString = co2ViewModel.Entete
                canvas.SetFontAndSize(bf_helv, 16 * myBouton.Ech)
                fontSize = Utilities.PointsToMillimeters(16 * myBouton.Ech)
                stringWidth = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(myString, True))
                AddTextAligned(0, myString, ConvertX(myBouton.Xpos + 1 * myBouton.Ech), ConvertY(myBouton.Ypos + 1 * myBouton.Ech + fontSize), 0)
                ' With a heading, the whole gauge moves 18 mm down to leave room for the 16-point
                ' heading text.
                positionYBouton = myBouton.Ypos + 18 * myBouton.Ech
            End If


            If File.Exists(REP_APPLI & "/Images/Indicateurs/Carbonometre.png") Then
                image = Image.GetInstance(New Uri(REP_APPLI & "/Images/Indicateurs/Carbonometre.png", UriKind.Absolute))
                ' This height is passed to ScaleToFit without millimetre conversion, so it is in
                ' points, while the positions use millimetres.
                Dim hauteur As Single = 65 * myBouton.Ech
                image.ScaleToFit(hauteur * image.Width / image.Height, hauteur)
                image.SetAbsolutePosition(ConvertX(myBouton.Xpos + 20 * myBouton.Ech), ConvertY(positionYBouton + Utilities.PointsToMillimeters(image.ScaledHeight)))
                doc.Add(image)
            End If

            If File.Exists(REP_APPLI & "/Images/Indicateurs/Jauge-Carbonometre-vf.png") Then
                image = Image.GetInstance(New Uri(REP_APPLI & "/Images/Indicateurs/Jauge-Carbonometre-vf.png", UriKind.Absolute))
                Dim hauteur As Single = 25.5 * myBouton.Ech
                image.ScaleToFit(hauteur * image.Width / image.Height, hauteur)
                ' The scale strip starts 32 mm below the gauge top and 18.5 mm from its left edge.
                image.SetAbsolutePosition(ConvertX(myBouton.Xpos + 18.5 * myBouton.Ech), ConvertY(positionYBouton + 32 * myBouton.Ech + Utilities.PointsToMillimeters(image.ScaledHeight)))
                doc.Add(image)
            End If

            If File.Exists(REP_APPLI & "/Images/Indicateurs/fleche.png") Then
                image = Image.GetInstance(New Uri(REP_APPLI & "/Images/Indicateurs/fleche.png", UriKind.Absolute))
                Dim hauteur As Single = 10 * myBouton.Ech
                image.ScaleToFit(hauteur * image.Width / image.Height, hauteur)
                Dim minX As Double = 11.5 * myBouton.Ech

                Dim maxX As Double = 45.3 * myBouton.Ech
                ' Position 100 maps to minX and 0 to maxX: with Ech = 1 the range is 33.8 mm, so
                ' 50% gives 50 * 33.8 / 100 + 11.5 = 28.4 mm.
                Dim x As Double = (100 - co2ViewModel.PositionPourcentage) * (maxX - minX) / 100 + minX
                ' The arrow image is offset 5 mm further right and sits 41 mm down, just below the
                ' scale strip.
                image.SetAbsolutePosition(ConvertX(myBouton.Xpos + 5 * myBouton.Ech + x), ConvertY(positionYBouton + 41 * myBouton.Ech + Utilities.PointsToMillimeters(image.ScaledHeight)))
                doc.Add(image)

                ' A rectangle 1 mm wide spanning 32 to 41 mm down, of which only the left border
                ' is drawn, gives a vertical tick across the scale at the arrow position.
                Dim retangle As New iTextSharp.text.Rectangle(ConvertX(myBouton.Xpos + x + 7 * myBouton.Ech), ConvertY(positionYBouton + 32 * myBouton.Ech), ConvertX(myBouton.Xpos + x + 1 * myBouton.Ech + 7 * myBouton.Ech), ConvertY(positionYBouton + 41 * myBouton.Ech))
                retangle.Border = Rectangle.LEFT_BORDER
                retangle.BorderColor = BaseColor.BLACK
                ' The tick thickness is 0.5 mm scaled by Ech, converted to points for iTextSharp.
                retangle.BorderWidth = Utilities.MillimetersToPoints(0.5 * myBouton.Ech)
                doc.Add(retangle)
            End If

            ' The unrounded global impact is joined to the unit with a space, 55 mm below the
            ' gauge top.
            myString = co2ViewModel.ImactGlobal & " " & co2ViewModel.UniteMesure
            canvas.SetFontAndSize(bf_helv, 11 * myBouton.Ech)
            fontSize = Utilities.PointsToMillimeters(11 * myBouton.Ech)
            stringWidth = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(myString, True))

            ' Centres the text in a 53.5 mm band that starts 9 mm from the button: with Ech = 1
            ' and a 20 mm wide text, x1 = 16.75 + 9 = 25.75 mm.
            Dim x1 As Single = (53.5 * myBouton.Ech - stringWidth) / 2 + (9 * myBouton.Ech)
            AddTextAligned(0, myString, ConvertX(myBouton.Xpos + x1), ConvertY(positionYBouton + fontSize + 55 * myBouton.Ech), 0)

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub

    Private Sub ImprimerCarbonometreMaxi()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' The gauge with heading is drawn first; the rest of the method only adds the indicator
        ' list, and it stops early on the same empty or zero checks.
        ImprimerCarbonometreMiniAvecEntete()

        Dim fontSize As Single
        Dim texteAAfficher As String
        Dim donnees As DonneesCalcul
        Try
            If IsNothing(etape) Then
                donnees = RenvoieDonneesModele(noPage, True)
            Else
                donnees = etape.Donnees
            End If
            If IsNothing(donnees) Then Exit Sub
            Dim co2 = New CO2ViewModel(donnees.IndicateurDonneesViewModel.CO2)
            If co2.CO2MiniVM.ImactGlobal <= 0 Then Exit Sub
            Dim index As Integer = 0
            ' Each indicator takes one line of name plus rounded value, 66 mm right of the button,
            ' to the side of the gauge.
            For Each indicateur As Reference In co2.ListeIndicateurs
                ' The size is reset to 11 on each pass because the line below overwrites fontSize
                ' with its millimetre value.
                fontSize = 11
                Dim valeurIndicateur As String = " " & indicateur.ValeurArrondi
                texteAAfficher = indicateur.NomTraduction & valeurIndicateur
                canvas.SetFontAndSize(bf_helv, fontSize * myBouton.Ech)
                fontSize = Utilities.PointsToMillimeters(fontSize * myBouton.Ech)
                Dim stringWidth As Single = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(texteAAfficher, True))
                ' Rows are 9 mm apart starting 20 mm down: the third indicator (index 2) lands at
                ' 38 mm plus the text height.
                AddTextAligned(0, texteAAfficher, ConvertX(myBouton.Xpos + 66 * myBouton.Ech), ConvertY(myBouton.Ypos + 20 * myBouton.Ech + index * 9 * myBouton.Ech + fontSize), 0)
                index += 1
            Next
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Draws the heading, logo, vertical scale, an arrow with the value beside it, and the unit.
    ''' There is no Try block here, so exceptions reach the caller.
    ''' </summary>
    Private Sub ImprimerImpactClimatiqueMini()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim image As Image = Nothing
        Dim myString As String
        Dim fontSize As Single
        Dim stringWidth As Single
        Dim donnees As DonneesCalcul
        ' Same data rule as the gauge printers: a step wins over the page model and no data means
        ' nothing is drawn.
        If IsNothing(etape) Then
            donnees = RenvoieDonneesModele(noPage, True)
        Else
            donnees = etape.Donnees
        End If

        If IsNothing(donnees) Then Exit Sub
        Dim impactClimat = New CO2ViewModel(donnees.IndicateurDonneesViewModel.CO2)

        ' Nothing, not even the heading, is drawn when the global impact is zero or negative.
        If impactClimat.CO2MiniVM.ImactGlobal <= 0 Then Exit Sub

        myString = GestionTraduction.Traduire("Impact climatique", False, False, "", CodesApplicationJalvelio.Inexistant)
        canvas.SetFontAndSize(bf_helv, 14 * myBouton.Ech)
        fontSize = Utilities.PointsToMillimeters(14 * myBouton.Ech)
        stringWidth = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(myString, True))
        AddTextAligned(0, myString, ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos + fontSize), 0)
        If File.Exists(REP_APPLI & "/Images/Icownic/MatriCIEL.jpg") Then
            image = Image.GetInstance(New Uri(REP_APPLI & "/Images/Icownic/MatriCIEL.jpg", UriKind.Absolute))
            image.ScaleToFit(Utilities.MillimetersToPoints(50 * myBouton.Ech), Utilities.MillimetersToPoints(50 * myBouton.Ech) * image.Height / image.Width)
            image.SetAbsolutePosition(ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos + 20 * myBouton.Ech + Utilities.PointsToMillimeters(image.ScaledHeight)))
            doc.Add(image)
        End If

        If File.Exists(REP_APPLI & "/Images/Icownic/impact climatique.png") Then
            image = Image.GetInstance(New Uri(REP_APPLI & "/Images/Icownic/impact climatique.png", UriKind.Absolute))
            ' The scale image is 10 mm (times Ech) shorter than the share of page height given by
            ' RenvoieHauteur.
            Dim hauteur As Single = RenvoieHauteur(myBouton) * doc.PageSize.Height / 100 * myBouton.Ech - 10 * myBouton.Ech
            image.ScaleToFit(hauteur * image.Width / image.Height, hauteur)
            image.SetAbsolutePosition(ConvertX(myBouton.Xpos + 55 * myBouton.Ech), ConvertY(myBouton.Ypos + Utilities.PointsToMillimeters(image.ScaledHeight)))
            doc.Add(image)

            If File.Exists(REP_APPLI & "/Images/Icownic/new arrow.png") Then
                ' With Ech = 1 the arrow travels between 15 and 55 mm below Ypos.
                Dim minY As Double = 15 * myBouton.Ech
                Dim maxY As Double = (65 * myBouton.Ech) - 10 * myBouton.Ech
                ' Higher positions move the arrow up: 100% gives 15 mm, 0% gives 55 mm, 25% gives
                ' 75 * 40 / 100 + 15 = 45 mm.
                Dim y As Double = (100 - impactClimat.CO2MiniVM.PositionPourcentage) * (maxY - minY) / 100 + minY
                image = Image.GetInstance(New Uri(REP_APPLI & "/Images/Icownic/new arrow.png", UriKind.Absolute))
                hauteur = RenvoieHauteur(myBouton) * doc.PageSize.Height / 100 * myBouton.Ech
                image.ScaleToFit(Utilities.MillimetersToPoints(10 * myBouton.Ech), Utilities.MillimetersToPoints(10 * myBouton.Ech) * image.Height / image.Width)
                ' The arrow sits 71 mm right of the button, level with the computed y.
                image.SetAbsolutePosition(ConvertX(myBouton.Xpos + 71 * myBouton.Ech), ConvertY(myBouton.Ypos + y + Utilities.PointsToMillimeters(image.ScaledHeight)))
                doc.Add(image)

                myString = CStr(impactClimat.CO2MiniVM.ImactGlobal)
                canvas.SetFontAndSize(bf_helv, 9 * myBouton.Ech)
                fontSize = Utilities.PointsToMillimeters(9 * myBouton.Ech)
                ' The raw global value is written just right of the arrow, lowered by half its
                ' text height and 0.3 mm so it lines up with the arrow.
                AddTextAligned(0, myString, ConvertX(myBouton.Xpos + 76 * myBouton.Ech), ConvertY(myBouton.Ypos + y + fontSize / 2 + 0.3 * myBouton.Ech), 0)
            End If

            myString = impactClimat.CO2MiniVM.UniteMesure
            canvas.SetFontAndSize(bf_helv, 9 * myBouton.Ech)
            fontSize = Utilities.PointsToMillimeters(9 * myBouton.Ech)
            ' The unit is drawn in a custom RGB fill; the fill is set back to black afterwards so
            ' later text on the canvas is not tinted.
            canvas.SetRGBColorFill(0, 138, 169)
            stringWidth = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(myString, True))
            ' Subtracting the text width right-aligns the unit on 80 mm, 65 mm below Ypos.
            AddTextAligned(0, myString, ConvertX(myBouton.Xpos + 80 * myBouton.Ech - stringWidth), ConvertY(myBouton.Ypos + 65 * myBouton.Ech + fontSize), 0)
            canvas.SetRGBColorFill(0, 0, 0)
        End If
    End Sub

    ''' <summary>
    ''' Maxi vertical-scale layout: a one-column indicator table on the left, then the heading, a
    ''' smaller logo, the scale, the arrow and the unit.
    ''' </summary>
    Private Sub ImprimerImpactClimatiqueMaxi()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim image As Image = Nothing
        Dim myString As String
        Dim fontSize As Single
        Dim donnees As DonneesCalcul
        If IsNothing(etape) Then
            donnees = RenvoieDonneesModele(noPage, True)
        Else
            donnees = etape.Donnees
        End If
        If IsNothing(donnees) Then Exit Sub

        Dim impactClimat = New CO2ViewModel(donnees.IndicateurDonneesViewModel.CO2)
        If impactClimat.CO2MiniVM.ImactGlobal <= 0 Then Exit Sub
        Dim index As Integer = 0
        ' One column, 61 mm wide; TotalWidth must be set before WriteSelectedRows can lay the
        ' table out at an absolute position.
        Dim table As New PdfPTable(1)
        table.TotalWidth = Utilities.MillimetersToPoints(61 * myBouton.Ech)
        ' The shared helvetica font object is resized here and keeps 11 * Ech for anything that
        ' uses it afterwards.
        helvetica.Size = 11 * myBouton.Ech
        Dim cellule As PdfPCell
        For Each indicateur As Reference In impactClimat.ListeIndicateurs
            Dim valeurIndicateur As String = " " & indicateur.ValeurArrondi
            myString = indicateur.NomTraduction & valeurIndicateur
            cellule = New PdfPCell(New Phrase(myString, helvetica))
            ' Cells have no border and 3 mm padding, so each indicator reads as a plain text line.
            cellule.Padding = 3 * myBouton.Ech
            cellule.BorderWidth = 0
            table.AddCell(cellule)
            index += 1
        Next
        ' Rows 0 to -1 write the whole table, with its top edge 13 mm below the button and 0.1 mm
        ' in from the left.
        table.WriteSelectedRows(0, -1, ConvertX(myBouton.Xpos + 0.1 * myBouton.Ech), ConvertY(myBouton.Ypos + 13 * myBouton.Ech), canvas)
        ' The heading is drawn on the canvas after the table, in the 13 mm left free above it.
        myString = impactClimat.Entete
        canvas.SetFontAndSize(bf_helv, 14 * myBouton.Ech)
        fontSize = Utilities.PointsToMillimeters(14 * myBouton.Ech)
        Dim stringWidth = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(myString, True))
        AddTextAligned(0, myString, ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos + fontSize), 0)
        If File.Exists(REP_APPLI & "/Images/Icownic/MatriCIEL.jpg") Then
            image = Image.GetInstance(New Uri(REP_APPLI & "/Images/Icownic/MatriCIEL.jpg", UriKind.Absolute))
            ' The logo is reduced to 20 mm wide and placed 57 mm down, below the indicator table.
            image.ScaleToFit(Utilities.MillimetersToPoints(20 * myBouton.Ech), Utilities.MillimetersToPoints(20 * myBouton.Ech) * image.Height / image.Width)
            image.SetAbsolutePosition(ConvertX(myBouton.Xpos + 3 * myBouton.Ech), ConvertY(myBouton.Ypos + 57 * myBouton.Ech + Utilities.PointsToMillimeters(image.ScaledHeight)))
            doc.Add(image)
        End If

        If File.Exists(REP_APPLI & "/Images/Icownic/impact climatique.png") Then
            image = Image.GetInstance(New Uri(REP_APPLI & "/Images/Icownic/impact climatique.png", UriKind.Absolute))
            ' Same scale height rule as the mini layout: share of page height minus 10 mm times
            ' Ech.
            Dim hauteur As Single = RenvoieHauteur(myBouton) * doc.PageSize.Height / 100 * myBouton.Ech - 10 * myBouton.Ech
            image.ScaleToFit(hauteur * image.Width / image.Height, hauteur)
            image.SetAbsolutePosition(ConvertX(myBouton.Xpos + 55 * myBouton.Ech), ConvertY(myBouton.Ypos + Utilities.PointsToMillimeters(image.ScaledHeight)))
            doc.Add(image)

            If File.Exists(REP_APPLI & "/Images/Icownic/new arrow.png") Then
                Dim minY As Double = 15 * myBouton.Ech
                Dim maxY As Double = (65 * myBouton.Ech) - 10 * myBouton.Ech
                ' Same arrow mapping as the mini layout: 100% gives 15 mm and 0% gives 55 mm below
                ' Ypos, with Ech = 1.
                Dim y As Double = (100 - impactClimat.CO2MiniVM.PositionPourcentage) * (maxY - minY) / 100 + minY
                image = Image.GetInstance(New Uri(REP_APPLI & "/Images/Icownic/new arrow.png", UriKind.Absolute))
                hauteur = RenvoieHauteur(myBouton) * doc.PageSize.Height / 100 * myBouton.Ech
                image.ScaleToFit(Utilities.MillimetersToPoints(10 * myBouton.Ech), Utilities.MillimetersToPoints(10 * myBouton.Ech) * image.Height / image.Width)
                image.SetAbsolutePosition(ConvertX(myBouton.Xpos + 71 * myBouton.Ech), ConvertY(myBouton.Ypos + y + Utilities.PointsToMillimeters(image.ScaledHeight)))
                doc.Add(image)

                myString = CStr(impactClimat.CO2MiniVM.ImactGlobal)
                canvas.SetFontAndSize(bf_helv, 9 * myBouton.Ech)
                fontSize = Utilities.PointsToMillimeters(9 * myBouton.Ech)
                AddTextAligned(0, myString, ConvertX(myBouton.Xpos + 76 * myBouton.Ech), ConvertY(myBouton.Ypos + y + fontSize / 2 + 0.3 * myBouton.Ech), 0)
            End If

            myString = impactClimat.CO2MiniVM.UniteMesure
            canvas.SetFontAndSize(bf_helv, 9 * myBouton.Ech)
            fontSize = Utilities.PointsToMillimeters(9 * myBouton.Ech)
            canvas.SetRGBColorFill(0, 138, 169)
            stringWidth = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(myString, True))
            ' Unlike the mini layout, the unit is left-aligned at 50 mm rather than right-aligned
            ' on 80 mm, so the measured stringWidth is not used for placement.
            AddTextAligned(0, myString, ConvertX(myBouton.Xpos + 50 * myBouton.Ech), ConvertY(myBouton.Ypos + 65 * myBouton.Ech + fontSize), 0)
            canvas.SetRGBColorFill(0, 0, 0)
        End If
    End Sub
End Class
End Namespace
