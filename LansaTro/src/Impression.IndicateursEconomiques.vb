' Draws two blocks of a printed report onto a PDF with iTextSharp: an economic-indicators block
' and a growth block. Each block is placed at its button model's Xpos/Ypos and scaled by Ech. Each
' routine takes its calculation data from the supplied step, or else from RenvoieDonneesModele for
' the page number. Text goes to the shared canvas and images go to doc, with millimetre positions
' converted by ConvertX and ConvertY. The layout switches on
' GestionInterfaces.ApplicationJalveLio.Icownic, and exceptions in either printing routine are
' logged rather than rethrown, so a failure leaves whatever was already drawn on the page.
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.html
Imports System.Reflection
Imports System.Windows
Imports System.Math

Partial Module Impression



    ''' <summary>
    ''' Prints the economic results block for one button. Non-Icownic builds get a banknote picture
    ''' with indicator rows over it; Icownic builds get a title, an icon and a three-column table.
    ''' </summary>
    Private Sub ImprimerIndicateursEconomiques(myBouton As ModeleBouton, Optional noPage As Integer = 3, Optional etape As EtapeCalcul = Nothing)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try

            Dim Approximation As Single
            Dim Largeur As Single
            Dim Texte As String
            Dim NbDecimales As Integer
            Dim TypeBilanEconomique As Integer

            Dim donnees As DonneesCalcul

            ' A calculation step brings its own data. Otherwise the data comes from the model for
            ' noPage, and this routine passes False where the growth block passes True.
            If IsNothing(etape) Then
                donnees = RenvoieDonneesModele(noPage, False)
            Else
                donnees = etape.Donnees
            End If

            ' A negative cost hides the whole block from ordinary users, while administrators
            ' still get it printed.
            If donnees.IndicateursEconomiquesDonneesViewModel.ListeIndicateursEconomiques.Cout < 0 And Declarations.ADMINISTRATEUR = False Then
                Exit Sub
            End If

            If GestionInterfaces.ApplicationJalveLio.Icownic = True Then

                Texte = TraitementChaines.Traduire("Bilan économique", False, False, "")

                canvas.SetFontAndSize(bf_helv, 14 * myBouton.Ech)
                ' The font size in points is converted to millimetres and added to Y, which drops
                ' the baseline one text height below the intended top. The images use the same
                ' idea, adding their scaled height.
                Approximation = iTextSharp.text.Utilities.PointsToMillimeters(14 * myBouton.Ech)

                AddTextAligned(0, Texte, ConvertX(myBouton.Xpos + 5 * myBouton.Ech), ConvertY(myBouton.Ypos + 5 * myBouton.Ech + Approximation), 0)

                Dim src As New System.Uri(Declarations.REP_APPLI + "/Images/Icownic/economie.png", System.UriKind.Absolute)
                Dim image_graph As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(src)
                ' Only the width is really constrained, and the height follows the aspect ratio.
                ' For example, a 400×200 image at Ech 1 becomes 20 mm (56.7 pt) wide and 28.3 pt
                ' high.
                image_graph.ScaleToFit(iTextSharp.text.Utilities.MillimetersToPoints(20 * myBouton.Ech) _
                                      , iTextSharp.text.Utilities.MillimetersToPoints(20 * myBouton.Ech) * image_graph.Height / image_graph.Width)
                ' RenvoieLargeur is treated as a percentage of the page width. The icon's left
                ' edge is the box's right edge minus one and a half icon widths, which leaves half
                ' an icon of margin. With a 595 pt page, a width of 50 and Ech 1, the icon starts
                ' 297.5 − 85 = 212.5 pt right of Xpos.
                image_graph.SetAbsolutePosition(ConvertX(myBouton.Xpos) + RenvoieLargeur(myBouton) * doc.PageSize.Width / 100 * myBouton.Ech - image_graph.ScaledWidth * 1.5, _
                                                ConvertY(myBouton.Ypos + iTextSharp.text.Utilities.PointsToMillimeters(image_graph.ScaledHeight)))

                doc.Add(image_graph)

                Dim iecoverview As New LansaTro.IndicateurEconomiqueView
                ' Rafraichit must run before the loop, because ValeursSansUnite and UnitesMesure
                ' are read at the same index i as ListeIndicateurEconomique. The loop therefore
                ' relies on the view producing one entry per indicator, in the same order.
                iecoverview.Rafraichit(donnees, RationEnCours.CriteresViewModel.ListeCalculCritereEconomique, RationEnCours.Code_production.Value, RationEnCours, False)

                ' The width of the longest expected label, measured in the 14 pt regular font set
                ' above, fixes the label column. Values are anchored 24 mm·Ech past it and units
                ' 30 mm·Ech past it.
                Largeur = iTextSharp.text.Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(TraitementChaines.Traduire("Durée engraissement", False, False, ""), True))

                For i As Integer = 0 To donnees.IndicateursEconomiquesDonneesViewModel.ListeIndicateurEconomique.Count - 1

                    ' The fill is reset to black on every pass because the previous value step
                    ' leaves it green.
                    canvas.SetColorFill(New BaseColor(0, 0, 0))

                    Texte = donnees.IndicateursEconomiquesDonneesViewModel.ListeIndicateurEconomique(i).LigneIndicateurEconomiqueX.NomTraduction

                    canvas.SetFontAndSize(bf_helv, 14 * myBouton.Ech)
                    Approximation = iTextSharp.text.Utilities.PointsToMillimeters(14 * myBouton.Ech)
                    ' Rows are 8 mm·Ech apart and start 20 mm·Ech below the top. At Ech 1, row i =
                    ' 2 sits 36 mm down.
                    AddTextAligned(0, Texte, ConvertX(myBouton.Xpos + 5 * myBouton.Ech), ConvertY(myBouton.Ypos + i * 8 * myBouton.Ech + 20 * myBouton.Ech + Approximation), 0)

                    Texte = iecoverview.ValeursSansUnite(i)
                    canvas.SetFontAndSize(bf_helv_bold, 14 * myBouton.Ech)
                    canvas.SetColorFill(New BaseColor(133, 179, 63))
                    Approximation = iTextSharp.text.Utilities.PointsToMillimeters(14 * myBouton.Ech)
                    AddTextAligned(2, Texte, ConvertX(myBouton.Xpos + 24 * myBouton.Ech + Largeur), ConvertY(myBouton.Ypos + i * 8 * myBouton.Ech + 20 * myBouton.Ech + Approximation), 0)

                    Texte = iecoverview.UnitesMesure(i)
                    canvas.SetFontAndSize(bf_helv, 14 * myBouton.Ech)
                    canvas.SetColorFill(New BaseColor(0, 0, 0))
                    Approximation = iTextSharp.text.Utilities.PointsToMillimeters(14 * myBouton.Ech)
                    AddTextAligned(0, Texte, ConvertX(myBouton.Xpos + 30 * myBouton.Ech + Largeur), ConvertY(myBouton.Ypos + i * 8 * myBouton.Ech + 20 * myBouton.Ech + Approximation), 0)
                Next

            Else
                Dim HeightText As Single
                Dim HeightBanknote As Integer
                Dim myColumn As ColumnText
                Dim myphrase As Phrase
                Dim mychunk As Chunk
                Dim myfont As Font
                Dim src As System.Uri
                Dim image_graph As iTextSharp.text.Image
                Dim Height As Single
                Dim Move As Boolean

                ' HeightText tracks the top of whatever is drawn next. It starts at Ypos and moves
                ' down 10 mm·Ech only when a banknote caption exists.
                Texte = RationEnCours.RenvoieTexteBilletBanque()
                HeightText = myBouton.Ypos

                If Texte <> "" Then

                    canvas.SetFontAndSize(bf_helv, 8 * myBouton.Ech)
                    Approximation = iTextSharp.text.Utilities.PointsToMillimeters(8 * myBouton.Ech)

                    ' The caption is wrapped inside a box 84 mm·Ech wide and 8 mm·Ech tall with a
                    ' leading of 8, so overflowing text is cut off rather than pushed down.
                    myColumn = New ColumnText(canvas)
                    myphrase = New Phrase(Texte)
                    myfont = New Font(bf_helv, 8 * myBouton.Ech)

                    ' A Phrase built from a string carries a default font, so every chunk is given
                    ' the scaled 8 pt font explicitly.
                    For Each mychunk In myphrase.Chunks
                        mychunk.Font = myfont
                    Next

                    myColumn.SetSimpleColumn(myphrase, _
                                             ConvertX(myBouton.Xpos), _
                                             ConvertY(myBouton.Ypos + Approximation), _
                                             ConvertX(myBouton.Xpos + 84 * myBouton.Ech), _
                                             ConvertY(myBouton.Ypos + 8 * myBouton.Ech + Approximation), _
                                             8, _
                                             PdfContentByte.ALIGN_LEFT)

                    myColumn.Go()

                    HeightText = myBouton.Ypos + 10 * myBouton.Ech

                End If

                ' This is the fallback banknote width, used to centre the title when the picture
                ' file is absent. It is held as an Integer, so the point value is rounded.
                HeightBanknote = iTextSharp.text.Utilities.MillimetersToPoints(84 * myBouton.Ech)

                ' If the picture is missing, the indicator text is still printed, using the
                ' fallback width.
                If System.IO.File.Exists(Declarations.REP_APPLI + "/Images/Indicateurs/Billet.jpg") = True Then

                    src = New System.Uri(Declarations.REP_APPLI + "/Images/Indicateurs/Billet.jpg", System.UriKind.Absolute)
                    image_graph = iTextSharp.text.Image.GetInstance(src)

                    image_graph.ScaleToFit(iTextSharp.text.Utilities.MillimetersToPoints(84 * myBouton.Ech) _
                                               , iTextSharp.text.Utilities.MillimetersToPoints(84 * myBouton.Ech) * image_graph.Height / image_graph.Width)

                    ' The image is anchored by its bottom-left corner, so adding its height places
                    ' its top at HeightText.
                    image_graph.SetAbsolutePosition(ConvertX(myBouton.Xpos), ConvertY(HeightText + iTextSharp.text.Utilities.PointsToMillimeters(image_graph.ScaledHeight)))

                    doc.Add(image_graph)

                    HeightBanknote = image_graph.ScaledWidth

                End If

                ' With more than five indicators the title is dropped and the rows start 3 mm·Ech
                ' below HeightText instead of 7, so that the list fits on the banknote.
                Move = True
                Height = 7 * myBouton.Ech

                If donnees.IndicateursEconomiquesDonneesViewModel.ListeIndicateurEconomique.Count > 5 Then

                    Move = False

                    Height = 3 * myBouton.Ech

                End If

                If Move = True Then

                    canvas.SetFontAndSize(bf_helv_bold, 9 * myBouton.Ech)

                    Approximation = iTextSharp.text.Utilities.PointsToMillimeters(9 * myBouton.Ech)

                    Largeur = iTextSharp.text.Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(TraitementChaines.Traduire("Indicateurs économiques", False, False, ""), True))

                    ' The title is centred over the banknote: X = Xpos + (banknote width in mm −
                    ' title width) / 2. It is measured in the bold 9 pt font set just above.
                    AddTextAligned(0, TraitementChaines.Traduire("Indicateurs économiques", False, False, ""), ConvertX(myBouton.Xpos + (iTextSharp.text.Utilities.PointsToMillimeters(HeightBanknote) - Largeur) / 2), ConvertY(HeightText + 3 * myBouton.Ech + Approximation), 0)

                End If

                canvas.SetFontAndSize(bf_helv, 7 * myBouton.Ech)
                Approximation = iTextSharp.text.Utilities.PointsToMillimeters(7 * myBouton.Ech)

                Dim Move1 As Integer = 14
                Dim Move2 As Single = 10.533

                If donnees.IndicateursEconomiquesDonneesViewModel.ListeIndicateurEconomique.Count >= 5 Then

                    Move1 = 12
                    Move2 = 9.5

                End If

                Dim i As Integer = 0

                For Each ligneIndicateursEconomiques As CalculLigneIndicateurEconomique In donnees.IndicateursEconomiquesDonneesViewModel.ListeIndicateurEconomique
                    ' Type 0 means a single-phase ration, 1 the first phase of a bi-phase ration
                    ' and 2 its second phase. It is recomputed on each pass even though it depends
                    ' only on RationEnCours.
                    TypeBilanEconomique = 0
                    If RationEnCours.RationBiPhase = True Then
                        If RationEnCours.PremierePhase = True Then
                            TypeBilanEconomique = 1
                        Else
                            TypeBilanEconomique = 2
                        End If
                    End If

                    ' The period code stays 0 unless the period view model, its data and a
                    ' non-empty period list all exist.
                    Dim codePeriode As Integer = 0
                    If Not IsNothing(RationEnCours.PeriodeEngraissementViewModel) Then
                        If Not IsNothing(RationEnCours.PeriodeEngraissementViewModel.Donnees) AndAlso _
                           Not IsNothing(RationEnCours.PeriodeEngraissementViewModel.ListePeriodesEngraissement) Then
                            If RationEnCours.PeriodeEngraissementViewModel.ListePeriodesEngraissement.Count > 0 Then
                                codePeriode = RationEnCours.PeriodeEngraissementViewModel.Donnees.CodePeriodeChoisi
                            End If
                        End If
                    End If

                    NbDecimales = GestionDonnees.RenvoieNbDecimalesIndicateurEconomique(ligneIndicateursEconomiques.Code_ligne_indicateur_economique, RationEnCours.Code_production.Value, TypeBilanEconomique, codePeriode)
                    ' The pattern gets one optional digit per decimal. For example, 2 decimals
                    ' gives "##0.##", so 12.5 prints as "12.5", 3 prints as "3" and 0 prints as
                    ' "0".
                    Texte = "##0"
                    If NbDecimales > 0 Then
                        Texte = Texte + "."
                        For iNb As Integer = 1 To NbDecimales
                            Texte = Texte + "#"
                        Next
                    End If

                    Dim TexteValeur As String = ""
                    ' Code 9 is suffixed with days and code 12 with g/j. Every other code gets the
                    ' currency symbol.
                    Select Case ligneIndicateursEconomiques.Code_ligne_indicateur_economique
                        Case 9
                            TexteValeur = Format(ligneIndicateursEconomiques.Valeur, Texte) + " " + TraitementChaines.Traduire("jours", False, False, "")
                        Case 12
                            TexteValeur = Format(ligneIndicateursEconomiques.Valeur, Texte) + " " + TraitementChaines.Traduire("g/j", False, False, "")
                        Case Else
                            TexteValeur = Format(ligneIndicateursEconomiques.Valeur, Texte) + " " + SYMBOLE_MONETAIRE
                    End Select

                    ' Labels sit 20 mm·Ech and values 80 mm·Ech from Xpos, inside the 84 mm·Ech
                    ' banknote. Rows are 3 mm·Ech apart. At Ech 1 with no caption and at most five
                    ' rows, row i = 2 lies at Ypos + 7 + 6 mm.
                    AddTextAligned(0, ligneIndicateursEconomiques.LigneIndicateurEconomiqueX.NomTraduction, ConvertX(myBouton.Xpos + 20 * myBouton.Ech), ConvertY(HeightText + Height + ((3 * i) * myBouton.Ech) + Approximation), 0)
                    AddTextAligned(2, TexteValeur, ConvertX(myBouton.Xpos + 80 * myBouton.Ech), ConvertY(HeightText + Height + ((3 * i) * myBouton.Ech) + Approximation), 0)

                    i = i + 1

                Next

                canvas.SetFontAndSize(bf_helv_bold, 18 * myBouton.Ech)
                Approximation = iTextSharp.text.Utilities.PointsToMillimeters(18 * myBouton.Ech)
                ' The large currency mark is drawn in teal, and the fill is then set back to black
                ' so later drawing on the shared canvas is not tinted.
                canvas.SetRGBColorFill(31, 157, 160)
                AddTextAligned(0, SYMBOLE_MONETAIRE, ConvertX(myBouton.Xpos + 1 * myBouton.Ech), ConvertY(HeightText + 19 * myBouton.Ech + Approximation), 0)
                canvas.SetRGBColorFill(0, 0, 0)

            End If

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try

    End Sub

    ''' <summary>
    ''' Maps the Red, Orange and Green graph colours to fixed WPF RGB colours.
    ''' </summary>
    Private Function RenvoieCouleurGraph(ByVal coleur As GraphColor) As System.Windows.Media.Color

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Select Case coleur

            Case GraphColor.Red
                Return System.Windows.Media.Color.FromRgb(221, 8, 53)

            Case GraphColor.Orange
                Return System.Windows.Media.Color.FromRgb(249, 178, 51)

            Case GraphColor.Green
                Return System.Windows.Media.Color.FromRgb(148, 193, 31)

        End Select

    End Function

    ''' <summary>
    ''' Prints the growth block: a picture with centred lines below it, showing the permitted live
    ''' GMQ, the consumption index, optionally the carcass GMQ, and the target PV and GMQ.
    ''' </summary>
    Private Sub ImprimerPuissanceToni(myBouton As ModeleBouton, Optional noPage As Integer = 3, Optional etape As EtapeCalcul = Nothing)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim Approximation As Single
            Dim Largeur As Single
            Dim Texte As String
            Dim donnees As DonneesCalcul

            If IsNothing(etape) Then
                donnees = RenvoieDonneesModele(noPage, True)
            Else
                donnees = etape.Donnees
            End If

            ' Icownic builds delegate the whole block and return before any drawing here.
            If GestionInterfaces.ApplicationJalveLio.Icownic = True Then
                'Icownic
                ImprimerProductionPermiseIcownic(myBouton, noPage, etape)
                Exit Sub
            End If

            Dim IndicateursCalcul = donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul
            ' A permitted GMQ of zero or less hides the block from ordinary users, while
            ' administrators still see it.
            If IndicateursCalcul.GMQPermise <= 0 And Declarations.ADMINISTRATEUR = False Then
                Exit Sub
            End If

            Dim src As System.Uri
            Dim OffsetY As Single = 0

            ' SYVATRO uses another picture and moves it 5 mm·Ech upward on the page. The text below
            ' keeps its own offsets from Ypos.
            If Declarations.NOM_APPLI = "SYVATRO" Then
                src = New System.Uri(Declarations.REP_APPLI + "/Images/Indicateurs/Bastion.jpg", System.UriKind.Absolute)
                OffsetY = -5 * myBouton.Ech
            Else
                src = New System.Uri(Declarations.REP_APPLI + "/Images/Indicateurs/Toni.png", System.UriKind.Absolute)
            End If

            Dim image_Graph As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(src)
            ' The picture is 46 mm·Ech wide, and that width is the reference for centring every
            ' line below.
            image_Graph.ScaleToFit(iTextSharp.text.Utilities.MillimetersToPoints(46 * myBouton.Ech) _
                                   , iTextSharp.text.Utilities.MillimetersToPoints(46 * myBouton.Ech) * image_Graph.Height / image_Graph.Width)
            ' OffsetY moves only the picture. Every text line is still measured from Ypos.
            image_Graph.SetAbsolutePosition(ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos + OffsetY + iTextSharp.text.Utilities.PointsToMillimeters(image_Graph.ScaledHeight)))
            doc.Add(image_Graph)

            canvas.SetFontAndSize(bf_helv_bold, 9 * myBouton.Ech)
            Approximation = iTextSharp.text.Utilities.PointsToMillimeters(9 * myBouton.Ech)

            Texte = TraitementChaines.Traduire("GMQ vif", False, False, "")
            Largeur = iTextSharp.text.Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(Texte, True))

            ' Each line is centred as Xpos + (picture width in mm − text width in mm) / 2. With a
            ' 46 mm picture and 20 mm of text, it starts 13 mm in.
            AddTextAligned(0, Texte, ConvertX(myBouton.Xpos + ((iTextSharp.text.Utilities.PointsToMillimeters(image_Graph.ScaledWidth) - Largeur) / 2)), ConvertY(myBouton.Ypos + 10 * myBouton.Ech + Approximation), 0)

            canvas.SetFontAndSize(bf_helv_bold, 15 * myBouton.Ech)
            Approximation = iTextSharp.text.Utilities.PointsToMillimeters(15 * myBouton.Ech)

            ' GMQ is rounded to a whole number before being turned into text. For example, 1234.6
            ' prints as 1235.
            Texte = Round(IndicateursCalcul.GMQPermise, 0)
            Largeur = iTextSharp.text.Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(Texte, True))

            AddTextAligned(0, Texte, ConvertX(myBouton.Xpos + ((iTextSharp.text.Utilities.PointsToMillimeters(image_Graph.ScaledWidth) - Largeur) / 2)), ConvertY(myBouton.Ypos + 13 * myBouton.Ech + Approximation), 0)

            canvas.SetFontAndSize(bf_helv, 5.5 * myBouton.Ech)
            Approximation = iTextSharp.text.Utilities.PointsToMillimeters(5.5 * myBouton.Ech)

            Texte = TraitementChaines.Traduire("IC sec : ", False, False, "") + Format(IndicateursCalcul.IndiceConsommation, "##0.00")
            ' For production code 26 only the consumption index is shown. The text is built before
            ' it is measured, so centring takes the extra part into account.
            If RationEnCours.Code_production <> 26 Then Texte = Texte & "  " & TraitementChaines.Traduire("GMQ carc : ", False, False, "") & Round(IndicateursCalcul.GMQCarcasse, 0)

            Largeur = iTextSharp.text.Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(Texte, True))

            AddTextAligned(0, Texte, ConvertX(myBouton.Xpos + ((iTextSharp.text.Utilities.PointsToMillimeters(image_Graph.ScaledWidth) - Largeur) / 2)), ConvertY(myBouton.Ypos + 18.5 * myBouton.Ech + Approximation), 0)

            canvas.SetFontAndSize(bf_helv_bold, 7 * myBouton.Ech)
            Approximation = iTextSharp.text.Utilities.PointsToMillimeters(7 * myBouton.Ech)

            Texte = TraitementChaines.Traduire("Rappel objectifs", False, False, "")
            Largeur = iTextSharp.text.Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(Texte, True))

            AddTextAligned(0, Texte, ConvertX(myBouton.Xpos + ((iTextSharp.text.Utilities.PointsToMillimeters(image_Graph.ScaledWidth) - Largeur) / 2)), ConvertY(myBouton.Ypos + 21 * myBouton.Ech + Approximation), 0)


            Dim PVObj As Single
            Dim GMQObj As Single
            Dim PLObj As Single
            Dim PVCarcObj As Single
            Dim RendObj As Single

            PVObj = RationEnCours.CriteresViewModel.criteresProduction.PV
            GMQObj = RationEnCours.CriteresViewModel.criteresProduction.GMQ

            PLObj = RationEnCours.CriteresViewModel.criteresEconomiques.PoidsEntree
            RendObj = RationEnCours.CriteresViewModel.criteresEconomiques.Rendement
            PVCarcObj = RationEnCours.CriteresViewModel.criteresEconomiques.PVcarc

            Dim PLCalc As Single
            Dim GMQBande As Single

            ' The target entry weight is derived as carcass weight divided by yield percentage.
            ' For example, 400 / 57 × 100 gives about 701.8.
            PLCalc = PVCarcObj / RendObj * 100


            ' With conduct criteria, the stored GMQ and PV are shown as they are. Otherwise the
            ' band GMQ is computed first, because RenvoiePV takes it together with the derived
            ' entry weight.
            If RationEnCours.CorrectionViewModel.IsCriteresConduites() Then
                GMQBande = RationEnCours.CriteresViewModel.criteresProduction.GMQ
                PVObj = RationEnCours.CriteresViewModel.criteresProduction.PV
            Else
                GMQBande = Ration.RenvoieGMQBande(RationEnCours.RationBiPhase, RationEnCours.PremierePhase, GMQObj, RationEnCours.GMQ_bande, RationEnCours.Plan_rationnement)
                PVObj = Ration.RenvoiePV(RationEnCours.RationBiPhase, RationEnCours.PremierePhase, PVObj, GMQBande, PLCalc, PLObj)
            End If

            canvas.SetFontAndSize(bf_helv, 6 * myBouton.Ech)
            Approximation = iTextSharp.text.Utilities.PointsToMillimeters(6 * myBouton.Ech)

            ' The last line combines the rounded target PV and band GMQ, and it is centred like
            ' the others.
            Texte = TraitementChaines.Traduire("PV : ", False, False, "") & Round(PVObj, 0) & "  " & TraitementChaines.Traduire("GMQ : ", False, False, "") & Round(GMQBande, 0)
            Largeur = iTextSharp.text.Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(Texte, True))

            AddTextAligned(0, Texte, ConvertX(myBouton.Xpos + ((iTextSharp.text.Utilities.PointsToMillimeters(image_Graph.ScaledWidth) - Largeur) / 2)), ConvertY(myBouton.Ypos + 24 * myBouton.Ech + Approximation), 0)

        Catch ex As System.Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try

    End Sub


End Module
