' Draws three blocks of a ration printout onto the module-wide iTextSharp document doc and its
' canvas: a GMQ block with a picture and figures, an Apports/Besoins bar chart, and a GpH scale
' with a marker line. Each routine reads the current ration from RationEnCours. Calculation data
' come either from a given EtapeCalcul or from RenvoieDonneesModele for the page number. Positions
' are built from a ModeleBouton's Xpos/Ypos plus millimetre offsets multiplied by its Ech scale,
' then passed through ConvertX/ConvertY. Text widths are measured with the canvas's current font,
' so each SetFontAndSize comes before the measurement it affects, and any exception inside a
' routine's Try block is logged and swallowed, leaving what was already drawn on the page.
Imports System.IO
Imports System.IO.IsolatedStorage
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Windows.Media.Animation

Imports System.Linq
Imports System.Windows.Forms

Partial Module Impression

  ''' <summary>
  ''' Prints the GMQ block, handing the Icownic case entirely to ImprimerProductionPermiseIcownic
  ''' with the same arguments. Production codes 41 and 54 select the GMQ_agneau picture and a
  ''' two-line layout; any other code selects the GMQ_veau picture plus the cow's own criteria.
  ''' Nothing is drawn when both GMQ values are zero or negative.
  ''' </summary>
  Private Sub ImprimerGMQPetit(ByVal myBouton As ModeleBouton, Optional ByVal noPage As Integer = 3, Optional ByVal etape As EtapeCalcul = Nothing)
    Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

    Dim Labelh As Single, labelw As Single, Label As String

    Dim EstAgnelle As Boolean = False

    Try
      Dim donnees As DonneesCalcul
      ' The step's own data take precedence; without a step, the page number picks the data set.
      If IsNothing(etape) Then
        donnees = RenvoieDonneesModele(noPage, True)
      Else
        donnees = etape.Donnees
      End If

      If GestionInterfaces.ApplicationJalveLio.Icownic Then
        ImprimerProductionPermiseIcownic(myBouton, noPage, etape)
        Exit Sub
      End If

      Dim iGMQ As Single = donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.GMQAgneau
      Dim iGMQVeau As Single = donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.GMQVeau
      ' The block continues if either value is positive, so a ration with GMQAgneau 0 and GMQVeau
      ' 900 is still printed.
      If iGMQ <= 0 And iGMQVeau <= 0 Then Exit Sub

      Dim oRessourceUri As Uri, Img As Image

      If RationEnCours.Code_production = 41 Or RationEnCours.Code_production = 54 Then EstAgnelle = True

      If EstAgnelle Then
        Select Case RationEnCours.Code_production
          Case 41
            Label = TraitementChaines.Traduire("GMQ Agneaux", False, False, "")
          Case 54
            Label = TraitementChaines.Traduire("GMQ vif", False, False, "")
          Case Else
            Label = TraitementChaines.Traduire("GMQ vif", False, False, "")
        End Select
      Else
        Label = TraitementChaines.Traduire("GMQ Veau", False, False, "")
      End If

      If EstAgnelle Then
        oRessourceUri = New Uri(REP_APPLI & "/Images/Indicateurs/GMQ_agneau.gif", UriKind.Absolute)
        Img = Image.GetInstance(oRessourceUri)
        ' The width is fixed at 57·Ech mm and the height is that width times the image's
        ' height/width ratio, so proportions are kept; at Ech 1 a 200×100 image becomes 57 × 28.5
        ' mm.
        Img.ScaleToFit(MillimetersToPoints(57 * myBouton.Ech), MillimetersToPoints(57 * myBouton.Ech) * Img.Height / Img.Width)
      Else
        oRessourceUri = New Uri(REP_APPLI & "/Images/Indicateurs/GMQ_veau.jpg", UriKind.Absolute)
        Img = Image.GetInstance(oRessourceUri)
        Img.ScaleToFit(MillimetersToPoints(30 * myBouton.Ech), MillimetersToPoints(30 * myBouton.Ech) * Img.Height / Img.Width)
      End If

      ' iText positions an image by its lower-left corner, so the scaled height, converted back to
      ' millimetres, is added to Ypos to place that corner.
      Img.SetAbsolutePosition(ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos + PointsToMillimeters(Img.ScaledHeight)))
      doc.Add(Img)

      ' Labelh is the 9-point font size in millimetres and is added to each text Y offset in this
      ' block.
      Labelh = PointsToMillimeters(9 * myBouton.Ech)
      canvas.SetFontAndSize(bf_helv_bold, 9 * myBouton.Ech)
      ' GetEffectiveStringWidth measures with the canvas's current font, which is why
      ' SetFontAndSize runs first; the width is used to centre text over the picture.
      labelw = PointsToMillimeters(canvas.GetEffectiveStringWidth(Label, True))

      If EstAgnelle Then
        ' Centring uses X = Xpos + (picture width − label width)/2; with a 57 mm picture and a 21
        ' mm label the text starts 18 mm right of Xpos.
        AddTextAligned(0, Label, ConvertX(myBouton.Xpos + (PointsToMillimeters(Img.ScaledWidth) - labelw) / 2), ConvertY(myBouton.Ypos + 12 * myBouton.Ech + Labelh), 0.0)
        Dim iGMQMin As Integer
        ' The lower bound is floored at zero, so GMQAgneau 10 gives 0 rather than -5. Because
        ' iGMQMin is an Integer, the Single result is rounded on assignment: 250.6 − 15 = 235.6
        ' becomes 236.
        If iGMQ - 15 > 0 Then
          iGMQMin = iGMQ - 15
        Else
          iGMQMin = 0
        End If
        If RationEnCours.Code_production = 41 Then
          ' Code 41 prints a ±15 range; GMQAgneau 250 gives the pieces "de ", 235.0, " à ", 265
          ' and " g/j", each text piece passed through Traduire. The minimum gets one decimal from
          ' "0.0#", while the maximum is rounded to a whole number.
          Label = TraitementChaines.Traduire("de ", False, False, "") & Format(iGMQMin, "0.0#") & TraitementChaines.Traduire(" à ", False, False, "") & Math.Round(iGMQ + 15, 0) & TraitementChaines.Traduire(" g/j", False, False, "")
        Else
          ' Code 54 prints the single value rounded to a whole number.
          Label = Format(iGMQ, "0") & TraitementChaines.Traduire(" g/j", False, False, "")
        End If
        labelw = PointsToMillimeters(canvas.GetEffectiveStringWidth(Label, True))
        AddTextAligned(0, Label, ConvertX(myBouton.Xpos + (PointsToMillimeters(Img.ScaledWidth) - labelw) / 2), ConvertY(myBouton.Ypos + 18 * myBouton.Ech + Labelh), 0.0)
      Else
        ' The two headline lines are filled in blue, and the fill is reset to black afterwards so
        ' later drawing on the shared canvas is not left blue.
        canvas.SetRGBColorFill(80, 135, 237)
        AddTextAligned(0, Label, ConvertX(myBouton.Xpos + (PointsToMillimeters(Img.ScaledWidth) - labelw) / 2), ConvertY(myBouton.Ypos + 2 * myBouton.Ech + Labelh), 0.0)
        ' "##0.##" shows at most two decimals and drops trailing zeros: 950.5 prints as "950.5"
        ' and 900 as "900".
        Label = Format(iGMQVeau, "##0.##") & TraitementChaines.Traduire(" g/j", False, False, "")
        labelw = PointsToMillimeters(canvas.GetEffectiveStringWidth(Label, True))
        AddTextAligned(0, Label, ConvertX(myBouton.Xpos + (PointsToMillimeters(Img.ScaledWidth) - labelw) / 2), ConvertY(myBouton.Ypos + 6 * myBouton.Ech + Labelh), 0.0)
        canvas.SetRGBColorFill(0, 0, 0)

        ' These three figures come from the ration's production criteria, not from the calculated
        ' data, and are concatenated with the default Single-to-string conversion.
        Dim iVPVache As Single = RationEnCours.CriteresViewModel.criteresProduction.PV
        Dim iPVVeau As Single = RationEnCours.CriteresViewModel.criteresProduction.PoidsVeau
        Dim iGMQVache As Single = RationEnCours.CriteresViewModel.criteresProduction.GMQ

        ' The font drops to 6 points and Labelh is recomputed, so the three following lines at 11,
        ' 14 and 17·Ech use the smaller height.
        canvas.SetFontAndSize(bf_helv_bold, 6 * myBouton.Ech)
        Labelh = PointsToMillimeters(6 * myBouton.Ech)
        Label = TraitementChaines.Traduire("GMQ vache : ", False, False, "") & iGMQVache & TraitementChaines.Traduire(" g", False, False, "")
        labelw = PointsToMillimeters(canvas.GetEffectiveStringWidth(Label, True))
        AddTextAligned(0, Label, ConvertX(myBouton.Xpos + (PointsToMillimeters(Img.ScaledWidth) - labelw) / 2), ConvertY(myBouton.Ypos + 11 * myBouton.Ech + Labelh), 0.0)


        Label = TraitementChaines.Traduire("Poids vache : ", False, False, "") & iVPVache & TraitementChaines.Traduire(" kg", False, False, "")
        labelw = PointsToMillimeters(canvas.GetEffectiveStringWidth(Label, True))
        AddTextAligned(0, Label, ConvertX(myBouton.Xpos + (PointsToMillimeters(Img.ScaledWidth) - labelw) / 2), ConvertY(myBouton.Ypos + 14 * myBouton.Ech + Labelh), 0.0)


        Label = TraitementChaines.Traduire("Poids veau : ", False, False, "") & iPVVeau & TraitementChaines.Traduire(" kg", False, False, "")
        labelw = PointsToMillimeters(canvas.GetEffectiveStringWidth(Label, True))
        AddTextAligned(0, Label, ConvertX(myBouton.Xpos + (PointsToMillimeters(Img.ScaledWidth) - labelw) / 2), ConvertY(myBouton.Ypos + 17 * myBouton.Ech + Labelh), 0.0)


      End If
    Catch ex As Exception
      Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
    End Try
  End Sub

  ''' <summary>
  ''' Prints the Apports/Besoins chart from a GraphApportsBesoinsView refreshed with the data, the
  ''' ration's corrections and its production code. The Icownic layout draws vertical column pairs
  ''' for five lines. The other layout draws horizontal bars for up to six lines, skipping those
  ''' whose Affiche is not Visible.
  ''' </summary>
  Private Sub ImprimerBilanRation(ByVal myBouton As ModeleBouton, Optional ByVal noPage As Integer = 3, Optional etape As EtapeCalcul = Nothing)
    Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
    Try
      Dim labelh As Single, label As String
      Dim donnees As DonneesCalcul
      If IsNothing(etape) Then
        donnees = RenvoieDonneesModele(noPage, False)
      Else
        donnees = etape.Donnees
      End If

      Dim Comportement As New GraphApportsBesoinsView
      ' The graph* line objects read below are used only after this refresh with the current data.
      Comportement.Rafraichit(donnees, RationEnCours.CorrectionViewModel.CorrectionsCalcul, RationEnCours.Code_production.Value, RationEnCours)

      Dim expandinglines As Rectangle = New Rectangle(ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos), ConvertX(myBouton.Xpos) + RenvoieLargeur(myBouton) * doc.PageSize.Width / 100 * myBouton.Ech, ConvertY(myBouton.Ypos) - RenvoieHauteur(myBouton) * doc.PageSize.Height / 100 * myBouton.Ech) With {.BackgroundColor = New BaseColor(255, 255, 255), .BorderWidth = myBouton.Ech, .BorderColor = BaseColor.BLACK, .Border = Rectangle.BOX}

      Dim widthpx As Single
      Dim _roundedRectangleColor As Windows.Media.Color
      Dim labelw As Single

      Dim starty As Single

      Dim positiony As Single

      ' starty is the page-space distance between the bars' top, at Ypos + 10·Ech, and their
      ' shared bottom edge. That edge is ConvertY(Ypos − 15·Ech) minus RenvoieHauteur taken as a
      ' percentage of page height and multiplied by Ech. starty turns a percentage into a bar
      ' length.
      starty = ConvertY(myBouton.Ypos + 10 * myBouton.Ech) - (ConvertY(myBouton.Ypos - 15 * myBouton.Ech) - RenvoieHauteur(myBouton) * doc.PageSize.Height / 100 * myBouton.Ech)

      If GestionInterfaces.ApplicationJalveLio.Icownic Then
        label = TraitementChaines.Traduire("Couverture des besoins", False, False, "")

        canvas.SetFontAndSize(bf_helv_bold, 9 * myBouton.Ech) : labelh = PointsToMillimeters(9 * myBouton.Ech)
        AddTextAligned(0, label, ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos + labelh), 0.0)

        Dim i As Integer = 0
        ' PDIE is left out here and visibility is not checked, so all five columns are printed.
        ' Column i starts 20·Ech to the right of the previous one.
        For Each ligneGraph As LigneApportsBesoinsView In {Comportement.graphMSTI, Comportement.graphUFL, Comportement.graphPDIN, Comportement.graphP, Comportement.graphCa}

          'rectangle besoin
          label = ligneGraph.Nom
          canvas.SetFontAndSize(bf_helv_bold, 9 * myBouton.Ech) : labelh = PointsToMillimeters(9 * myBouton.Ech)
          labelw = PointsToMillimeters(canvas.GetEffectiveStringWidth(label, True))
          AddTextAligned(0, label, ConvertX(myBouton.Xpos + 20 * myBouton.Ech * i - labelw / 2 + 10 * myBouton.Ech), ConvertY(myBouton.Ypos) - RenvoieHauteur(myBouton) * doc.PageSize.Height / 100 * myBouton.Ech + labelh, 0.0)

          ' The grey requirement bar lies 3 to 8·Ech into the column and spans the full height
          ' down to the shared bottom edge.
          expandinglines = New Rectangle(ConvertX(myBouton.Xpos + 20 * myBouton.Ech * i + 3 * myBouton.Ech), ConvertY(myBouton.Ypos + 10 * myBouton.Ech),
                                       ConvertX(myBouton.Xpos + 20 * myBouton.Ech * i + 8 * myBouton.Ech), ConvertY(myBouton.Ypos - 15 * myBouton.Ech) - RenvoieHauteur(myBouton) * doc.PageSize.Height / 100 * myBouton.Ech) With {.BackgroundColor = New BaseColor(230, 230, 230), .BorderWidth = myBouton.Ech, .BorderColor = BaseColor.BLACK, .Border = Rectangle.NO_BORDER}
          doc.Add(expandinglines)

          'rectangle apport
          positiony = ConvertY(myBouton.Ypos + 10 * myBouton.Ech) - (starty - starty * ligneGraph.WidthPourcentage)

          ' Tops above this level, Ypos + 2·Ech plus the title height, are capped there, so a
          ' share over 100% stops below the title rather than overlapping it.
          If positiony > ConvertY(myBouton.Ypos + 2 * myBouton.Ech + PointsToMillimeters(9 * myBouton.Ech)) Then
            positiony = ConvertY(myBouton.Ypos + 2 * myBouton.Ech + PointsToMillimeters(9 * myBouton.Ech))
          End If
          ' The coloured apport bar lies 12 to 17·Ech into the column, takes the line's RectFill
          ' colour and shares the grey bar's bottom edge.
          expandinglines = New Rectangle(ConvertX(myBouton.Xpos + 20 * myBouton.Ech * i + 12 * myBouton.Ech), positiony,
                                        ConvertX(myBouton.Xpos + 20 * myBouton.Ech * i + 17 * myBouton.Ech), ConvertY(myBouton.Ypos - 15 * myBouton.Ech) - RenvoieHauteur(myBouton) * doc.PageSize.Height / 100 * myBouton.Ech) With {.BackgroundColor = New BaseColor(ligneGraph.RectFill.Color.R, ligneGraph.RectFill.Color.G, ligneGraph.RectFill.Color.B), .BorderWidth = myBouton.Ech, .BorderColor = BaseColor.BLACK, .Border = Rectangle.NO_BORDER}
          doc.Add(expandinglines)

          label = TraitementChaines.Traduire("besoin", False, False, "")
          canvas.SetFontAndSize(bf_helv, 6 * myBouton.Ech) : labelh = PointsToMillimeters(6 * myBouton.Ech)
          labelw = PointsToMillimeters(canvas.GetEffectiveStringWidth(label, True))

          ' The "besoin" and "apport" captions sit 15·Ech above the bottom edge, centred near 5
          ' and 15·Ech into the column. The SU values are placed the same way at 25·Ech.
          AddTextAligned(0, label, ConvertX(myBouton.Xpos + 20 * myBouton.Ech * i - labelw / 2 + 5 * myBouton.Ech), ConvertY(myBouton.Ypos) + 15 * myBouton.Ech - RenvoieHauteur(myBouton) * doc.PageSize.Height / 100 * myBouton.Ech + labelh, 0.0)

          label = TraitementChaines.Traduire("apport", False, False, "")
          canvas.SetFontAndSize(bf_helv, 6 * myBouton.Ech) : labelh = PointsToMillimeters(6 * myBouton.Ech)
          labelw = PointsToMillimeters(canvas.GetEffectiveStringWidth(label, True))

          AddTextAligned(0, label, ConvertX(myBouton.Xpos + 20 * myBouton.Ech * i - labelw / 2 + 15 * myBouton.Ech), ConvertY(myBouton.Ypos) + 15 * myBouton.Ech - RenvoieHauteur(myBouton) * doc.PageSize.Height / 100 * myBouton.Ech + labelh, 0.0)

          label = ligneGraph.ValeurBesSU
          canvas.SetFontAndSize(bf_helv, 9 * myBouton.Ech) : labelh = PointsToMillimeters(9 * myBouton.Ech)
          labelw = PointsToMillimeters(canvas.GetEffectiveStringWidth(label, True))

          AddTextAligned(0, label, ConvertX(myBouton.Xpos + 20 * myBouton.Ech * i - labelw / 2 + 5 * myBouton.Ech), ConvertY(myBouton.Ypos) + 25 * myBouton.Ech - RenvoieHauteur(myBouton) * doc.PageSize.Height / 100 * myBouton.Ech + labelh, 0.0)

          label = ligneGraph.ValeurAppSU
          canvas.SetFontAndSize(bf_helv, 9 * myBouton.Ech) : labelh = PointsToMillimeters(9 * myBouton.Ech)
          labelw = PointsToMillimeters(canvas.GetEffectiveStringWidth(label, True))

          AddTextAligned(0, label, ConvertX(myBouton.Xpos + 20 * myBouton.Ech * i - labelw / 2 + 15 * myBouton.Ech), ConvertY(myBouton.Ypos) + 25 * myBouton.Ech - RenvoieHauteur(myBouton) * doc.PageSize.Height / 100 * myBouton.Ech + labelh, 0.0)

          ' i advances for every line here, unlike the other layout.
          i += 1
        Next
      Else
        label = TraitementChaines.Traduire("Apports/Besoins", False, False, "")


        canvas.SetFontAndSize(bf_helv_bold, 9 * myBouton.Ech) : labelh = PointsToMillimeters(9 * myBouton.Ech)
        AddTextAligned(0, label, ConvertX(myBouton.Xpos + 10 * myBouton.Ech), ConvertY(myBouton.Ypos + labelh), 0.0)

        Dim i As Integer = 0

        Dim iDelta As Single

        ' Six lines including PDIE are considered. Hidden ones are skipped without advancing i, so
        ' visible rows pack together with no gaps, each 9·Ech further down.
        For Each ligneGraph As LigneApportsBesoinsView In {Comportement.graphMSTI, Comportement.graphUFL, Comportement.graphPDIN, Comportement.graphPDIE, Comportement.graphP, Comportement.graphCa}
          If ligneGraph.Affiche = Windows.Visibility.Visible Then
            iDelta = 9 * myBouton.Ech * i

            label = ligneGraph.Nom
            canvas.SetFontAndSize(bf_helv_bold, 9 * myBouton.Ech) : labelh = PointsToMillimeters(9 * myBouton.Ech)
            ' The name uses alignment code 2 and an X of 9·Ech, one unit left of where the bars
            ' start at 10·Ech.
            AddTextAligned(2, label, ConvertX(myBouton.Xpos + 9 * myBouton.Ech), ConvertY(myBouton.Ypos + 7 * myBouton.Ech + iDelta + labelh), 0.0)

            _roundedRectangleColor = System.Windows.Media.Color.FromRgb(ligneGraph.RectFill.Color.R, ligneGraph.RectFill.Color.G, ligneGraph.RectFill.Color.B)
            widthpx = ligneGraph.WidthPourcentage

            ' The upper bar grows 25·Ech per 1.0 of WidthPourcentage and is capped at 40·Ech; at
            ' Ech 1, 1.2 gives 30 and 2.0 is cut to 40, the equivalent of 160%.
            DrawRoundRectangle(ConvertX(myBouton.Xpos + 10 * myBouton.Ech), ConvertY(myBouton.Ypos + 5 * myBouton.Ech + iDelta), ConvertX(myBouton.Xpos + 10 * myBouton.Ech + Math.Min(25 * myBouton.Ech * widthpx, 40 * myBouton.Ech)), ConvertY(myBouton.Ypos + 5 * myBouton.Ech + 4 * myBouton.Ech + iDelta), myBouton.Ech, _roundedRectangleColor, System.Windows.Media.Color.FromRgb(230, 230, 230))
            ' The lower light-blue bar always spans the full 25·Ech, the 100% length. It occupies
            ' 9 to 13·Ech of the row, directly under the upper bar's 5 to 9·Ech.
            DrawRoundRectangle(ConvertX(myBouton.Xpos + 10 * myBouton.Ech), ConvertY(myBouton.Ypos + 5 * myBouton.Ech + 4 * myBouton.Ech + iDelta), ConvertX(myBouton.Xpos + 10 * myBouton.Ech + 25 * myBouton.Ech), ConvertY(myBouton.Ypos + 5 * myBouton.Ech + 8 * myBouton.Ech + iDelta), myBouton.Ech, System.Windows.Media.Color.FromRgb(166, 216, 255), System.Windows.Media.Color.FromRgb(230, 230, 230))

            label = ligneGraph.ValeurApp

            canvas.SetFontAndSize(bf_helv, 8 * myBouton.Ech) : labelh = PointsToMillimeters(8 * myBouton.Ech)
            ' ValeurApp is written inside the upper bar and ValeurBes inside the lower one, both
            ' 2·Ech in from the bars' left edge in 8-point type.
            AddTextAligned(0, label, ConvertX(myBouton.Xpos + 12 * myBouton.Ech), ConvertY(myBouton.Ypos + 5 * myBouton.Ech + iDelta + labelh), 0.0)

            label = ligneGraph.ValeurBes

            AddTextAligned(0, label, ConvertX(myBouton.Xpos + 12 * myBouton.Ech), ConvertY(myBouton.Ypos + 9 * myBouton.Ech + iDelta + labelh), 0.0)

            i += 1
          End If

        Next
      End If


    Catch ex As Exception
      Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
    End Try


  End Sub

  ''' <summary>
  ''' Prints the GpH indicator. The bounds come from an IndicateurProductionRepository element for
  ''' the ration's production and race, and a horizontal marker is set on a background scale
  ''' according to the value. Unlike the other two routines, the data always come from
  ''' RenvoieDonneesModele.
  ''' </summary>
  Private Sub ImprimerGpH(ByVal myBouton As ModeleBouton, ByVal noPage As Integer)

    Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

    Dim oRessourceUri As Uri, Img As Image
    Dim Labelh As Single

    Dim MaxValue As Single, MinValue As Single


    Try

      Dim GpH As Single


      Dim donnees As DonneesCalcul
      donnees = RenvoieDonneesModele(noPage, True)

      Dim enumdef_indicateur As IndicateurProduction = IndicateurProductionRepository.GetElement(RationEnCours.Code_production, RationEnCours.Code_race, 9, 0, -1)

      ' Without an element for this production and race, nothing is printed.
      If IsNothing(enumdef_indicateur) Then Exit Sub

      ' Val yields 0 for text that does not begin with a number; the result is then rounded to two
      ' decimals.
      MinValue = Math.Round(Val(enumdef_indicateur.Min), 2)
      MaxValue = Math.Round(Val(enumdef_indicateur.Max), 2)

      GpH = donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.GpH

      Dim Affichage As String

      ' The 0.001 tolerance keeps a value just under Min inside the range. Outside the range, only
      ' the caption and the value are printed, without the scale. ADMINISTRATEUR gets up to two
      ' decimals: 3.456 shows as "3.5" normally and "3.46" for them.
      If GpH < MinValue - 0.001 Or GpH > MaxValue Then
        Affichage = "0.0"
        If ADMINISTRATEUR Then Affichage = "0.0#"

        canvas.SetFontAndSize(bf_helv_bold, 14 * myBouton.Ech) : Labelh = PointsToMillimeters(14 * myBouton.Ech)
        AddTextAligned(0, TraitementChaines.Traduire("Valeur GpH", False, False, ""), ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos + Labelh), 0.0)

        canvas.SetFontAndSize(bf_helv_bold, 24 * myBouton.Ech) : Labelh = PointsToMillimeters(24 * myBouton.Ech)
        AddTextAligned(0, Format(GpH, Affichage), ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos + 5 * myBouton.Ech + Labelh), 0.0)

        Exit Sub
      End If


      '-------------------------------------- fond -------------------------------------

      If IO.File.Exists(REP_APPLI & "/Images/Indicateurs/GPH.png") Then
        ' The background is drawn only when GPH.png exists, but the marker below is drawn in
        ' either case.
        oRessourceUri = New Uri(REP_APPLI & "/Images/Indicateurs/GPH.png", UriKind.Absolute)
        Img = Image.GetInstance(oRessourceUri)


        ' This uses the same proportion-keeping fit as the GMQ pictures, with a width of 56.3·Ech
        ' mm.
        Img.ScaleToFit(MillimetersToPoints(56.3 * myBouton.Ech), MillimetersToPoints(56.3 * myBouton.Ech) * Img.Height / Img.Width)

        Img.SetAbsolutePosition(ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos + PointsToMillimeters(Img.ScaledHeight)))
        doc.Add(Img)
      End If
      ' iHGraph is the 47·Ech-mm scale height over which the marker offset is spread.
      Dim iHGraph As Single = 47 * myBouton.Ech
      Dim iPosY As Single

      ' For production codes 1, 2, 3, 4 and 51, the position returned by
      ' GestionCalcul.CalculePositionGpH is scaled by iHGraph/MaxValue, with MaxValue still
      ' holding the rounded maximum.
      If RationEnCours.Code_production = 1 Or RationEnCours.Code_production = 2 Or RationEnCours.Code_production = 3 Or RationEnCours.Code_production = 4 Or RationEnCours.Code_production = 51 Then
        'calcul position graph selon le logarithme de la valeur GpH 
        Dim position As Single = GestionCalcul.CalculePositionGpH(RationEnCours, GpH, MaxValue, MinValue)

        iPosY = position * iHGraph / MaxValue - myBouton.Ech
      Else
        Dim GpHRatio As Single = GpH

        ' After these three steps GpHRatio = Max − GpH, and MaxValue holds the range Max − Min
        ' instead of the maximum. With Min 2, Max 6 and GpH 3, the ratio is 3 and the range 4, so
        ' iPosY = 3·47/4 − 1 = 34.25 at Ech 1; higher values give smaller offsets from Ypos.
        GpHRatio -= MinValue
        MaxValue -= MinValue
        GpHRatio = MaxValue - GpHRatio

        iPosY = GpHRatio * iHGraph / MaxValue - myBouton.Ech
      End If


      ' This rectangle has zero height and only a 2·Ech top border, so it draws a horizontal line
      ' from 23 to 34·Ech at Ypos + iPosY + 6·Ech.
      Dim cnt_compl = New Rectangle(ConvertX(myBouton.Xpos + 23 * myBouton.Ech), ConvertY(myBouton.Ypos + iPosY + 4 * myBouton.Ech + 2 * myBouton.Ech),
                                      ConvertX(myBouton.Xpos + 34 * myBouton.Ech), ConvertY(myBouton.Ypos + iPosY + 4 * myBouton.Ech + 2 * myBouton.Ech)) With {.BackgroundColor = New BaseColor(230, 230, 230), .BorderWidth = 2 * myBouton.Ech, .BorderColor = BaseColor.BLACK, .Border = Rectangle.TOP_BORDER}


      doc.Add(cnt_compl)

    Catch ex As Exception
      Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
    End Try
  End Sub
End Module
