' Draws calculated indicator blocks onto the PDF page being built: the ECM per MSI feed
' efficiency, the water need in litres, and a sieving chart of particle-size classes. Each printer
' reads its figures from the given calculation step, or from the model data for the page number
' when no step is passed. It then places images and text from the button's Xpos, Ypos, width and
' height percentages and its scale factor Ech. Lengths are worked in millimetres and turned into
' page coordinates by ConvertX and ConvertY just before drawing. Font sizes are in points and
' converted with PointsToMillimeters to step lines. Text widths are measured with
' GetEffectiveStringWidth, which uses the canvas's current font, so each method sets the font
' before measuring.
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.Utilities
Imports System.Drawing.Printing
Imports System.Drawing.Text
Imports LansaTro.TraitementChaines
Imports LansaTro.Declarations
Imports LansaTro.DeclarationsCustom
Imports LansaTro.FunctionsApplication

Partial Module Impression

    ''' <summary>
    ''' Only left alignment is used here, with iText's ALIGN_LEFT as its value; every centred text
    ''' below computes its own X from the measured string width instead.
    ''' </summary>
    Public Enum CAlign
        Left = PdfContentByte.ALIGN_LEFT
    End Enum

#Region "partie Impression Indicateurs Calculés"

    ''' <summary>
    ''' Prints the feed efficiency block. Nothing is drawn when the value is zero or negative.
    ''' Errors are logged and not passed on, so a failure leaves whatever was already drawn on the
    ''' page.
    ''' </summary>
    Private Sub ImprimerECMMSI(ByVal myBouton As ModeleBouton, Optional ByVal noPage As Integer = 3, Optional ByVal etape As EtapeCalcul = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim myY As Single
            Dim sizeEcm As Single
            Dim myText As String
            Dim myDonnees As DonneesCalcul
            ' With no step, the data comes from the model for noPage (default 3); a given step's
            ' own data takes priority.
            If IsNothing(etape) Then
                myDonnees = RenvoieDonneesModele(noPage, True)
            Else
                myDonnees = etape.Donnees
            End If
            Dim myEcm As Single = myDonnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.ECMMSI
            If myEcm <= 0 Then Exit Sub
            ' There are two layouts. The Icownic one puts the title on top, a small icon at the
            ' right edge and a green value. The other writes the text over a background image.
            If GestionInterfaces.ApplicationJalveLio.Icownic Then
                myText = Traduire("Efficacité alimentaire", False, False, "")
                canvas.SetFontAndSize(bf_helv, 14 * myBouton.Ech)
                ' myY is one line of the 14-point font in millimetres (about 4.94 mm at Ech 1).
                ' Adding it to the Y puts the baseline one line down, so the text's top sits near
                ' the given offset.
                myY = PointsToMillimeters(14 * myBouton.Ech)
                AddTextAligned(CAlign.left _
                   , myText _
                   , ConvertX(myBouton.Xpos + 5 * myBouton.Ech), ConvertY(myBouton.Ypos + 5 * myBouton.Ech + myY), 0)
                Dim uriImage As Uri = New Uri(REP_APPLI & "/Images/Icownic/efficacite.png", UriKind.Absolute)
                Dim imgECM As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(uriImage)
                ' The fit box's height is its width times the image's aspect ratio, so the image
                ' keeps its proportions and comes out 20 mm × Ech wide (about 56.7 points at Ech
                ' 1).
                imgECM.ScaleToFit(MillimetersToPoints(20 * myBouton.Ech), MillimetersToPoints(20 * myBouton.Ech) * imgECM.Height / imgECM.Width)
                ' X is in points because the button width is a percentage of the page width; for
                ' example, 25 % of a 595-point page at Ech 1 is 148.75 points. Subtracting 1.5
                ' image widths leaves half an image width of margin at the right edge. iText
                ' positions an image by its lower-left corner, so the scaled height is added to
                ' Ypos to hang the image from the top.
                imgECM.SetAbsolutePosition(ConvertX(myBouton.Xpos) + RenvoieLargeur(myBouton) * doc.PageSize.Width / 100 * myBouton.Ech - imgECM.ScaledWidth * 1.5, ConvertY(myBouton.Ypos + PointsToMillimeters(imgECM.ScaledHeight)))
                doc.Add(imgECM)
                myText = FunctionsApplication.Arrondi(myEcm)
                canvas.SetFontAndSize(bf_helv_bold, 14 * myBouton.Ech)
                canvas.SetColorFill(New BaseColor(133, 179, 63))
                myY = PointsToMillimeters(14 * myBouton.Ech)
                ' The value's width is measured in the bold font just set, because the unit label
                ' is placed right after it.
                sizeEcm = PointsToMillimeters(canvas.GetEffectiveStringWidth(myText, True))
                AddTextAligned(CAlign.left _
                       , myText _
                       , ConvertX(myBouton.Xpos + 5 * myBouton.Ech), ConvertY(myBouton.Ypos + 20 * myBouton.Ech + myY), 0)
                ' The fill colour goes back to black so that the unit label and any later drawing
                ' are not green.
                canvas.SetColorFill(New BaseColor(0, 0, 0))
                myText = Traduire("kg PL7 / kg de MSI", False, False, "")
                canvas.SetFontAndSize(bf_helv, 14 * myBouton.Ech)
                myY = PointsToMillimeters(14 * myBouton.Ech)
                ' The unit starts 5 mm × Ech after the value ends: the value begins at Xpos +
                ' 5·Ech and the unit at Xpos + 10·Ech + the value's width.
                AddTextAligned(CAlign.left _
                       , myText _
                       , ConvertX(myBouton.Xpos + 10 * myBouton.Ech + sizeEcm), ConvertY(myBouton.Ypos + 20 * myBouton.Ech + myY), 0)
            Else
                Dim uriImage As Uri = New Uri(REP_APPLI & "/Images/Indicateurs/ECM.jpg", UriKind.Absolute)
                Dim imgECM As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(uriImage)
                ' The background image is 100 mm × Ech wide with its aspect ratio kept, and the
                ' text rows are placed at fractions of its height.
                imgECM.ScaleToFit(MillimetersToPoints(100 * myBouton.Ech), MillimetersToPoints(100 * myBouton.Ech) * imgECM.Height / imgECM.Width)
                imgECM.SetAbsolutePosition(ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos + PointsToMillimeters(imgECM.ScaledHeight)))
                doc.Add(imgECM)
                myText = Traduire("Efficacité alimentaire", False, False, "")
                canvas.SetFontAndSize(bf_helv, 14 * myBouton.Ech)
                myY = PointsToMillimeters(14 * myBouton.Ech)
                ' The title baseline sits at a quarter of the image height plus one line, raised
                ' by Ech.
                AddTextAligned(CAlign.left _
                   , myText _
                   , ConvertX(myBouton.Xpos + 5 * myBouton.Ech), ConvertY(myBouton.Ypos + PointsToMillimeters(imgECM.ScaledHeight) / 4 - myBouton.Ech + myY), 0)
                myText = FunctionsApplication.Arrondi(myEcm)
                canvas.SetFontAndSize(bf_helv_bold, 14 * myBouton.Ech)
                myY = PointsToMillimeters(14 * myBouton.Ech)
                sizeEcm = PointsToMillimeters(canvas.GetEffectiveStringWidth(myText, True))
                ' The value and unit share one baseline at half the image height plus one line.
                ' The unit follows the value with a 1 mm × Ech gap (its 6·Ech start minus the
                ' value's 5·Ech start).
                AddTextAligned(CAlign.left _
                       , myText _
                       , ConvertX(myBouton.Xpos + 5 * myBouton.Ech), ConvertY(myBouton.Ypos + 2 * PointsToMillimeters(imgECM.ScaledHeight) / 4 - myBouton.Ech + myY), 0)
                myText = Traduire("kg ECM / kg de MSI", False, False, "")
                canvas.SetFontAndSize(bf_helv, 14 * myBouton.Ech)
                myY = PointsToMillimeters(14 * myBouton.Ech)
                AddTextAligned(CAlign.left _
                       , myText _
                       , ConvertX(myBouton.Xpos + 6 * myBouton.Ech + sizeEcm), ConvertY(myBouton.Ypos + 2 * PointsToMillimeters(imgECM.ScaledHeight) / 4 - myBouton.Ech + myY), 0)
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Prints the water need in litres. It is skipped when the value is zero or negative, and
    ''' errors are logged without being passed on.
    ''' </summary>
    Private Sub ImprimerBesoinEnEau(ByVal myBouton As ModeleBouton, Optional ByVal noPage As Integer = 3, Optional ByVal etape As EtapeCalcul = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim myY As Single
            Dim mytextW As Single
            Dim myText As String
            Dim myDonnees As DonneesCalcul
            If IsNothing(etape) Then
                myDonnees = RenvoieDonneesModele(noPage, True)
            Else
                myDonnees = etape.Donnees
            End If
            Dim myEau As Single = myDonnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.BesoinEnEau
            If myEau <= 0 Then Exit Sub
            Dim uriImage As Uri
            If GestionInterfaces.ApplicationJalveLio.Icownic Then
                myText = Traduire("Besoin en eau", False, False, "")
                canvas.SetFontAndSize(bf_helv_bold, (9 * myBouton.Ech))
                myY = PointsToMillimeters(9 * myBouton.Ech)
                mytextW = PointsToMillimeters(canvas.GetEffectiveStringWidth(myText, True))
                ' The button width is converted to millimetres so it can be mixed with Xpos
                ' offsets. Every element of this layout is centred with X = Xpos + (width −
                ' element width) / 2.
                Dim myLargeur As Single = PointsToMillimeters(RenvoieLargeur(myBouton) * doc.PageSize.Width / 100 * myBouton.Ech)
                AddTextAligned(CAlign.left _
                   , myText _
                   , ConvertX(myBouton.Xpos + (myLargeur - mytextW) / 2), ConvertY(myBouton.Ypos + myY), 0)
                uriImage = New Uri(REP_APPLI & "/Images/Icownic/eau.png", UriKind.Absolute)
                Dim imgH2O As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(uriImage)
                ' The icon takes 80 % of the button width in points, and its height comes from the
                ' image's aspect ratio.
                imgH2O.ScaleToFit(RenvoieLargeur(myBouton) * doc.PageSize.Width / 100 * myBouton.Ech * 0.8, RenvoieLargeur(myBouton) * doc.PageSize.Width / 100 * myBouton.Ech * 0.8 * imgH2O.Height / imgH2O.Width)
                ' The icon's top sits half a line below the title baseline, which is 1.5 lines
                ' from Ypos.
                imgH2O.SetAbsolutePosition(ConvertX(myBouton.Xpos + (myLargeur - PointsToMillimeters(imgH2O.ScaledWidth)) / 2), ConvertY(myBouton.Ypos + myY * 3 / 2 + PointsToMillimeters(imgH2O.ScaledHeight)))
                doc.Add(imgH2O)
                ' The value still uses the 9-point bold font set for the title, and its width is
                ' measured again in that font for centring.
                myText = FunctionsApplication.Arrondi(myEau) & Traduire(" Litres", False, False, "")
                mytextW = PointsToMillimeters(canvas.GetEffectiveStringWidth(myText, True))
                ' The baseline lies 1.5 lines below the icon's bottom edge, that is 3 lines plus
                ' the icon height from Ypos.
                AddTextAligned(CAlign.left _
                   , myText _
                   , ConvertX(myBouton.Xpos + (myLargeur - mytextW) / 2), ConvertY(myBouton.Ypos + myY * 3 + PointsToMillimeters(imgH2O.ScaledHeight)), 0)
            Else
                uriImage = New Uri(REP_APPLI & "/Images/Indicateurs/Besoin_eau.jpg", UriKind.Absolute)
                Dim imgH2O As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(uriImage)
                ' A small icon 10.7 mm × Ech wide sits at the button's top-left, and the value is
                ' drawn in a rounded box to its right.
                imgH2O.ScaleToFit(MillimetersToPoints(10.7 * myBouton.Ech), MillimetersToPoints(10.7 * myBouton.Ech) * imgH2O.Height / imgH2O.Width)
                imgH2O.SetAbsolutePosition(ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos + PointsToMillimeters(imgH2O.ScaledHeight)))
                doc.Add(imgH2O)
                myText = FunctionsApplication.Arrondi(myEau) & Traduire(" Litres", False, False, "")
                canvas.SetFontAndSize(bf_helv_bold, (20 * myBouton.Ech))
                myY = PointsToMillimeters(20 * myBouton.Ech)
                mytextW = PointsToMillimeters(canvas.GetEffectiveStringWidth(myText, True))
                ' The box runs from 2·Ech to 6·Ech + the text width right of the icon. Vertically
                ' it spans ±2/3 of a 20-point line around the icon's mid-height; a line is about
                ' 7.06 mm at Ech 1, so the span is about ±4.7 mm.
                DrawRoundRectangle(ConvertX(myBouton.Xpos + PointsToMillimeters(imgH2O.ScaledWidth) + 2 * myBouton.Ech) _
                                   , ConvertY(myBouton.Ypos + PointsToMillimeters(imgH2O.ScaledHeight) / 2 - 2 * myY / 3) _
                                   , ConvertX(myBouton.Xpos + PointsToMillimeters(imgH2O.ScaledWidth) + 6 * myBouton.Ech + mytextW) _
                                   , ConvertY(myBouton.Ypos + PointsToMillimeters(imgH2O.ScaledHeight) / 2 + 2 * myY / 3) _
                                   , myBouton.Ech _
                                   , System.Windows.Media.Color.FromRgb(166, 216, 255) _
                                   , System.Windows.Media.Color.FromRgb(230, 230, 230))
                canvas.SetFontAndSize(bf_helv_bold, (20 * myBouton.Ech))
                myY = PointsToMillimeters(20 * myBouton.Ech)
                ' The text starts 1·Ech inside the box's left edge, leaving 3·Ech after it. A
                ' baseline at mid-height + line/3 roughly centres the glyphs in the box.
                AddTextAligned(CAlign.left _
                   , myText _
                   , ConvertX(myBouton.Xpos + PointsToMillimeters(imgH2O.ScaledWidth) + 3 * myBouton.Ech), ConvertY(myBouton.Ypos + PointsToMillimeters(imgH2O.ScaledHeight) / 2 + myY / 3), 0)
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub


#Region "partie Graphes Tamisages"
    ''' <summary>
    ''' Draws one sieving column as a box with whiskers and a value marker. maxValeur maps to startY
    ''' and minValeur to startY + height. There is no Try here, so an exception from a Parse ends at
    ''' the caller's Catch.
    ''' </summary>
    Private Sub ImprimerGraphTailleParticules(ByVal myBouton As ModeleBouton, ByVal startX As Single, ByVal startY As Single, ByVal width As Single, ByVal height As Single, ByVal minValeur As Single, ByVal maxValeur As Single, ByVal newCodeIndicateur As Integer, Optional ByVal noPage As Integer = 3, Optional ByVal etape As EtapeCalcul = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim myH As Single
        Dim myDonnees As DonneesCalcul
        If IsNothing(etape) Then
            myDonnees = RenvoieDonneesModele(noPage, True)
        Else
            myDonnees = etape.Donnees
        End If
        myH = GestionCalcul.RenvoieValeurTamisage(newCodeIndicateur, myDonnees, RationEnCours)
        Dim myMinMin, myMinMax, myMaxMin, myMaxMax As Single
        ' This is the same lookup the shown caller used to select the column. When nothing is
        ' found, the four bounds stay 0.
        Dim indic As IndicateurProduction = IndicateurProductionRepository.GetElement(RationEnCours.Code_production.Value, RationEnCours.Code_race.Value,
                                                                                      newCodeIndicateur, 0, -1)
        If Not IsNothing(indic) Then
            ' Min2/Max2 bound the inner yellow box, and Min/Max are the outer whisker ends.
            myMinMin = Single.Parse(indic.Min2)
            myMinMax = Single.Parse(indic.Max2)
            myMaxMin = Single.Parse(indic.Min)
            myMaxMax = Single.Parse(indic.Max)
        End If
        ' ratio is value units per millimetre, and a value v is drawn at startY + (maxValeur − v)
        ' / ratio. For example, a range of 0–40 over 80 mm gives ratio 0.5, so v = 30 lands 20 mm
        ' below startY.
        Dim ratio As Single = (maxValeur - minValeur) / height
        Dim hei As Single = (myMinMax - myMinMin) / ratio
        ' The yellow box runs from Max2 down to Min2 and is inset 7 mm × Ech from each side of the
        ' column.
        DrawRoundRectangle(ConvertX(startX + 7 * myBouton.Ech) _
               , ConvertY(startY + (maxValeur - myMinMax) / ratio) _
               , ConvertX(startX + width - 7 * myBouton.Ech) _
               , ConvertY(startY + (maxValeur - myMinMax) / ratio + hei) _
               , myBouton.Ech _
               , System.Windows.Media.Color.FromRgb(245, 245, 166) _
               , System.Windows.Media.Color.FromRgb(0, 0, 0))
        Dim myText As String = FunctionsApplication.Arrondi(myH)
        Dim myY As Single = PointsToMillimeters(10 * myBouton.Ech)
        canvas.SetFontAndSize(bf_helv_bold, (10 * myBouton.Ech))
        Dim mytextW As Single = PointsToMillimeters(canvas.GetEffectiveStringWidth(myText, True))
        ' The value label is centred on the column, with its baseline one 10-point line plus Ech
        ' above the marker's centre.
        AddTextAligned(CAlign.left _
           , myText _
           , ConvertX(startX + width / 2 - mytextW / 2), ConvertY(startY + (maxValeur - myH) / ratio - myY - 1 * myBouton.Ech), 0)
        ' The blue marker is a 5 mm × Ech square centred on the value.
        DrawRoundRectangle(ConvertX(startX + width / 2 + 2.5 * myBouton.Ech) _
                           , ConvertY(startY + (maxValeur - myH) / ratio - 2.5 * myBouton.Ech) _
                           , ConvertX(startX + width / 2 - 2.5 * myBouton.Ech) _
                           , ConvertY(startY + (maxValeur - myH) / ratio + 2.5 * myBouton.Ech) _
                           , myBouton.Ech _
                           , System.Windows.Media.Color.FromRgb(166, 216, 255) _
                           , System.Windows.Media.Color.FromRgb(0, 0, 0))
        Dim rect As iTextSharp.text.Rectangle
        ' This rectangle has equal top and bottom Y, so it has no height and its BOX border draws
        ' a horizontal grey line marking Max.
        rect = New iTextSharp.text.Rectangle(ConvertX(startX + 7 * myBouton.Ech) _
                                , ConvertY(startY + (maxValeur - myMaxMax) / ratio) _
                                , ConvertX(startX + width - 7 * myBouton.Ech) _
                                , ConvertY(startY + (maxValeur - myMaxMax) / ratio))
        rect.BorderWidth = 2 * myBouton.Ech
        rect.BorderColor = BaseColor.LightGray
        rect.Border = iTextSharp.text.Rectangle.BOX
        doc.Add(rect)
        ' This rectangle has zero width, so it draws a vertical whisker at the column centre from
        ' Max down to the box top at Max2.
        rect = New iTextSharp.text.Rectangle(ConvertX(startX + width / 2) _
                                , ConvertY(startY + (maxValeur - myMaxMax) / ratio) _
                                , ConvertX(startX + width / 2) _
                                , ConvertY(startY + (maxValeur - myMinMax) / ratio))
        rect.BorderWidth = 2 * myBouton.Ech
        rect.BorderColor = BaseColor.LightGray
        rect.Border = iTextSharp.text.Rectangle.BOX
        doc.Add(rect)
        ' This grey line marks Min, inset like the Max line.
        rect = New iTextSharp.text.Rectangle(ConvertX(startX + 7 * myBouton.Ech) _
                                , ConvertY(startY + (maxValeur - myMaxMin) / ratio) _
                                , ConvertX(startX + width - 7 * myBouton.Ech) _
                                , ConvertY(startY + (maxValeur - myMaxMin) / ratio))
        rect.BorderWidth = 2 * myBouton.Ech
        rect.BorderColor = BaseColor.LightGray
        rect.Border = iTextSharp.text.Rectangle.BOX
        doc.Add(rect)
        ' The lower whisker runs from Min up to the box bottom at Min2.
        rect = New iTextSharp.text.Rectangle(ConvertX(startX + width / 2) _
                                , ConvertY(startY + (maxValeur - myMaxMin) / ratio) _
                                , ConvertX(startX + width / 2) _
                                , ConvertY(startY + (maxValeur - myMinMin) / ratio))
        rect.BorderWidth = 2 * myBouton.Ech
        rect.BorderColor = BaseColor.LightGray
        rect.Border = iTextSharp.text.Rectangle.BOX
        doc.Add(rect)
    End Sub
#End Region
#End Region

    ''' <summary>
    ''' Prints the sieving chart: one column per sieving class (indicators 30 to 33) that has a
    ''' reference for the production, side by side across the button, on a scale common to all
    ''' columns from 0 to the largest bound or value, as the screen chart does.
    ''' </summary>
    Private Sub ImprimerTailleParticules(ByVal myBouton As ModeleBouton, Optional ByVal noPage As Integer = 3, Optional ByVal etape As EtapeCalcul = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim myDonnees As DonneesCalcul
            If IsNothing(etape) Then
                myDonnees = RenvoieDonneesModele(noPage, True)
            Else
                myDonnees = etape.Donnees
            End If
            Dim colonnes As New List(Of Tuple(Of IndicateurProduction, Single))
            ' Codes are walked in order, so columns run left to right by code. A code with no
            ' reference for the ration's production and race gets no column.
            For code As Integer = CodesIndicateurs.TailleParticules4 To CodesIndicateurs.TailleParticules19
                Dim indic As IndicateurProduction = IndicateurProductionRepository.GetElement(RationEnCours.Code_production.Value, RationEnCours.Code_race.Value, code, 0, -1)
                If Not IsNothing(indic) Then colonnes.Add(Tuple.Create(indic, GestionCalcul.RenvoieValeurTamisage(code, myDonnees, RationEnCours)))
            Next
            ' With no column nothing is drawn, which also avoids dividing the width by zero below.
            If colonnes.Count = 0 Then Exit Sub

            ' All columns share one scale: the top is the largest Max bound or measured value, and
            ' the bottom is 0, which is passed below as minValeur.
            Dim maxValeur As Single = colonnes.Max(Function(c) Math.Max(CSng(c.Item1.Max), c.Item2))
            ' Width and height are percentages of the page size, taken in millimetres and scaled
            ' by Ech.
            Dim largeur As Single = RenvoieLargeur(myBouton) * PointsToMillimeters(doc.PageSize.Width) / 100 * myBouton.Ech
            Dim hauteur As Single = RenvoieHauteur(myBouton) * PointsToMillimeters(doc.PageSize.Height) / 100 * myBouton.Ech
            Dim largeurColonne As Single = largeur / colonnes.Count
            Dim hauteurNom As Single = PointsToMillimeters(8 * myBouton.Ech)
            ' The value is written above its marker, so the columns start one line lower, and the
            ' class names take the last line.
            Dim hauteurColonne As Single = hauteur - 2 * (hauteurNom + 2 * myBouton.Ech)
            ' With 4 columns in a 100 × 60 mm button at Ech 1, each column is 25 mm wide and 50.36
            ' mm tall (60 − 2 × (2.82 + 2)), starting 4.82 mm below Ypos.
            For i As Integer = 0 To colonnes.Count - 1
                Dim startX As Single = myBouton.Xpos + i * largeurColonne
                ' noPage and etape are passed on, so each column reads the same data as the values
                ' gathered above.
                ImprimerGraphTailleParticules(myBouton, startX, myBouton.Ypos + hauteurNom + 2 * myBouton.Ech, largeurColonne, hauteurColonne, 0, maxValeur,
                                              colonnes(i).Item1.Code_indicateur, noPage, etape)
                Dim nom As String = colonnes(i).Item1.IndicateurX.NomAffichage
                canvas.SetFontAndSize(bf_helv, 8 * myBouton.Ech)
                Dim largeurNom As Single = PointsToMillimeters(canvas.GetEffectiveStringWidth(nom, True))
                ' The name is centred under its column, with its baseline on the button's bottom
                ' edge at Ypos + hauteur.
                AddTextAligned(CAlign.Left, nom, ConvertX(startX + (largeurColonne - largeurNom) / 2), ConvertY(myBouton.Ypos + hauteur), 0)
            Next
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

End Module
