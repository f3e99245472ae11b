' Draws indicator widgets of a ration report into an iTextSharp PDF: a dial gauge with its needle
' and labels, a milk-per-day figure, a colostrum-potential picture and a CO2 impact block. Each
' Imprimer routine takes a ModeleBouton, which supplies a position (Xpos, Ypos) and a scale (Ech),
' and fetches its calculation data. It then places images with SetAbsolutePosition and text
' through AddTextAligned on the module's shared doc and canvas. Positions are built in
' millimetres, with Y growing downward from the button's top, and pass through ConvertX/ConvertY
' before use. Most layouts branch on the ApplicationJalveLio.Icownic flag, and each routine logs
' and swallows any exception, so whatever was added before the failure stays in the document.
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.xml
Imports iTextSharp.text.Utilities

Partial Module Impression

    ''' <summary>
    ''' Module-level writer; its RgbTransparencyBlending flag is switched on just before the gauge
    ''' background image is added.
    ''' </summary>
    Dim pdfWriter As PdfWriter



    ''' <summary>
    ''' Prints a dial gauge: the background image, the centred title, optional min/max labels placed
    ''' around the arc by trigonometry, the value text, and a needle image rotated to the gauge
    ''' angle.
    ''' </summary>
    Private Sub ImprimerCamembert(ByVal myBouton As ModeleBouton, ByVal noPage As Integer)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim hauteurText As Single
            Dim largeurText As Single
            Dim code_indicateur As Integer

            Dim donnees As DonneesCalcul
            donnees = RenvoieDonneesModele(noPage, False)
            ' Scales the caller's ModeleBouton in place, so the change persists after return; the
            ' drawing below reads Ech, not Echelle.
            myBouton.Echelle *= 0.9

            Dim nomCamembert As String

            nomCamembert = ""

            code_indicateur = RenvoieCodeIndicateur(myBouton.Code_bouton, RationEnCours.Code_production)

            Dim camembert As New CamembertView
            ' CamembertView computes what to show; if it refuses the data, nothing is printed for
            ' this button.
            If Not camembert.Rafraichit(donnees, code_indicateur, RationEnCours, False) Then
                Return
            End If

            If camembert.Affiche = System.Windows.Visibility.Visible Then

                ' Font scale for the value texts, derived from Ech: Ech=1 gives 0.9-1*(-0.1)=1.0,
                ' Ech=0.5 gives 0.9-0.5*0.4=0.7, and Ech=0.9 leaves 0.9.
                Dim EchelleLocale As Single = 0.9 - (myBouton.Ech * (0.9 - myBouton.Ech))

                ' Largeur and Hauteur are Integers, so each millimetre result below is rounded on
                ' assignment.
                Dim Largeur As Integer
                Dim Hauteur As Integer

                Dim Xpos As Integer
                Dim Ypos As Integer

                ' Round gauge: a square box whose margin Xpos is taken off both sides of the
                ' button width. RenvoieLargeur is treated as a percentage of page width in points;
                ' 50% of a 595 pt page is 297.5 pt, about 105 mm, minus 10 gives 95.
                If camembert.afficheCamembertRonde = System.Windows.Visibility.Visible Then
                    Xpos = 5
                    Ypos = 0
                    Largeur = PointsToMillimeters(RenvoieLargeur(myBouton) * doc.PageSize.Width / 100) - (Xpos * 2)
                    Hauteur = PointsToMillimeters(RenvoieLargeur(myBouton) * doc.PageSize.Width / 100) - (Xpos * 2)
                Else
                    ' Flat gauge: a smaller side margin and a height from a fixed width-to-height
                    ' ratio chosen by the Icownic flag, e.g. Largeur 100 gives 49 (Icownic) or 64
                    ' otherwise.
                    Xpos = 2
                    Ypos = 5
                    Largeur = PointsToMillimeters(RenvoieLargeur(myBouton) * doc.PageSize.Width / 100) - (Xpos * 2)
                    If GestionInterfaces.ApplicationJalveLio.Icownic Then
                        Hauteur = Largeur * 390 / 792
                    Else
                        Hauteur = Largeur * 91 / 143
                    End If
                End If

                ' A missing background file only skips the picture; labels and needle are still
                ' drawn.
                If System.IO.File.Exists(camembert.ImageImpression) Then
                    Dim _imgUri As New Uri(camembert.ImageImpression, UriKind.Absolute)
                    Dim img As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(_imgUri)
                    pdfWriter.RgbTransparencyBlending = True
                    ' ScaleToFit keeps the aspect ratio inside the scaled box. Adding the scaled
                    ' height to Ypos makes the lower-left anchor of SetAbsolutePosition fall at
                    ' the image's bottom edge.
                    img.ScaleToFit(MillimetersToPoints(Largeur * myBouton.Ech), MillimetersToPoints(Hauteur * myBouton.Ech))
                    img.SetAbsolutePosition(ConvertX(myBouton.Xpos + (Xpos * myBouton.Ech)), ConvertY(myBouton.Ypos + (Ypos * myBouton.Ech) + PointsToMillimeters(img.ScaledHeight)))
                    doc.Add(img)
                End If

                Dim XText As Single
                ' Horizontal centre of the gauge, used as the origin for the title, the labels and
                ' the value text.
                XText = myBouton.Xpos + ((Largeur / 2) * myBouton.Ech) + (Xpos * myBouton.Ech)

                Dim YText As Single
                ' Reference line for the texts: 4 mm below the gauge for Icownic, 10 mm above its
                ' bottom otherwise. The round gauge overrides both with its scaled height.
                If GestionInterfaces.ApplicationJalveLio.Icownic Then
                    YText = myBouton.Ypos + ((Hauteur + Ypos + 4) * myBouton.Ech) 'barre en bas
                Else
                    YText = myBouton.Ypos + ((Hauteur + Ypos - 10) * myBouton.Ech)
                End If

                If camembert.afficheCamembertRonde = System.Windows.Visibility.Visible Then
                    YText = myBouton.Ypos + (Hauteur * myBouton.Ech)
                End If

                Dim fontSize As Integer = 24
                Dim fontSizeFlo As Integer = fontSize * myBouton.Ech
                canvas.SetFontAndSize(bf_helv, fontSizeFlo)

                ' Shrinks the title 2 points per pass until it fits 52 mm scaled. The width is
                ' measured with the size set in the previous pass, so once the loop has run, the
                ' size applied below ends one step under the first size that was measured to fit.
                While canvas.GetEffectiveStringWidth(camembert.NomCamembert, True) > MillimetersToPoints(52 * myBouton.Ech)
                    canvas.SetFontAndSize(bf_helv, fontSizeFlo)
                    fontSize -= 2
                    fontSizeFlo = fontSize * myBouton.Ech
                End While

                Dim deltaY As Integer = 3
                If GestionInterfaces.ApplicationJalveLio.Icownic Then deltaY = 0

                canvas.SetFontAndSize(bf_helv, fontSizeFlo)
                hauteurText = PointsToMillimeters(fontSizeFlo)

                largeurText = PointsToMillimeters(canvas.GetEffectiveStringWidth(camembert.NomCamembert, True))

                ' Both name flags put the title at the same spot, centred on XText and deltaY
                ' below the reference line.
                If camembert.afficheNom = System.Windows.Visibility.Visible Then
                    AddTextAligned(0, camembert.NomCamembert, ConvertX(XText - (largeurText / 2)), ConvertY(YText + deltaY * myBouton.Ech + hauteurText), 0)
                Else
                    If camembert.afficheNomRonde = System.Windows.Visibility.Visible Then
                        AddTextAligned(0, camembert.NomCamembert, ConvertX(XText - (largeurText / 2)), ConvertY(YText + deltaY * myBouton.Ech + hauteurText), 0)
                    End If
                End If

                If camembert.afficheValeur = System.Windows.Visibility.Visible Then
                    ' valeurs max & min

                    canvas.SetFontAndSize(bf_helv, 10 * EchelleLocale)
                    hauteurText = PointsToMillimeters(10 * EchelleLocale)

                    Dim XMax As Single
                    Dim YMax As Single

                    ' Radii of the label arc, both derived from Hauteur; Icownic pushes labels
                    ' outside the gauge (Hauteur+6) instead of inside it (Hauteur-8 / -9).
                    Dim deltaHY As Integer = Hauteur - 8
                    If GestionInterfaces.ApplicationJalveLio.Icownic Then deltaHY = Hauteur + 6

                    Dim deltaLX As Integer = Hauteur - 9
                    If GestionInterfaces.ApplicationJalveLio.Icownic Then deltaLX = Hauteur + 6

                    If camembert.afficheMax2 = System.Windows.Visibility.Visible Then

                        ' demiLongeur goes from 0 at 0° or 180° to 1 at 90°, so labels near the
                        ' top sit up to 3 mm further out. The label point is then polar around
                        ' (XText, YText): angle 0 lies left of centre, and 90° lies deltaHY+3 mm
                        ' above it.
                        Dim demiLongeur As Single = (((Math.PI / 2) - Math.Abs((Math.PI / 2) - (Val(camembert.angleMax2MaxWidth) * Math.PI / 180))) / Math.PI) * 2
                        XMax = XText - ((deltaLX + demiLongeur * 3) * Math.Cos(camembert.angleMax2MaxWidth * Math.PI / 180) * myBouton.Ech)
                        YMax = YText - ((deltaHY + demiLongeur * 3) * Math.Sin(camembert.angleMax2MaxWidth * Math.PI / 180) * myBouton.Ech)
                        ' The horizontal nudge ((1.57-rad)*2-2)*Ech moves labels by about -1.14 at
                        ' 0° and +2 at 90°, both in units of Ech; the extra -6 mm offsets the text
                        ' start.
                        AddTextAligned(0, camembert.NomMax2, ConvertX(XMax - ((((1.57 - (camembert.angleMax2MaxWidth * Math.PI / 180)) * 2) - 2) * myBouton.Ech) - 6 * myBouton.Ech), ConvertY(YMax - 2 * myBouton.Ech + hauteurText), 0)
                    End If

                    If Not IsNothing(camembert.angleMinMaxWidth) Then
                        ' The min label is shifted left by its own measured width, so its text
                        ' ends at the computed point rather than starting there.
                        largeurText = PointsToMillimeters(canvas.GetEffectiveStringWidth(camembert.NomMin, True))

                        'pour  positionner le texte ; formule de  trigo
                        Dim demiLongeur As Single = (((Math.PI / 2) - Math.Abs((Math.PI / 2) - (Val(camembert.angleMinMaxWidth) * Math.PI / 180))) / Math.PI) * 2
                        XMax = XText - ((deltaLX + demiLongeur * 3) * Math.Cos(camembert.angleMinMaxWidth * Math.PI / 180) * myBouton.Ech)
                        YMax = YText - ((deltaHY + demiLongeur * 3) * Math.Sin(camembert.angleMinMaxWidth * Math.PI / 180) * myBouton.Ech)
                        AddTextAligned(0, camembert.NomMin, ConvertX(XMax - ((((1.57 - (camembert.angleMinMaxWidth * Math.PI / 180)) * 2) - 2) * myBouton.Ech) - largeurText), ConvertY(YMax - 2 * myBouton.Ech + hauteurText), 0)

                    End If

                    If Not IsNothing(camembert.angleMaxMaxWidth) Then
                        'pour  positionner le texte ; formule de  trigo
                        Dim demiLongeur As Single = (((Math.PI / 2) - Math.Abs((Math.PI / 2) - (Val(camembert.angleMaxMaxWidth) * Math.PI / 180))) / Math.PI) * 2
                        XMax = XText - ((deltaLX + demiLongeur * 3) * Math.Cos(camembert.angleMaxMaxWidth * Math.PI / 180) * myBouton.Ech)
                        YMax = YText - ((deltaHY + demiLongeur * 3) * Math.Sin(camembert.angleMaxMaxWidth * Math.PI / 180) * myBouton.Ech)
                        AddTextAligned(0, camembert.NomMax, ConvertX(XMax - ((((1.57 - (camembert.angleMaxMaxWidth * Math.PI / 180)) * 2) - 2) * myBouton.Ech) - 6 * myBouton.Ech), ConvertY(YMax - 2 * myBouton.Ech + hauteurText), 0)

                    End If


                    ' valeur de l indicateur
                    canvas.SetFontAndSize(bf_helv_bold, 14 * EchelleLocale)
                    hauteurText = PointsToMillimeters(14 * EchelleLocale)

                    If camembert.afficheValeur = System.Windows.Visibility.Visible AndAlso Not IsNothing(camembert.ValeurText) Then
                        largeurText = PointsToMillimeters(canvas.GetEffectiveStringWidth(camembert.ValeurText, True))

                        ' Vertical lift of the value above the reference line, in scaled mm: 3 by
                        ' default, 4 for Icownic and 8 for an Icownic round gauge.
                        Dim pourcent As Integer = 3
                        If GestionInterfaces.ApplicationJalveLio.Icownic Then
                            pourcent = 4
                            If camembert.afficheCamembertRonde = System.Windows.Visibility.Visible Then
                                pourcent = 8
                            End If
                        End If

                        AddTextAligned(0, camembert.ValeurText, ConvertX(XText - (largeurText / 2)), ConvertY(YText - (pourcent * myBouton.Ech) + hauteurText), 0)

                    End If
                End If

                ' AIGUILLE
                Dim NomImageAnimee As String = REP_APPLI + "/Images/Indicateurs/aiguille.png"
                If GestionInterfaces.ApplicationJalveLio.Icownic Then
                    NomImageAnimee = REP_APPLI + "/Images/Icownic/aiguille.png"
                End If

                If System.IO.File.Exists(NomImageAnimee) Then
                    Dim _imgUri As New Uri(NomImageAnimee, UriKind.Absolute)
                    Dim img As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(_imgUri)
                    Dim laarg As Integer = 18
                    If GestionInterfaces.ApplicationJalveLio.Icownic Then laarg = 14
                    ' The height bound (page width times the image's aspect ratio) is never the
                    ' limiting side, so the needle ends up laarg mm wide, scaled.
                    img.ScaleToFit(MillimetersToPoints(laarg * myBouton.Ech), doc.PageSize.Width * img.Height / img.Width)

                    Dim angle As Single = camembert.angleAguille

                    Dim Xpos1 As Single
                    Dim Xpos2 As Single

                    ' Vertical offset of the needle pivot within the button; only the Icownic
                    ' round gauge drops it 4 mm further for angles outside 0..180.
                    Dim hauteurY As Integer = Hauteur - 8
                    If GestionInterfaces.ApplicationJalveLio.Icownic Then
                        hauteurY = Hauteur + Ypos - 4

                        If camembert.afficheCamembertRonde = System.Windows.Visibility.Visible Then
                            hauteurY = Hauteur - 18
                            ' 370 pour rangement dans tiroir
                            If angle < 0 Or angle > 180 Then
                                hauteurY = Hauteur - 18 + 4
                            End If
                        End If
                    End If

                    ' angleAguille is in degrees; the value is converted to radians for the
                    ' offsets below and converted back for the rotation.
                    angle = (angle * Math.PI / 180)

                    ' The placement shifts the unrotated image so its pivot stays near the gauge
                    ' centre. At 0° Xpos1 is centre minus laarg, and above 90° the cosine term is
                    ' dropped (Xpos2).
                    Dim Largeur2 As Integer = Largeur / 2
                    Xpos1 = ((Largeur2) * myBouton.Ech) - (img.ScaledHeight * myBouton.Ech * Math.Sin(angle) / 4) - ((Math.Cos(angle) * laarg) * myBouton.Ech)
                    Xpos2 = ((Largeur2) * myBouton.Ech) - (img.ScaledHeight * myBouton.Ech * Math.Sin(angle) / 2)

                    If angle > Math.PI / 2 Then
                        img.SetAbsolutePosition(ConvertX(myBouton.Xpos + (Xpos * myBouton.Ech) + Xpos2), ConvertY(myBouton.Ypos + (hauteurY * myBouton.Ech) + PointsToMillimeters(img.ScaledHeight)))
                    Else
                        img.SetAbsolutePosition(ConvertX(myBouton.Xpos + (Xpos * myBouton.Ech) + Xpos1), ConvertY(myBouton.Ypos + (hauteurY * myBouton.Ech) + PointsToMillimeters(img.ScaledHeight)))
                    End If

                    ' iTextSharp rotates counter-clockwise for positive degrees, so the negative
                    ' angle turns the needle clockwise by the gauge angle.
                    img.RotationDegrees = -angle * 180 / Math.PI

                    doc.Add(img)
                End If
            Else
                Return
            End If
        Catch ex As Exception
            ' Any failure (missing data, unreadable image) is only logged, and items already added
            ' stay on the page.
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

    End Sub

    ''' <summary>
    ''' Prints the milk-per-day-of-life figure, either as the Icownic layout (label, icon, green
    ''' value, unit) or as a logo followed by a large value and two unit lines.
    ''' </summary>
    Private Sub ImprimerVerilait(ByVal myBouton As ModeleBouton, Optional ByVal noPage As Integer = 3, Optional ByVal etape As EtapeCalcul = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim donnees As DonneesCalcul
            ' A supplied EtapeCalcul supplies its own data; otherwise the page's model data are
            ' fetched.
            If IsNothing(etape) Then
                donnees = RenvoieDonneesModele(noPage, True)
            Else
                donnees = etape.Donnees
            End If
            Dim image As iTextSharp.text.Image = Nothing

            Dim Verilait As Single = donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.Verilait
            ' Zero or negative values print nothing.
            If Verilait <= 0 Then Return

            If GestionInterfaces.ApplicationJalveLio.Icownic Then
                Dim nom As String

                ' texte lait /

                nom = Traduire("Lait/j de vie")
                canvas.SetFontAndSize(bf_helv, 14 * myBouton.Ech)
                Dim hauteurText As Single = PointsToMillimeters(14 * myBouton.Ech)
                AddTextAligned(0, nom, ConvertX(myBouton.Xpos + 5 * myBouton.Ech), ConvertY(myBouton.Ypos + (5 * myBouton.Ech) + hauteurText), 0)

                ' This icon's existence isn't checked, so a missing file raises, and the catch
                ' then skips the value and unit that follow.
                Dim _imgUri As New Uri(REP_APPLI + "/Images/Icownic/lait par jour.png", UriKind.Absolute)
                image = iTextSharp.text.Image.GetInstance(_imgUri)
                image.ScaleToFit(MillimetersToPoints(20 * myBouton.Ech), MillimetersToPoints(20 * myBouton.Ech) * image.Height / image.Width)
                ' The X is built in converted units: the button's left edge plus its scaled width
                ' in points, minus 1.5 icon widths, which right-aligns the icon inside the button.
                image.SetAbsolutePosition(ConvertX(myBouton.Xpos) + RenvoieLargeur(myBouton) * doc.PageSize.Width / 100 * myBouton.Ech - image.ScaledWidth * 1.5, ConvertY(myBouton.Ypos + PointsToMillimeters(image.ScaledHeight)))
                doc.Add(image)

                nom = CStr(Arrondi(Verilait))
                canvas.SetFontAndSize(bf_helv_bold, 14 * myBouton.Ech)
                ' The value is drawn in green and the fill is reset to black right after, so later
                ' text on the shared canvas is not coloured.
                canvas.SetColorFill(New BaseColor(133, 179, 63))
                hauteurText = PointsToMillimeters(14 * myBouton.Ech)
                Dim largeurText As Single
                largeurText = PointsToMillimeters(canvas.GetEffectiveStringWidth(nom, True))
                AddTextAligned(0, nom, ConvertX(myBouton.Xpos + (5 * myBouton.Ech)), ConvertY(myBouton.Ypos + (20 * myBouton.Ech) + hauteurText), 0)
                canvas.SetColorFill(New BaseColor(0, 0, 0))
                nom = Traduire("L/j")
                canvas.SetFontAndSize(bf_helv, 14 * myBouton.Ech)
                hauteurText = PointsToMillimeters(14 * myBouton.Ech)
                ' The unit follows the value: the value starts 5 mm in, and the unit starts 10 mm
                ' plus the value's width in, leaving a 5 mm gap.
                AddTextAligned(0, nom, ConvertX(myBouton.Xpos + (10 * myBouton.Ech) + largeurText), ConvertY(myBouton.Ypos + (20 * myBouton.Ech) + hauteurText), 0)

            Else
                If System.IO.File.Exists(REP_APPLI + "/Images/Logos/Verilait.jpg") Then
                    Dim _imgUri As New Uri(REP_APPLI + "/Images/Logos/Verilait.jpg", UriKind.Absolute)
                    image = iTextSharp.text.Image.GetInstance(_imgUri)
                    ' The logo is scaled to 52 mm wide, scaled; without the file, image stays
                    ' Nothing and the text block below is skipped.
                    image.ScaleToFit(MillimetersToPoints(52 * myBouton.Ech), MillimetersToPoints(52 * myBouton.Ech) * image.Height / image.Width)
                    image.SetAbsolutePosition(ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos + PointsToMillimeters(image.ScaledHeight)))
                    doc.Add(image)
                End If

                If Not IsNothing(image) Then

                    Dim texte As String
                    Dim largeurText As Single
                    Dim hauteurText As Single


                    ' second
                    canvas.SetFontAndSize(bf_helv_bold, 45 * myBouton.Ech)
                    ' The ascent of the actual digits at 45 pt is used to centre the large value
                    ' vertically on the logo's middle.
                    hauteurText = PointsToMillimeters(bf_helv_bold.GetAscentPoint(CStr(Arrondi(Verilait)), 45 * myBouton.Ech))
                    texte = Arrondi(Verilait)
                    AddTextAligned(0, texte, ConvertX(myBouton.Xpos + PointsToMillimeters(image.ScaledWidth) + (1 * myBouton.Ech)), ConvertY(myBouton.Ypos + (PointsToMillimeters(image.ScaledHeight) / 2) + (hauteurText / 2)), 0)
                    largeurText = PointsToMillimeters(canvas.GetEffectiveStringWidth(CStr(Arrondi(Verilait)), True))

                    Dim X As Single

                    ' The unit lines start 1 mm after the value's right edge (the value itself
                    ' starts 1 mm after the logo).
                    X = myBouton.Xpos + PointsToMillimeters(image.ScaledWidth) + (2 * myBouton.Ech) + largeurText

                    ' premier
                    canvas.SetFontAndSize(bf_helv, 10 * myBouton.Ech)
                    hauteurText = PointsToMillimeters(10 * myBouton.Ech)
                    ' The two 10 pt lines sit 2 mm, scaled, above and below the logo's middle,
                    ' forming a stacked unit beside the number.
                    AddTextAligned(0, Traduire("L/jour"), ConvertX(X), ConvertY(myBouton.Ypos + (PointsToMillimeters(image.ScaledHeight) / 2) + (hauteurText / 2) - (2 * myBouton.Ech)), 0)

                    ' troisieme
                    AddTextAligned(0, Traduire("de vie"), ConvertX(X), ConvertY(myBouton.Ypos + (PointsToMillimeters(image.ScaledHeight) / 2) + (hauteurText / 2) + (2 * myBouton.Ech)), 0)
                End If
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

    End Sub

    ''' <summary>
    ''' Prints one pre-made picture for the colostrum-potential level, chosen by file name from the
    ''' computed value.
    ''' </summary>
    Private Sub ImprimerPotentielColostral(ByVal myBouton As ModeleBouton, Optional ByVal noPage As Integer = 3, Optional ByVal etape As EtapeCalcul = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim donnees As DonneesCalcul
            If IsNothing(etape) Then
                donnees = RenvoieDonneesModele(noPage, True)
            Else
                donnees = etape.Donnees
            End If
            Dim nom As String = REP_APPLI + "/Images/Indicateurs/"
            ' Presentation code 2 selects a different family of pictures under the same folder.
            If GestionInterfaces.ApplicationJalveLio.Code_presentation = 2 Then
                nom += "Potentiel_predistrum"
            Else
                nom += "Potentiel_colostral"
            End If

            ' No picture when both UFL and MAT supplies are zero; And evaluates both sides.
            If donnees.Apports.UFL = 0 And donnees.Apports.SystemeProteique.MAT = 0 Then Return

            ' The level is appended to the base name, e.g. a PotentielColostral of 3 gives
            ' ".../Potentiel_colostral3.jpg". The path is kept in the shared nomImage variable,
            ' and a level without a matching file prints nothing.
            nomImage = nom & Val(donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.PotentielColostral) & ".jpg"
            If System.IO.File.Exists(nomImage) Then
                Dim _imgUri As New Uri(nomImage, UriKind.Absolute)
                Dim img As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(_imgUri)
                img.ScaleToFit(MillimetersToPoints(29 * myBouton.Ech), MillimetersToPoints(29 * myBouton.Ech) * img.Height / img.Width)
                img.SetAbsolutePosition(ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos + PointsToMillimeters(img.ScaledHeight)))
                doc.Add(img)
            End If


        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub


    ''' <summary>
    ''' Prints the CO2 indicator: for Icownic, a title, two pictures and an arrow at one of three
    ''' heights; otherwise a picture with a symbol arrow, the rounded value and a unit caption whose
    ''' vertical position depends on value thresholds.
    ''' </summary>
    Private Sub ImprimerCO2(ByVal myBouton As ModeleBouton, ByVal noPage As Integer)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim donnees As DonneesCalcul
            donnees = RenvoieDonneesModele(noPage, True)

            Dim Valeur As Single = donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.CO2
            'utile pour valider que l'on a toujours des valeurs nulles des qu'un indicateur est calcule - indicateur peut etre en erreur et saut de ligne...
            If Valeur <= 0 And Not ADMINISTRATEUR Then
                Return
            End If
            Dim nom As String
            Dim hauteurText As Single
            Dim largeurText As Single

            If GestionInterfaces.ApplicationJalveLio.Icownic Then
                ' The view is refreshed only to get TopArrow, the arrow's position.
                Dim vue As New CO2View
                vue.Rafraichit(RationEnCours, donnees)

                nom = Traduire("Impact climatique")
                canvas.SetFontAndSize(bf_helv, 14 * myBouton.Ech)
                hauteurText = PointsToMillimeters(14 * myBouton.Ech)
                largeurText = PointsToMillimeters(canvas.GetEffectiveStringWidth(nom, True))
                AddTextAligned(0, nom, ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos + (hauteurText)), 0)

                Dim image As iTextSharp.text.Image
                If System.IO.File.Exists(REP_APPLI + "/Images/Icownic/MatriCIEL.jpg") Then
                    Dim _imgUri As New Uri(REP_APPLI + "/Images/Icownic/MatriCIEL.jpg", UriKind.Absolute)
                    image = iTextSharp.text.Image.GetInstance(_imgUri)
                    image.ScaleToFit(MillimetersToPoints(50 * myBouton.Ech), MillimetersToPoints(50 * myBouton.Ech) * image.Height / image.Width)
                    image.SetAbsolutePosition(ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos + (20 * myBouton.Ech) + PointsToMillimeters(image.ScaledHeight)))
                    doc.Add(image)
                End If

                If System.IO.File.Exists(REP_APPLI + "/Images/Icownic/impact climatique.png") Then
                    Dim _imgUri As New Uri(REP_APPLI + "/Images/Icownic/impact climatique.png", UriKind.Absolute)
                    image = iTextSharp.text.Image.GetInstance(_imgUri)
                    ' h is the button height as a percentage of page height in points, scaled, so
                    ' the picture is fitted by height with its aspect ratio kept.
                    Dim h As Single = RenvoieHauteur(myBouton) * doc.PageSize.Height / 100 * myBouton.Ech
                    image.ScaleToFit(h * image.Width / image.Height, h)
                    image.SetAbsolutePosition(ConvertX(myBouton.Xpos + (55 * myBouton.Ech)), ConvertY(myBouton.Ypos + PointsToMillimeters(image.ScaledHeight)))
                    doc.Add(image)

                    If System.IO.File.Exists(REP_APPLI + "/Images/Icownic/new arrow.png") Then
                        Dim top As Single = vue.TopArrow
                        Dim pos As Single
                        ' TopArrow 0, 1 or 2 maps to 20, 35 or 50 mm, scaled; any other value
                        ' leaves pos at 0, the button's top.
                        Select Case top
                            Case 0 : pos = 20 * myBouton.Ech
                            Case 1 : pos = 35 * myBouton.Ech
                            Case 2 : pos = 50 * myBouton.Ech
                        End Select
                        _imgUri = New Uri(REP_APPLI + "/Images/Icownic/new arrow.png", UriKind.Absolute)
                        image = iTextSharp.text.Image.GetInstance(_imgUri)
                        h = RenvoieHauteur(myBouton) * doc.PageSize.Height / 100 * myBouton.Ech
                        image.ScaleToFit(MillimetersToPoints(10 * myBouton.Ech), MillimetersToPoints(10 * myBouton.Ech) * image.Height / image.Width)
                        image.SetAbsolutePosition(ConvertX(myBouton.Xpos + (71 * myBouton.Ech)), ConvertY(myBouton.Ypos + pos + PointsToMillimeters(image.ScaledHeight)))
                        doc.Add(image)
                    End If
                End If
            Else
                ' image stays Nothing when GES.jpg is missing; every text below checks for it and
                ' is skipped.
                Dim image As iTextSharp.text.Image
                If System.IO.File.Exists(REP_APPLI + "/Images/Indicateurs/GES.jpg") Then
                    Dim _imgUri As New Uri(REP_APPLI + "/Images/Indicateurs/GES.jpg", UriKind.Absolute)
                    image = iTextSharp.text.Image.GetInstance(_imgUri)
                    image.ScaleToFit(MillimetersToPoints(40 * myBouton.Ech), MillimetersToPoints(40 * myBouton.Ech) * image.Height / image.Width)
                    image.SetAbsolutePosition(ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos + PointsToMillimeters(image.ScaledHeight)))
                    doc.Add(image)
                End If

                Dim posTop As Single

                Dim libelleUnite As String
                ' Codes 20 and 52 use a per-kg-gain unit with thresholds 16.5/17.5. Above the
                ' upper bound the offset is +7.22, below the lower bound -10.84, and in between
                ' -2.65. Each offset is in scaled mm and added to Y.
                If RationEnCours.Code_production = 20 Or RationEnCours.Code_production = 52 Then
                    libelleUnite = "(" & Traduire("En kg d'équivalent CO2/kg GMQ") & ")"
                    If Valeur > 17.5 Then
                        posTop = 7.22 * myBouton.Ech
                    ElseIf Valeur < 16.5 Then
                        posTop = -10.84 * myBouton.Ech
                    Else
                        posTop = -2.65 * myBouton.Ech
                    End If
                Else
                    libelleUnite = "(" & Traduire("En kg d'équivalent CO2/l lait") & ")"
                    ' Milk productions in this list use thresholds 0.7/1, e.g. 0.8 gives -2.65;
                    ' other productions use 0.9/1.1.
                    Dim productionsLait As Declarations.CodesProductions() = {Declarations.CodesProductions.VLDL, Declarations.CodesProductions.VLML, Declarations.CodesProductions.VLFL, Declarations.CodesProductions.VLRobot}
                    If productionsLait.Contains(CType(RationEnCours.Code_production, Declarations.CodesProductions)) Then
                        If Valeur > 1 Then
                            posTop = 7.22 * myBouton.Ech
                        ElseIf Valeur < 0.7 Then
                            posTop = -10.84 * myBouton.Ech
                        Else
                            posTop = -2.65 * myBouton.Ech
                        End If
                    Else
                        If Valeur > 1.1 Then
                            posTop = 7.22 * myBouton.Ech
                        ElseIf Valeur < 0.9 Then
                            posTop = -10.84 * myBouton.Ech
                        Else
                            posTop = -2.65 * myBouton.Ech
                        End If
                    End If
                End If

                ' arrows
                If System.IO.File.Exists("c:/windows/fonts/wingding_0.ttf") Then
                    ' The symbol font is loaded from its file on each call and embedded; the arrow
                    ' glyph is drawn at 78% of the picture width, halfway down plus posTop.
                    Dim symbole As BaseFont = BaseFont.CreateFont("c:/windows/fonts/wingding_0.ttf", BaseFont.CP1252, BaseFont.EMBEDDED)

                    hauteurText = PointsToMillimeters(27 * myBouton.Ech)

                    canvas.SetFontAndSize(symbole, 27 * myBouton.Ech)
                    If Not IsNothing(image) Then
                        AddTextAligned(0, "ç", ConvertX(myBouton.Xpos + (PointsToMillimeters(image.ScaledWidth) * 0.78)), ConvertY(myBouton.Ypos + posTop + (PointsToMillimeters(image.ScaledHeight) * 0.5) + hauteurText), 0)
                    End If
                End If

                ' Measured with whatever font the canvas currently holds, the symbol font if it
                ' was loaded, and used to place the value just after the arrow.
                largeurText = PointsToMillimeters(canvas.GetEffectiveStringWidth("ç", True))

                'second
                canvas.SetFontAndSize(bf_helv_bold, 18 * myBouton.Ech)
                hauteurText = PointsToMillimeters(18 * myBouton.Ech)
                If Not IsNothing(image) Then
                    ' The value sits 1 mm after the arrow at the same posTop, so arrow and number
                    ' move together with the threshold band.
                    AddTextAligned(0, CStr(Arrondi(Valeur)), ConvertX(myBouton.Xpos + (PointsToMillimeters(image.ScaledWidth) * 0.78) + largeurText + (1 * myBouton.Ech)), ConvertY(myBouton.Ypos + posTop + (PointsToMillimeters(image.ScaledHeight) * 0.5) + (0.5 * myBouton.Ech) + hauteurText), 0)
                End If

                'premier
                canvas.SetFontAndSize(bf_helv, 10 * myBouton.Ech)
                hauteurText = PointsToMillimeters(10 * myBouton.Ech)
                ' The unit caption is centred under the picture using its measured width.
                largeurText = PointsToMillimeters(canvas.GetEffectiveStringWidth(libelleUnite, True))
                If Not IsNothing(image) Then
                    AddTextAligned(0, libelleUnite, ConvertX(myBouton.Xpos + (PointsToMillimeters(image.ScaledWidth) / 2) - (largeurText / 2)), ConvertY(myBouton.Ypos + (PointsToMillimeters(image.ScaledHeight)) + hauteurText), 0)
                End If
            End If

        Catch ex As Exception
            ' Errors are logged and swallowed like in the other routines.
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub


End Module
