' Draws the fibre, permitted-production and temperature/THI blocks of a printed ration report onto
' a shared iTextSharp document, each inside a layout button whose position is in millimetres and
' whose scale factor Ech multiplies every offset, font size and picture width. Each method gets
' the ration data for a page, or takes it from a calculation step, and loads a screen view model
' for labels, values and visibility. It then writes text through AddTextAligned and adds pictures
' and thin black rectangles, used as markers, to doc. The module-level canvas keeps its font and
' fill colour between calls, so text must be measured only after its font is set, and coloured
' values are followed by a reset to black. The Icownic application flag chooses the layout in the
' fibre, temperature and permitted-production blocks.
Imports Caltalin.ConstantesAppli
Imports System.IO
Imports System.Windows
Imports Ionic
Imports iTextSharp.text
Imports iTextSharp.text.Utilities
Imports iTextSharp.text.pdf
Imports iTextSharp.text.pdf.parser
Imports System.Windows.Controls.Image


Partial Module Impression

#Region "Page Fibre"

    ''' <summary>
    ''' Prints the fibre block for page noPage. With Icownic it draws labels, two pictures and a
    ''' black marker bar over each picture, placed from the view's TopArrow. Otherwise it prints the
    ''' OptiPhibre text rows and one gauge per graph, each with a vertical marker.
    ''' </summary>
    Private Sub ImprimerFibre(myBouton As ModeleBouton, noPage As Integer)
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            Dim label As String
            Dim hauteurString As Single
            Dim largeurString As Single
            Dim img As iTextSharp.text.Image = Nothing
            Dim pos As Single
            Dim hauteurBouton As Single

            Dim myRation As DonneesCalcul

            ' The page's calculation data feeds both the indicator checks just below and every
            ' view model refreshed in this method.
            myRation = RenvoieDonneesModele(noPage, True)
            If (GestionInterfaces.ApplicationJalveLio.Icownic) Then
                ' Non-administrators get no fibre block when either dNDF or NdfIndig is zero or
                ' negative. For example, dNDF 45 with NdfIndig 0 prints nothing, while an
                ' administrator still gets the whole block.
                If ((myRation.IndicateurDonneesViewModel.ListeIndicateursCalcul.DNDF.Value <= 0 Or _
                     myRation.IndicateurDonneesViewModel.ListeIndicateursCalcul.NdfIndig.Value <= 0) And Not ADMINISTRATEUR) Then
                    Exit Sub
                End If
                ' Both views are refreshed from the current ration and this page's data; only
                ' their TopArrow values are read below, to place the marker bars.
                Dim fibre As New FibreView()
                fibre.Rafraichit(RationEnCours, myRation)
                Dim ndfView As New NDFindigView()
                ndfView.Rafraichit(RationEnCours, myRation)

                '-----Titre-----
                label = Traduire("Fibre", False, False, "")
                ' The font must be set before GetEffectiveStringWidth, which measures in the
                ' canvas's current font and size. Text height is the font size converted to
                ' millimetres: 12 pt at Ech 1 is about 4.23 mm, so the title's baseline is offset
                ' by that much from the button's top.
                canvas.SetFontAndSize(bf_helv, 12 * myBouton.Ech)
                hauteurString = PointsToMillimeters(12 * myBouton.Ech)
                largeurString = PointsToMillimeters(canvas.GetEffectiveStringWidth(label, True))
                AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, label, ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos + hauteurString), 0)

                '-----digestibilite-----
                label = Traduire("Digestibilité", False, False, "")
                canvas.SetFontAndSize(bf_helv, 9 * myBouton.Ech)
                hauteurString = PointsToMillimeters(9 * myBouton.Ech)
                largeurString = PointsToMillimeters(canvas.GetEffectiveStringWidth(label, True))
                ' The label rows sit at 5·Ech and 9·Ech under the title, each offset again by its
                ' own 9 pt text height.
                AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, label, ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos + (5 * myBouton.Ech) + hauteurString), 0)

                '-----dndf-----
                label = Traduire("dNDF (%)", False, False, "")
                canvas.SetFontAndSize(bf_helv, 9 * myBouton.Ech)
                hauteurString = PointsToMillimeters(9 * myBouton.Ech)
                largeurString = PointsToMillimeters(canvas.GetEffectiveStringWidth(label, True))
                AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, label, ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos + (9 * myBouton.Ech) + hauteurString), 0)

                '-----encombrement-----
                label = Traduire("Encombrement", False, False, "")
                canvas.SetFontAndSize(bf_helv, 9 * myBouton.Ech)
                hauteurString = PointsToMillimeters(9 * myBouton.Ech)
                largeurString = PointsToMillimeters(canvas.GetEffectiveStringWidth(label, True))
                ' The second column of labels starts 25·Ech to the right of the button's left edge
                ' and uses the same two row offsets as the first.
                AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, label, ConvertX(myBouton.Xpos + 25 * myBouton.Ech), ConvertY(myBouton.Ypos + (5 * myBouton.Ech) + hauteurString), 0)

                '-----ndf indigestible-----
                label = Traduire("NDF indig (g/kgMS)", False, False, "")
                canvas.SetFontAndSize(bf_helv, 9 * myBouton.Ech)
                hauteurString = PointsToMillimeters(9 * myBouton.Ech)
                largeurString = PointsToMillimeters(canvas.GetEffectiveStringWidth(label, True))
                AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, label, ConvertX(myBouton.Xpos + 25 * myBouton.Ech), ConvertY(myBouton.Ypos + (9 * myBouton.Ech) + hauteurString), 0)

                '---positionnement graphique fibre---
                If File.Exists(REP_APPLI & "/Images/Icownic/fibre.png") Then
                    Dim uriFichier As Uri = New Uri(REP_APPLI & "/Images/Icownic/fibre.png", UriKind.Absolute)
                    img = Image.GetInstance(uriFichier)
                    ' The height bound equals the width bound times the picture's aspect ratio, so
                    ' ScaleToFit ends at exactly 9·Ech mm wide whatever the source size.
                    img.ScaleToFit(MillimetersToPoints(9 * myBouton.Ech), MillimetersToPoints(9 * myBouton.Ech) * img.Height / img.Width)
                    ' SetAbsolutePosition takes the lower-left corner, so adding the scaled height
                    ' in millimetres before ConvertY puts the picture's top edge at 14·Ech from
                    ' the button's top.
                    img.SetAbsolutePosition(ConvertX(myBouton.Xpos + (10 * myBouton.Ech)), ConvertY(myBouton.Ypos + (14 * myBouton.Ech) + PointsToMillimeters(img.ScaledHeight)))
                    hauteurBouton = RenvoieHauteur(myBouton) * doc.PageSize.Height / 100 * myBouton.Ech
                    doc.Add(img)
                    ' The marker offset is linear in TopArrow: 0 puts the bar at 15·Ech and 185 at
                    ' 67·Ech. At Ech 1, a TopArrow of 92.5 gives 15 + 26 = 41 mm.
                    pos = (15 * myBouton.Ech) + (52 * myBouton.Ech * fibre.TopArrow / 185)
                    hauteurBouton = RenvoieHauteur(myBouton) * doc.PageSize.Height / 100 * myBouton.Ech
                    ' The bar runs from x+7 to x+14 mm, across the 9·Ech picture that starts at
                    ' x+10, and is 0.5·Ech high.
                    Dim myRectangle As New iTextSharp.text.Rectangle(ConvertX(myBouton.Xpos + (7 * myBouton.Ech)), ConvertY(myBouton.Ypos + pos), ConvertX(myBouton.Xpos + (14 * myBouton.Ech)), ConvertY(myBouton.Ypos + pos + (0.5 * myBouton.Ech)))
                    myRectangle.BackgroundColor = BaseColor.BLACK
                    myRectangle.BorderWidth = myBouton.Ech
                    myRectangle.BorderColor = BaseColor.BLACK
                    ' Border 15 is iTextSharp's Rectangle.BOX, the sum of the top, bottom, left
                    ' and right flags, so all four sides are stroked.
                    myRectangle.Border = 15
                    doc.Add(myRectangle)
                End If

                '---positionnement graphique ndf indigestible---
                If File.Exists(REP_APPLI & "/Images/Icownic/rumen.png") Then
                    Dim uriFichier As Uri = New Uri(REP_APPLI & "/Images/Icownic/rumen.png", UriKind.Absolute)
                    img = Image.GetInstance(uriFichier)
                    pos = RenvoieHauteur(myBouton) * doc.PageSize.Height / 100 * myBouton.Ech
                    img.ScaleToFit(MillimetersToPoints(50 * myBouton.Ech), MillimetersToPoints(50 * myBouton.Ech) * img.Height / img.Width)
                    img.SetAbsolutePosition(ConvertX(myBouton.Xpos + (20 * myBouton.Ech)), ConvertY(myBouton.Ypos + (13 * myBouton.Ech) + PointsToMillimeters(img.ScaledHeight)))
                    doc.Add(img)
                    ' The same linear mapping is used for the rumen picture: TopArrow 0 gives
                    ' 25·Ech and 105 gives 50·Ech, so at Ech 1 a value of 42 gives 25 + 10 = 35
                    ' mm. The bar spans x+25 to x+70 mm over the 50·Ech wide picture that starts
                    ' at x+20.
                    pos = (25 * myBouton.Ech) + (25 * myBouton.Ech * ndfView.TopArrow / 105)
                    Dim myRectangle As New iTextSharp.text.Rectangle(ConvertX(myBouton.Xpos + (25 * myBouton.Ech)), ConvertY(myBouton.Ypos + pos), ConvertX(myBouton.Xpos + (70 * myBouton.Ech)), ConvertY(myBouton.Ypos + pos + (0.5 * myBouton.Ech)))
                    myRectangle.BackgroundColor = BaseColor.BLACK
                    myRectangle.BorderWidth = myBouton.Ech
                    myRectangle.BorderColor = BaseColor.BLACK
                    myRectangle.Border = 15
                    doc.Add(myRectangle)
                End If

            Else
                ' This view is filled through Init rather than Rafraichit, and its Affichage alone
                ' decides whether anything below is printed.
                Dim optiP As New OptiPhibreView()
                optiP.Init(RationEnCours, myRation)
                ' Only Collapsed suppresses the block, so a view that is merely Hidden still
                ' prints.
                If Not (optiP.Affichage = Windows.Visibility.Collapsed) Then
                    label = optiP.Entete
                    canvas.SetFontAndSize(bf_helv_bold, 9 * myBouton.Ech)
                    hauteurString = PointsToMillimeters(9 * myBouton.Ech)
                    ' The header is bold. The following rows go back to the regular font, and the
                    ' rows at 5·Ech and 10·Ech each hold two entries, the second starting 50·Ech
                    ' to the right.
                    AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, label, ConvertX(myBouton.Xpos + 0 * myBouton.Ech), ConvertY(myBouton.Ypos + hauteurString), 0)
                    canvas.SetFontAndSize(bf_helv, 9 * myBouton.Ech)
                    label = optiP.EnteteNDF & " : " & optiP.txtNDFDig
                    AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, label, ConvertX(myBouton.Xpos + 0 * myBouton.Ech), ConvertY(myBouton.Ypos + (5 * myBouton.Ech) + hauteurString), 0)
                    label = optiP.EnteteTauxNDF & " : " & optiP.txtTauxNDFDig
                    AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, label, ConvertX(myBouton.Xpos + 50 * myBouton.Ech), ConvertY(myBouton.Ypos + (5 * myBouton.Ech) + hauteurString), 0)
                    label = optiP.TypeRation
                    AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, label, ConvertX(myBouton.Xpos + 0 * myBouton.Ech), ConvertY(myBouton.Ypos + (10 * myBouton.Ech) + hauteurString), 0)
                    label = optiP.Repere
                    AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, label, ConvertX(myBouton.Xpos + 50 * myBouton.Ech), ConvertY(myBouton.Ypos + (10 * myBouton.Ech) + hauteurString), 0)
                    ' The comment row uses 8 pt italic at 15·Ech. That face stays on the canvas
                    ' for the graph titles in the loop below.
                    canvas.SetFontAndSize(bf_helv_italic, 8 * myBouton.Ech)
                    label = optiP.Commentaire
                    AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, label, ConvertX(myBouton.Xpos + 0 * myBouton.Ech), ConvertY(myBouton.Ypos + (15 * myBouton.Ech) + hauteurString), 0)
                    Dim posY As Single
                    ' Graph rows start 23·Ech below the button's top and advance 12·Ech each time.
                    ' An empty ListeGraphes draws nothing more.
                    posY = myBouton.Ypos + (23 * myBouton.Ech)
                    For Each graphe As GrapheOptiphibreView In optiP.ListeGraphes
                        label = graphe.Titre
                        ' hauteurString still holds the 9·Ech height from the header, so the
                        ' title's baseline uses that offset even though the font is now 8·Ech.
                        AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, label, ConvertX(myBouton.Xpos + 0 * myBouton.Ech), ConvertY(posY + (2 * myBouton.Ech) + hauteurString), 0)
                        ' The gauge file is loaded with no existence check. If it cannot be read,
                        ' GetInstance throws and the catch ends the block; everything already
                        ' added to doc stays on the page.
                        Dim uriFichier As Uri = New Uri(REP_APPLI & "/Images/Indicateurs/Jauge OptipHibre.jpg", UriKind.Absolute)
                        img = Image.GetInstance(uriFichier)
                        ' As with the fibre picture, the aspect-ratio height bound makes every
                        ' gauge exactly 60·Ech mm wide, which the marker calculation below relies
                        ' on.
                        img.ScaleToFit(MillimetersToPoints(60 * myBouton.Ech), MillimetersToPoints(60 * myBouton.Ech) * img.Height / img.Width)
                        img.SetAbsolutePosition(ConvertX(myBouton.Xpos + 30 * myBouton.Ech), ConvertY(posY + PointsToMillimeters(img.ScaledHeight)))
                        doc.Add(img)
                        ' The marker's x is the gauge's left edge (30·Ech) plus its scaled width
                        ' times Margin.Left / 203. At Ech 1 the gauge is 60 mm wide, so a
                        ' Margin.Left of 101.5 puts the marker at 30 + 30 = 60 mm, midway along
                        ' the gauge.
                        pos = 30 * myBouton.Ech + (PointsToMillimeters(img.ScaledWidth) * (graphe.Margin.Left / 203))
                        ' This is a 0.5·Ech wide vertical bar, running from 1·Ech below the row's
                        ' top down to the gauge's bottom edge.
                        Dim myRectangle As New iTextSharp.text.Rectangle(ConvertX(myBouton.Xpos + pos), ConvertY(posY + 1 * myBouton.Ech), ConvertX(myBouton.Xpos + pos + (0.5 * myBouton.Ech)), ConvertY(posY + PointsToMillimeters(img.ScaledHeight)))
                        myRectangle.BackgroundColor = BaseColor.BLACK
                        myRectangle.BorderWidth = myBouton.Ech
                        myRectangle.BorderColor = BaseColor.BLACK
                        myRectangle.Border = 15
                        doc.Add(myRectangle)
                        posY = posY + (12 * myBouton.Ech)
                    Next
                    ' Leaves the canvas on the regular 9 pt face instead of the italic one used by
                    ' the comment and graph titles.
                    canvas.SetFontAndSize(bf_helv, 9 * myBouton.Ech)
                End If
            End If
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' Prints the Icownic permitted-production block, centred in the button: a title or the short
    ''' GMQ name, an optional picture, a large green value and, when performance applies, a target
    ''' line. Data comes from etape when one is given, otherwise from page noPage.
    ''' </summary>
    Private Sub ImprimerProductionPermiseIcownic(myBouton As ModeleBouton, Optional noPage As Integer = 3, Optional etape As EtapeCalcul = Nothing)
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            Dim label As String
            Dim hauteurString As Single
            Dim largeurString As Single
            Dim myRation As DonneesCalcul

            If (IsNothing(etape)) Then
                myRation = RenvoieDonneesModele(noPage, True)
            Else
                myRation = etape.Donnees
            End If

            Dim viewProd As New ProductionPermiseIcownicView()
            viewProd.Rafraichit(RationEnCours, myRation)
            ' The block is skipped only when both the main display and the short GMQ display are
            ' collapsed; either one being visible is enough to print.
            If viewProd.Affiche = Windows.Visibility.Collapsed And viewProd.AfficheGMQPetit = Windows.Visibility.Collapsed Then
                Exit Sub
            End If
            ' When the header is visible, the fixed translated title is used; otherwise the short
            ' GMQ name takes its place in the same position and font.
            If viewProd.AfficheEntete = Windows.Visibility.Visible Then    '----Titre et nom du GMQ en entier----
                label = Traduire("Production permise", False, False, "")
                canvas.SetFontAndSize(bf_helv, 12 * myBouton.Ech)
                hauteurString = PointsToMillimeters(12 * myBouton.Ech)
                largeurString = PointsToMillimeters(canvas.GetEffectiveStringWidth(label, True))
                ' To centre the text, its start is moved half its own width left of the button's
                ' left edge, and half the button's width, in points, is added after conversion.
                ' RenvoieLargeur is scaled as a percentage of page width: 40 on a 595 pt page at
                ' Ech 1 gives a half-width of 119 pt.
                AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, label, ConvertX(myBouton.Xpos - largeurString / 2) + RenvoieLargeur(myBouton) * doc.PageSize.Width / 100 * myBouton.Ech / 2, ConvertY(myBouton.Ypos + hauteurString), 0)
            Else
                label = viewProd.NomGMQPetit
                canvas.SetFontAndSize(bf_helv, 12 * myBouton.Ech)
                hauteurString = PointsToMillimeters(12 * myBouton.Ech)
                largeurString = PointsToMillimeters(canvas.GetEffectiveStringWidth(label, True))
                AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, label, ConvertX(myBouton.Xpos - largeurString / 2) + RenvoieLargeur(myBouton) * doc.PageSize.Width / 100 * myBouton.Ech / 2, ConvertY(myBouton.Ypos + hauteurString), 0)
            End If
            ' The picture path comes from the view. A missing file skips only the picture and
            ' raises no error.
            If File.Exists(viewProd.ImageSource) Then
                Dim uriFichier As Uri = New Uri(viewProd.ImageSource, UriKind.Absolute)
                Dim img As iTextSharp.text.Image = Image.GetInstance(uriFichier)
                img.ScaleToFit(MillimetersToPoints(26 * myBouton.Ech), MillimetersToPoints(26 * myBouton.Ech) * img.Height / img.Width)
                ' The picture is centred by subtracting half its scaled width in points from the
                ' button's midpoint, and its top edge is placed 10·Ech below the button's top.
                img.SetAbsolutePosition(ConvertX(myBouton.Xpos) + (RenvoieLargeur(myBouton) * doc.PageSize.Width / 100 * myBouton.Ech / 2 - img.ScaledWidth / 2), ConvertY(myBouton.Ypos + (10 * myBouton.Ech) + PointsToMillimeters(img.ScaledHeight)))
                doc.Add(img)
            End If
            ' The large value is the performance figure when performance is shown, otherwise the
            ' short GMQ value.
            If viewProd.AffichePerformance = Windows.Visibility.Visible Then
                label = viewProd.ValeurPerformance
            Else
                label = viewProd.ValeurGMQPetit
            End If
            canvas.SetFontAndSize(bf_helv_bold, 22 * myBouton.Ech)
            hauteurString = PointsToMillimeters(22 * myBouton.Ech)
            ' This green fill stays on the canvas for all later text until SetColorFill changes it
            ' again.
            canvas.SetColorFill(New BaseColor(133, 179, 63))
            largeurString = PointsToMillimeters(canvas.GetEffectiveStringWidth(label, True))
            ' The baseline sits 34·Ech plus the 22 pt height (about 7.76 mm at Ech 1) below the
            ' button's top, under the picture.
            AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, label, ConvertX(myBouton.Xpos - largeurString / 2) + RenvoieLargeur(myBouton) * doc.PageSize.Width / 100 * myBouton.Ech / 2, ConvertY(myBouton.Ypos + hauteurString + (34 * myBouton.Ech)), 0)

            If viewProd.AffichePerformance = Windows.Visibility.Visible Then
                label = Traduire("Performance objectif : ", False, False, "")
                canvas.SetFontAndSize(bf_helv, 10 * myBouton.Ech)
                hauteurString = PointsToMillimeters(10 * myBouton.Ech)
                canvas.SetColorFill(New BaseColor(0, 0, 0))
                ' The caption, three spaces and the target are measured together so the pair is
                ' centred as one line. x keeps that shared starting point for both parts.
                largeurString = PointsToMillimeters(canvas.GetEffectiveStringWidth(label + "   " + viewProd.ValeurObjectif, True))
                Dim x As String = ConvertX(myBouton.Xpos - largeurString / 2) + RenvoieLargeur(myBouton) * doc.PageSize.Width / 100 * myBouton.Ech / 2
                AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, label, x, ConvertY(myBouton.Ypos + hauteurString + (45 * myBouton.Ech)), 0)

                ' This is measured before label is replaced, so largeurString is the caption's
                ' width alone. The target value is then drawn 2·Ech past the caption's end, in
                ' green, and the fill goes back to black.
                largeurString = PointsToMillimeters(canvas.GetEffectiveStringWidth(label, True))
                label = viewProd.ValeurObjectif
                canvas.SetFontAndSize(bf_helv, 10 * myBouton.Ech)
                hauteurString = PointsToMillimeters(10 * myBouton.Ech)
                canvas.SetColorFill(New BaseColor(133, 179, 63))
                AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, label, CSng(x + ConvertX((2 * myBouton.Ech) + largeurString)), ConvertY(myBouton.Ypos + hauteurString + (45 * myBouton.Ech)), 0)
                canvas.SetColorFill(New BaseColor(0, 0, 0))
            End If
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
        End Try
    End Sub

#End Region

#Region "Page Temperature THI"

    ''' <summary>
    ''' Prints the temperature, humidity, THI and milk-loss block. TemperatureView.Init takes the
    ''' calculation indicators and the current ration's breeding criteria, and a collapsed view
    ''' prints nothing. Icownic builds get a layout with pictures and green values; other builds get
    ''' a two-by-two grid with blue values.
    ''' </summary>
    Private Sub ImprimerTemperature(myBouton As ModeleBouton, Optional noPage As Integer = 3, Optional etape As EtapeCalcul = Nothing)
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            Dim label As String
            Dim hauteurString As Single
            Dim largeurString As Single
            Dim myRation As DonneesCalcul

            If (IsNothing(etape)) Then
                myRation = RenvoieDonneesModele(noPage, True)
            Else
                myRation = etape.Donnees
            End If

            Dim viewProd As New TemperatureView()

            viewProd.Init(myRation.IndicateurDonneesViewModel.ListeIndicateursCalcul, RationEnCours.CriteresViewModel.criteresElevage)
            If viewProd.Affichage = Windows.Visibility.Collapsed Then
                Exit Sub
            End If
            If GestionInterfaces.ApplicationJalveLio.Icownic Then
                ' Neither picture in this branch is checked with File.Exists. A missing file
                ' throws, and the catch below stops the block after the parts already added.
                Dim uriFichier = New Uri(REP_APPLI & "/Images/Icownic/temperature.png", UriKind.Absolute)
                Dim img As iTextSharp.text.Image = Image.GetInstance(uriFichier)
                img.ScaleToFit(MillimetersToPoints(10 * myBouton.Ech), MillimetersToPoints(10 * myBouton.Ech) * img.Height / img.Width)
                ' The 3·Ech horizontal offset is added after ConvertX, so it is in points, unlike
                ' the offsets given inside ConvertX.
                img.SetAbsolutePosition(ConvertX(myBouton.Xpos) + 3 * myBouton.Ech, ConvertY(myBouton.Ypos + PointsToMillimeters(img.ScaledHeight)))
                doc.Add(img)

                ' The heading starts 12·Ech to the right, clear of the thermometer picture, and
                ' 3·Ech down.
                label = viewProd.Entete
                canvas.SetFontAndSize(bf_helv, 12 * myBouton.Ech)
                hauteurString = PointsToMillimeters(12 * myBouton.Ech)
                largeurString = PointsToMillimeters(canvas.GetEffectiveStringWidth(label, True))
                AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, label, ConvertX(myBouton.Xpos + 12 * myBouton.Ech), ConvertY(myBouton.Ypos + (3 * myBouton.Ech) + hauteurString), 0)

                'Affichage Temperature
                label = viewProd.EnteteTemperature
                ' Each quantity has a regular 10 pt caption in the left column. Its bold green
                ' value sits 6·Ech further right and 5·Ech lower. Captions step down by 10·Ech:
                ' 10, 20, then 30.
                canvas.SetFontAndSize(bf_helv, 10 * myBouton.Ech)
                hauteurString = PointsToMillimeters(10 * myBouton.Ech)
                largeurString = PointsToMillimeters(canvas.GetEffectiveStringWidth(label, True))
                AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, label, ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos + hauteurString + (10 * myBouton.Ech)), 0)

                ' The value from Arrondi becomes the printed text. The fill is set back to black
                ' right after each value so that the next caption prints black.
                label = Arrondi(viewProd.Temperature)
                canvas.SetFontAndSize(bf_helv_bold, 10 * myBouton.Ech)
                canvas.SetColorFill(New BaseColor(133, 179, 63))
                largeurString = PointsToMillimeters(canvas.GetEffectiveStringWidth(label, True))
                AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, label, ConvertX(myBouton.Xpos + 6 * myBouton.Ech), ConvertY(myBouton.Ypos + (15 * myBouton.Ech) + hauteurString), 0)
                canvas.SetColorFill(New BaseColor(0, 0, 0))

                'Affichage Humidite
                label = viewProd.EnteteHumidite
                canvas.SetFontAndSize(bf_helv, 10 * myBouton.Ech)
                hauteurString = PointsToMillimeters(10 * myBouton.Ech)
                largeurString = PointsToMillimeters(canvas.GetEffectiveStringWidth(label, True))
                AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, label, ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos + hauteurString + (20 * myBouton.Ech)), 0)

                label = Arrondi(viewProd.Humidite)
                canvas.SetFontAndSize(bf_helv_bold, 10 * myBouton.Ech)
                canvas.SetColorFill(New BaseColor(133, 179, 63))
                largeurString = PointsToMillimeters(canvas.GetEffectiveStringWidth(label, True))
                AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, label, ConvertX(myBouton.Xpos + 6 * myBouton.Ech), ConvertY(myBouton.Ypos + (25 * myBouton.Ech) + hauteurString), 0)
                canvas.SetColorFill(New BaseColor(0, 0, 0))

                'Affichage THI
                label = viewProd.EnteteTHI
                canvas.SetFontAndSize(bf_helv, 10 * myBouton.Ech)
                hauteurString = PointsToMillimeters(10 * myBouton.Ech)
                largeurString = PointsToMillimeters(canvas.GetEffectiveStringWidth(label, True))
                AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, label, ConvertX(myBouton.Xpos + 0 * myBouton.Ech), ConvertY(myBouton.Ypos + hauteurString + (30 * myBouton.Ech)), 0)

                label = Arrondi(viewProd.THI)
                canvas.SetFontAndSize(bf_helv_bold, 10 * myBouton.Ech)
                canvas.SetColorFill(New BaseColor(133, 179, 63))
                largeurString = PointsToMillimeters(canvas.GetEffectiveStringWidth(label, True))
                AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, label, ConvertX(myBouton.Xpos + 6 * myBouton.Ech), ConvertY(myBouton.Ypos + (35 * myBouton.Ech) + hauteurString), 0)
                canvas.SetColorFill(New BaseColor(0, 0, 0))

                'Affichage Perte de lait
                label = viewProd.EntetePerteLait
                canvas.SetFontAndSize(bf_helv, 10 * myBouton.Ech)
                hauteurString = PointsToMillimeters(10 * myBouton.Ech)
                largeurString = PointsToMillimeters(canvas.GetEffectiveStringWidth(label, True))
                ' Milk loss forms a second column 32·Ech to the right. Its caption is at 12·Ech,
                ' the milk picture at x+40 starts 18·Ech down, and the value at x+43 sits at
                ' 32·Ech, under the picture.
                AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, label, ConvertX(myBouton.Xpos + 32 * myBouton.Ech), ConvertY(myBouton.Ypos + hauteurString + (12 * myBouton.Ech)), 0)

                'image lait
                Dim uri1 = New Uri(REP_APPLI & "/Images/Icownic/lait.png", UriKind.Absolute)
                Dim imageLait As iTextSharp.text.Image = Image.GetInstance(uri1)
                imageLait.ScaleToFit(MillimetersToPoints(10 * myBouton.Ech), MillimetersToPoints(10 * myBouton.Ech) * imageLait.Height / imageLait.Width)
                imageLait.SetAbsolutePosition(ConvertX(myBouton.Xpos + 40 * myBouton.Ech), ConvertY(myBouton.Ypos + (18 * myBouton.Ech) + PointsToMillimeters(imageLait.ScaledHeight)))
                doc.Add(imageLait)

                label = Arrondi(viewProd.PerteLait)
                canvas.SetFontAndSize(bf_helv_bold, 10 * myBouton.Ech)
                canvas.SetColorFill(New BaseColor(133, 179, 63))
                largeurString = PointsToMillimeters(canvas.GetEffectiveStringWidth(label, True))
                AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, label, ConvertX(myBouton.Xpos + 43 * myBouton.Ech), ConvertY(myBouton.Ypos + (32 * myBouton.Ech) + hauteurString), 0)
                canvas.SetColorFill(New BaseColor(0, 0, 0))
            Else
                'Affichage Temperature
                label = viewProd.Entete
                ' The heading is centred in the button the same way as the production titles. The
                ' grid below has captions at x+0 and x+32 mm on rows at 8·Ech and 26·Ech, with
                ' each value 6·Ech right of and 6·Ech below its caption.
                canvas.SetFontAndSize(bf_helv, 12 * myBouton.Ech)
                hauteurString = PointsToMillimeters(12 * myBouton.Ech)
                largeurString = PointsToMillimeters(canvas.GetEffectiveStringWidth(label, True))
                AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, label, ConvertX(myBouton.Xpos - largeurString / 2) + RenvoieLargeur(myBouton) * doc.PageSize.Width / 100 * myBouton.Ech / 2, ConvertY(myBouton.Ypos + hauteurString), 0)

                label = viewProd.EnteteTemperature
                canvas.SetFontAndSize(bf_helv, 10 * myBouton.Ech)
                hauteurString = PointsToMillimeters(10 * myBouton.Ech)
                largeurString = PointsToMillimeters(canvas.GetEffectiveStringWidth(label, True))
                AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, label, ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos + hauteurString + (8 * myBouton.Ech)), 0)

                label = Arrondi(viewProd.Temperature)
                canvas.SetFontAndSize(bf_helv_bold, 10 * myBouton.Ech)
                ' This layout uses blue values instead of the Icownic green, again resetting the
                ' fill to black after each one.
                canvas.SetColorFill(New BaseColor(80, 119, 149))
                largeurString = PointsToMillimeters(canvas.GetEffectiveStringWidth(label, True))
                AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, label, ConvertX(myBouton.Xpos + 6 * myBouton.Ech), ConvertY(myBouton.Ypos + (14 * myBouton.Ech) + hauteurString), 0)
                canvas.SetColorFill(New BaseColor(0, 0, 0))

                'Affichage Humidite
                label = viewProd.EnteteHumidite
                canvas.SetFontAndSize(bf_helv, 10 * myBouton.Ech)
                hauteurString = PointsToMillimeters(10 * myBouton.Ech)
                largeurString = PointsToMillimeters(canvas.GetEffectiveStringWidth(label, True))
                AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, label, ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos + hauteurString + (26 * myBouton.Ech)), 0)

                label = Arrondi(viewProd.Humidite)
                canvas.SetFontAndSize(bf_helv_bold, 10 * myBouton.Ech)
                canvas.SetColorFill(New BaseColor(80, 119, 149))
                largeurString = PointsToMillimeters(canvas.GetEffectiveStringWidth(label, True))
                AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, label, ConvertX(myBouton.Xpos + 6 * myBouton.Ech), ConvertY(myBouton.Ypos + (32 * myBouton.Ech) + hauteurString), 0)
                canvas.SetColorFill(New BaseColor(0, 0, 0))

                'Affichage THI
                label = viewProd.EnteteTHI
                canvas.SetFontAndSize(bf_helv, 10 * myBouton.Ech)
                hauteurString = PointsToMillimeters(10 * myBouton.Ech)
                largeurString = PointsToMillimeters(canvas.GetEffectiveStringWidth(label, True))
                AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, label, ConvertX(myBouton.Xpos + 32 * myBouton.Ech), ConvertY(myBouton.Ypos + hauteurString + (8 * myBouton.Ech)), 0)

                label = Arrondi(viewProd.THI)
                canvas.SetFontAndSize(bf_helv_bold, 10 * myBouton.Ech)
                canvas.SetColorFill(New BaseColor(80, 119, 149))
                largeurString = PointsToMillimeters(canvas.GetEffectiveStringWidth(label, True))
                AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, label, ConvertX(myBouton.Xpos + 38 * myBouton.Ech), ConvertY(myBouton.Ypos + (14 * myBouton.Ech) + hauteurString), 0)
                canvas.SetColorFill(New BaseColor(0, 0, 0))

                'Affichage Perte Lait
                label = viewProd.EntetePerteLait
                canvas.SetFontAndSize(bf_helv, 10 * myBouton.Ech)
                hauteurString = PointsToMillimeters(10 * myBouton.Ech)
                largeurString = PointsToMillimeters(canvas.GetEffectiveStringWidth(label, True))
                AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, label, ConvertX(myBouton.Xpos + 32 * myBouton.Ech), ConvertY(myBouton.Ypos + hauteurString + (26 * myBouton.Ech)), 0)

                label = Arrondi(viewProd.PerteLait)
                canvas.SetFontAndSize(bf_helv_bold, 10 * myBouton.Ech)
                canvas.SetColorFill(New BaseColor(80, 119, 149))
                largeurString = PointsToMillimeters(canvas.GetEffectiveStringWidth(label, True))
                AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, label, ConvertX(myBouton.Xpos + 38 * myBouton.Ech), ConvertY(myBouton.Ypos + (32 * myBouton.Ech) + hauteurString), 0)
                canvas.SetColorFill(New BaseColor(0, 0, 0))

            End If
        Catch ex As Exception
            ' A failure anywhere in the block leaves the text and pictures already drawn on the
            ' page, and the remaining parts are not drawn.
            ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Draws the permitted-production block (milk allowed by the energy and, in the INRA system,
    ''' by the PDIN and PDIE supplies), as the ration screen shows it. Icownic builds print their
    ''' own block. Nothing is printed below 0.1 of milk, as on screen.
    ''' </summary>
    Private Sub ImprimerProductionPermise(myBouton As ModeleBouton, Optional noPage As Integer = 3, Optional etape As EtapeCalcul = Nothing)
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        ' Icownic builds hand over the whole block before the Try, passing noPage and etape
        ' unchanged. Everything after this applies only to other builds.
        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            ImprimerProductionPermiseIcownic(myBouton, noPage, etape)
            Exit Sub
        End If
        Try
            Dim myRation As DonneesCalcul
            ' The indicators are read from the step's data when etape is given, otherwise from
            ' page noPage.
            If (IsNothing(etape)) Then
                myRation = RenvoieDonneesModele(noPage, True)
            Else
                myRation = etape.Donnees
            End If
            Dim indicateurs = myRation.IndicateurDonneesViewModel.ListeIndicateursCalcul
            If indicateurs.LaitUFL < 0.1 Then Exit Sub

            Dim lignes As New List(Of String)
            ' CInt of SystemeProteique serves as the condition. Any non-zero value prints the UFL
            ' figure alone without a caption, while zero prints three captioned lines. Format
            ' "##0.#" keeps at most one decimal, so 23.46 prints as 23.5 and 24.0 as 24.
            If CInt(RationEnCours.CorrectionViewModel.CorrectionsCalcul.SystemeProteique) Then
                lignes.Add(Format(indicateurs.LaitUFL, "##0.#"))
            Else
                lignes.Add(Traduire("UFL : ") & Format(indicateurs.LaitUFL, "##0.#"))
                lignes.Add(Traduire("PDIN : ") & Format(indicateurs.LaitPDIN, "##0.#"))
                lignes.Add(Traduire("PDIE : ") & Format(indicateurs.LaitPDIE, "##0.#"))
            End If

            ' Title then one line per value, each centred in the button like the Icownic block.
            Dim label As String = Traduire("Production permise", False, False, "")
            canvas.SetFontAndSize(bf_helv, 12 * myBouton.Ech)
            Dim hauteurString As Single = PointsToMillimeters(12 * myBouton.Ech)
            Dim largeurString As Single = PointsToMillimeters(canvas.GetEffectiveStringWidth(label, True))
            ' milieu is half the button's width in points. It is added after ConvertX, as in the
            ' Icownic block, so the title and every line share the same centre.
            Dim milieu As Single = RenvoieLargeur(myBouton) * doc.PageSize.Width / 100 * myBouton.Ech / 2
            AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, label, ConvertX(myBouton.Xpos - largeurString / 2) + milieu, ConvertY(myBouton.Ypos + hauteurString), 0)
            ' The value lines are bold but use the title's 12 pt height for spacing.
            canvas.SetFontAndSize(bf_helv_bold, 12 * myBouton.Ech)
            Dim y As Single = myBouton.Ypos + hauteurString
            For Each ligne In lignes
                ' Each line moves down by one text height plus 2·Ech. At Ech 1 the height is about
                ' 4.23 mm, so the baselines fall about 10.5, 16.7 and 22.9 mm below the button's
                ' top.
                y += hauteurString + 2 * myBouton.Ech
                ' Each line is measured in the bold font it is drawn with, so it is centred on its
                ' own width.
                largeurString = PointsToMillimeters(canvas.GetEffectiveStringWidth(ligne, True))
                AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, ligne, ConvertX(myBouton.Xpos - largeurString / 2) + milieu, ConvertY(y), 0)
            Next
        Catch ex As Exception
            ' If something fails partway, the lines already added stay on the page and the rest
            ' are not printed.
            ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
        End Try
    End Sub

End Module
