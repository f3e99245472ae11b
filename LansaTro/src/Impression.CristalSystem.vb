' Draws the trace-element and vitamin block of a printed ration onto the shared iTextSharp `doc`
' and `canvas`, in one of two layouts. The entry routine reads the page's calculation data, keeps
' only nutrients flagged `OLIGO_ELEMENT`, sorts them by `ORDRE_AFFICHAGE`, and hands each one to a
' per-nutrient routine. When `ICOWNIC` is set, each nutrient becomes a vertical column of two bars
' with labels. Otherwise, and only when the ration's `CristalSystem` correction is on, each
' nutrient becomes a horizontal row holding a five-colour gauge. For every nutrient, the
' per-nutrient routines create a `CourbeCristalSystemView`, call `Rafraichit` on it, and then read
' its geometry and texts.
Imports System.Data.Linq
Imports System.Reflection
Imports System.Windows
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports WinSCP

Partial Module Impression

    'Déclaration des variables



    Private Sub ImprimerCristalSystem(ByVal myBouton As ModeleBouton, ByVal noPage As Integer)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim Texte As String
        Dim Ecart As Single
        Dim LargeurTexte As Single
        ' Default width in block units (153 × `Ech`), used by the row layout; the `ICOWNIC` branch
        ' replaces it with the measured width of the block.
        Dim LargeurBouton As Single = 153.0! * myBouton.Ech

        Try
            Dim DonneesCalculEnCours As DonneesCalcul
            ' `noPage` selects the calculation data for that page; the nutrient list comes from
            ' the step currently in progress in that data.
            DonneesCalculEnCours = RenvoieDonneesModele(noPage, True)

            Dim lstnutriments As List(Of NutrimentCalcul) = DonneesCalculEnCours.ListeNutrimentsCompleteEtapeEnCours
            Dim listNutrOeligo = (From nutr As NutrimentCalcul In lstnutriments Where nutr.NutrimentX.OLIGO_ELEMENT) 'pour ne récupérer que les oligo
            ' `ToList` runs the filter and the sort once, so `Count` and the indexed loops below
            ' work on one fixed, ordered list.
            Dim listFinalNutrOeligo As List(Of NutrimentCalcul) = (From emp In listNutrOeligo Order By emp.NutrimentX.ORDRE_AFFICHAGE).ToList 'pour les afficher dans l'ordre

            'icownic
            If (GestionInterfaces.ApplicationJalveLio.ICOWNIC) Then

                Dim rect = New Rectangle(ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos), ConvertX(myBouton.Xpos) + (RenvoieLargeur(myBouton) * doc.PageSize.Width / 100 * myBouton.Ech), ConvertY(myBouton.Ypos) - (RenvoieHauteur(myBouton) * doc.PageSize.Height / 100 * myBouton.Ech)) With {.BackgroundColor = New BaseColor(255, 255, 255), .BorderWidth = myBouton.Ech, .BorderColor = BaseColor.BLACK, .Border = 15}
                If (Declarations.DEVELOPPEUR) Then
                End If
                ' Block width from the layout percentages, minus a 20 × `Ech` margin, turned from
                ' points into millimetres so it can be added to `Xpos` in the centring sums below.
                LargeurBouton = iTextSharp.text.Utilities.PointsToMillimeters(RenvoieLargeur(myBouton) * doc.PageSize.Width / 100 * myBouton.Ech - (20 * myBouton.Ech))


                Texte = Traduire("Couverture des besoins en oligo élements et vitamines", False, False, "")
                canvas.SetFontAndSize(bf_helv, 15 * myBouton.Ech)
                Ecart = iTextSharp.text.Utilities.PointsToMillimeters(15 * myBouton.Ech)
                ' The text width is measured at the font size set just above, so `SetFontAndSize`
                ' must come first or the centring would use the previous font.
                LargeurTexte = iTextSharp.text.Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(Texte, True))

                ' Centres the title: start X = `Xpos` + half the block width − half the text
                ' width; for example, block 150 and text 40 give `Xpos` + 55.
                AddTextAligned(PdfContentByte.ALIGN_LEFT, Texte, ConvertX(myBouton.Xpos + (LargeurBouton / 2) - (LargeurTexte / 2)), ConvertY(myBouton.Ypos + Ecart), 0)

                Texte = Traduire("L'apport de sel dans la ration est obligatoire pour couvrir les besoins en sodium et en chlore", False, False, "")
                canvas.SetFontAndSize(bf_helv, 9 * myBouton.Ech)
                Ecart = iTextSharp.text.Utilities.PointsToMillimeters(9 * myBouton.Ech)
                LargeurTexte = iTextSharp.text.Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(Texte, True))

                ' Y is the bottom of the block (top minus its height in points) raised by one line
                ' height, so the salt notice sits inside the bottom edge.
                AddTextAligned(PdfContentByte.ALIGN_LEFT, Texte, ConvertX(myBouton.Xpos + (LargeurBouton / 2) - (LargeurTexte / 2)), ConvertY(myBouton.Ypos) - (RenvoieHauteur(myBouton) * doc.PageSize.Height / 100 * myBouton.Ech) + Ecart, 0)

                ' `Border` = 15 sets the top, bottom, left and right flags of an iTextSharp
                ' `Rectangle`, so a full frame is drawn around the block.
                Dim rect2 As New Rectangle(ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos), ConvertX(myBouton.Xpos + LargeurBouton), ConvertY(myBouton.Ypos) - (RenvoieHauteur(myBouton) * doc.PageSize.Height / 100 * myBouton.Ech)) With {.BorderWidth = myBouton.Ech / 2, .BorderColor = BaseColor.BLACK, .Border = 15}


                doc.Add(rect2)


                If (listFinalNutrOeligo.Count > 0) Then
                    For i = 0 To listFinalNutrOeligo.Count - 1
                        ' Columns share the width left after a 5 × `Ech` margin on each side: for
                        ' width 150, `Ech` 1 and 4 nutrients, t = 35, so columns start at `Xpos` +
                        ' 5, 40, 75 and 110 and end at 145.
                        Dim t = (LargeurBouton - (10 * myBouton.Ech)) / listFinalNutrOeligo.Count
                        ImprimerNutrimentIcownic(myBouton, noPage, listFinalNutrOeligo(i), (t * i) + myBouton.Xpos + (5 * myBouton.Ech), t)
                    Next
                End If




            Else
                ' Outside `ICOWNIC` mode nothing is drawn unless the ration's `CristalSystem`
                ' correction is enabled.
                If (RationEnCours.CorrectionViewModel.CorrectionsCalcul.CristalSystem) Then


                    ' The title is not translated; presentation code 2 selects the other brand
                    ' name.
                    If (GestionInterfaces.ApplicationJalveLio.Code_presentation = 2) Then
                        Texte = "Eden System"
                    Else

                        Texte = "Cristal System"
                    End If


                    canvas.SetFontAndSize(bf_helv, 19 * myBouton.Ech)
                    Ecart = iTextSharp.text.Utilities.PointsToMillimeters(19 * myBouton.Ech)
                    LargeurTexte = iTextSharp.text.Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(Texte, True))

                    AddTextAligned(PdfContentByte.ALIGN_LEFT, Texte, ConvertX(myBouton.Xpos + (LargeurBouton / 2) - (LargeurTexte / 2)), ConvertY(myBouton.Ypos + Ecart), 0)

                    For i = 0 To listFinalNutrOeligo.Count - 1
                        ' Rows are stacked 5 × `Ech` apart, starting 10 × `Ech` from `Ypos`: with
                        ' `Ech` 1, three nutrients land at `Ypos` + 10, 15 and 20.
                        ImprimerNutriment(myBouton, noPage, listFinalNutrOeligo(i), ((5) * i) * myBouton.Ech + myBouton.Ypos + (10 * myBouton.Ech))
                    Next

                    Texte = Traduire("L'apport de sel dans la ration est obligatoire pour couvrir les besoins en sodium et en chlore", False, False, "")
                    canvas.SetFontAndSize(bf_helv, 9 * myBouton.Ech)
                    Ecart = iTextSharp.text.Utilities.PointsToMillimeters(9 * myBouton.Ech)
                    LargeurTexte = iTextSharp.text.Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(Texte, True))

                    ' The salt notice follows the last row. With 3 nutrients and `Ech` 1, it sits
                    ' at `Ypos` + 15 + 12 + `Ecart`, where `Ecart` is 9 pt, about 3.175 mm.
                    AddTextAligned(PdfContentByte.ALIGN_LEFT, Texte, ConvertX(myBouton.Xpos + (LargeurBouton / 2) - (LargeurTexte / 2)), ConvertY(myBouton.Ypos + ((5 * listFinalNutrOeligo.Count) * myBouton.Ech) + (12 * myBouton.Ech) + Ecart), 0)

                    ' The frame extends 2 × `Ech` past the salt notice, so its height grows with
                    ' the number of nutrients; `Border` 15 draws all four sides.
                    Dim rect2 As New Rectangle(ConvertX(myBouton.Xpos), ConvertY(myBouton.Ypos), ConvertX(myBouton.Xpos + LargeurBouton), ConvertY(myBouton.Ypos + ((5 * listFinalNutrOeligo.Count) * myBouton.Ech) + (14 * myBouton.Ech) + Ecart)) With {.BorderWidth = myBouton.Ech / 2, .BorderColor = BaseColor.BLACK, .Border = 15}

                    doc.Add(rect2)


                End If


            End If


        Catch ex As Exception
            ' Any exception is logged and swallowed, so whatever was added to `doc` before the
            ' failure stays on the page.
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Draws one `ICOWNIC` column starting at `xPos` with width `longeur`: a grey left bar labelled
    ''' "besoin", a coloured right bar labelled "apport", the nutrient label with its unit, and both
    ''' values. Nothing is drawn for a null nutrient or when the view hides it.
    ''' </summary>
    Private Sub ImprimerNutrimentIcownic(ByVal myBouton As ModeleBouton, ByVal noPage As Integer, ByVal nutrimentEnCours As NutrimentCalcul, ByVal xPos As Single, ByVal longeur As Single)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim x As Single = 0
        Dim y As Single = 0
        Dim LargeurTexte As Single
        Dim Ecart As Single
        Dim Texte As String


        Dim LargeurBouton As Single = 153.0! * myBouton.Ech
        Try
            'Récupére les données à afficher
            Dim DonneesCalculEnCours As DonneesCalcul
            DonneesCalculEnCours = RenvoieDonneesModele(noPage, True)


            If Not IsNothing(nutrimentEnCours) Then
                Dim courbeCristalSystem As New CourbeCristalSystemView()

                ' `Rafraichit` fills the view's height ratio, visibility, colour and value texts
                ' for this nutrient; every value read below depends on it.
                courbeCristalSystem.Rafraichit(RationEnCours, nutrimentEnCours, DonneesCalculEnCours, -1)
                'Calcul des hauteurs et largeurs

                Dim rect As Rectangle
                ' Baseline shared by both bars: the bottom of the block, raised by the converted
                ' 20 × `Ech` so that the labels beneath the bars have room.
                Dim yTemp As Single = ConvertY(myBouton.Ypos) - (RenvoieHauteur(myBouton) * doc.PageSize.Height / 100 * myBouton.Ech) + (ConvertX(20 * myBouton.Ech))

                ' The full bar height is half the block height in points; the grey bar always uses
                ' this full height.
                Dim hauteur As Single = RenvoieHauteur(myBouton) * doc.PageSize.Height / 100 * myBouton.Ech / 2

                Dim hauteurReelle = courbeCristalSystem.HeigthPourcentage * (hauteur)

                Dim elementHauteur As Single = (hauteurReelle)

                ' The coloured bar is the ratio times the full height, capped at 240 × `Ech`. With
                ' a full height of 100, a ratio of 0.8 gives 80; a ratio of 3 gives 300, which is
                ' capped to 240 when `Ech` is 1.
                If elementHauteur > 240 * myBouton.Ech Then
                    elementHauteur = 240 * myBouton.Ech
                End If


                If (courbeCristalSystem.Affiche = Visibility.Visible) Then
                    ' Grey bar on the left half of the column, inset by 2 × `Ech` from the outer
                    ' edge and 1 × `Ech` from the centre; `Border` 0 draws no outline.
                    rect = New Rectangle(ConvertX(xPos + (2 * myBouton.Ech)), yTemp + hauteur, ConvertX(xPos + (longeur / 2) - (1 * myBouton.Ech)), yTemp) With {.BorderWidth = myBouton.Ech / 2, .BackgroundColor = New BaseColor(230, 230, 230), .Border = 0}
                    doc.Add(rect)

                    ' The coloured bar is drawn only when `AfficheApports` is 0 and the view
                    ' supplies a colour; its RGB comes from that colour.
                    If (courbeCristalSystem.AfficheApports = 0 AndAlso Not IsNothing(courbeCristalSystem.Color)) Then

                        rect = New Rectangle(ConvertX(xPos + (longeur / 2) + (1 * myBouton.Ech)), yTemp + elementHauteur, ConvertX(xPos + longeur - (2 * myBouton.Ech)), yTemp) With {.BorderWidth = myBouton.Ech / 2, .BackgroundColor = New BaseColor(courbeCristalSystem.Color.Color.R, courbeCristalSystem.Color.Color.G, courbeCristalSystem.Color.Color.B), .Border = 0}
                        doc.Add(rect)
                    End If


                    ' Nutrient codes 31 and 33 receive fixed translated labels in `ICOWNIC` mode;
                    ' any other nutrient shows its abbreviation.
                    If (nutrimentEnCours.NutrimentX.CODE_NUTRIMENT = 31 And GestionInterfaces.ApplicationJalveLio.ICOWNIC) Then
                        Texte = Traduire("P opti", False, False, "")

                    Else
                        If (nutrimentEnCours.NutrimentX.CODE_NUTRIMENT = 33 And GestionInterfaces.ApplicationJalveLio.ICOWNIC) Then
                            Texte = Traduire("Ca opti", False, False, "")
                        Else
                            'inscription du nom
                            Texte = nutrimentEnCours.NutrimentX.ABBREVIATION

                        End If
                    End If
                    canvas.SetFontAndSize(bf_helv_bold, 9 * myBouton.Ech)
                    Ecart = iTextSharp.text.Utilities.PointsToMillimeters(9 * myBouton.Ech)
                    LargeurTexte = iTextSharp.text.Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(Texte, True))
                    ' The name is centred across the whole column and drawn 18 × `Ech` above the
                    ' block bottom; the unit follows at 13 × `Ech`, just below it.
                    AddTextAligned(PdfContentByte.ALIGN_LEFT, Texte, ConvertX(xPos + ((longeur - LargeurTexte) / 2)), ConvertY(myBouton.Ypos) + (18 * myBouton.Ech) - (RenvoieHauteur(myBouton) * doc.PageSize.Height / 100 * myBouton.Ech) + Ecart, 0)

                    Texte = nutrimentEnCours.NutrimentX.UNITE_MESUREX.NomTraduction
                    canvas.SetFontAndSize(bf_helv, 6 * myBouton.Ech)
                    Ecart = iTextSharp.text.Utilities.PointsToMillimeters(6 * myBouton.Ech)
                    LargeurTexte = iTextSharp.text.Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(Texte, True))
                    AddTextAligned(PdfContentByte.ALIGN_LEFT, Texte, ConvertX(xPos + ((longeur - LargeurTexte) / 2)), ConvertY(myBouton.Ypos) + (13 * myBouton.Ech) - (RenvoieHauteur(myBouton) * doc.PageSize.Height / 100 * myBouton.Ech) + Ecart, 0)


                    Texte = Traduire("besoin", False, False, "")
                    canvas.SetFontAndSize(bf_helv, 6 * myBouton.Ech)
                    Ecart = iTextSharp.text.Utilities.PointsToMillimeters(6 * myBouton.Ech)
                    LargeurTexte = iTextSharp.text.Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(Texte, True))
                    ' Texts under a half column are centred within that half: for `longeur` 36 and
                    ' a 6 mm text, the start is `xPos` + (18 − 6) / 2 = `xPos` + 6. The right-half
                    ' labels add `longeur` / 2 to this.
                    AddTextAligned(PdfContentByte.ALIGN_LEFT, Texte, ConvertX(xPos + (((longeur / 2) - LargeurTexte) / 2)), ConvertY(myBouton.Ypos) + (33 * myBouton.Ech) - (RenvoieHauteur(myBouton) * doc.PageSize.Height / 100 * myBouton.Ech) + Ecart, 0)

                    Texte = Traduire("apport", False, False, "")
                    canvas.SetFontAndSize(bf_helv, 6 * myBouton.Ech)
                    Ecart = iTextSharp.text.Utilities.PointsToMillimeters(6 * myBouton.Ech)
                    LargeurTexte = iTextSharp.text.Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(Texte, True))
                    AddTextAligned(PdfContentByte.ALIGN_LEFT, Texte, ConvertX(xPos + (longeur / 2) + (((longeur / 2) - LargeurTexte) / 2)), ConvertY(myBouton.Ypos) + (33 * myBouton.Ech) - (RenvoieHauteur(myBouton) * doc.PageSize.Height / 100 * myBouton.Ech) + Ecart, 0)


                    ' The need and supply values sit 43 × `Ech` above the block bottom, each under
                    ' its own half.
                    Texte = courbeCristalSystem.ValeurBes
                    canvas.SetFontAndSize(bf_helv, 7 * myBouton.Ech)
                    Ecart = iTextSharp.text.Utilities.PointsToMillimeters(7 * myBouton.Ech)
                    LargeurTexte = iTextSharp.text.Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(Texte, True))
                    AddTextAligned(PdfContentByte.ALIGN_LEFT, Texte, ConvertX(xPos + (((longeur / 2) - LargeurTexte) / 2)), ConvertY(myBouton.Ypos) + (43 * myBouton.Ech) - (RenvoieHauteur(myBouton) * doc.PageSize.Height / 100 * myBouton.Ech) + Ecart, 0)

                    'Inscription des valeurs

                    Texte = courbeCristalSystem.ValeurApp
                    canvas.SetFontAndSize(bf_helv, 7 * myBouton.Ech)
                    Ecart = iTextSharp.text.Utilities.PointsToMillimeters(7 * myBouton.Ech)
                    LargeurTexte = iTextSharp.text.Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(Texte, True))
                    AddTextAligned(PdfContentByte.ALIGN_LEFT, Texte, ConvertX(xPos + (longeur / 2) + (((longeur / 2) - LargeurTexte) / 2)), ConvertY(myBouton.Ypos) + (43 * myBouton.Ech) - (RenvoieHauteur(myBouton) * doc.PageSize.Height / 100 * myBouton.Ech) + Ecart, 0)

                End If


            End If

        Catch ex As Exception
            ' Errors are logged and swallowed, so the remaining columns are still drawn.
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
        End Try

    End Sub


    ''' <summary>
    ''' Draws one Cristal System row at `yPos`: bracket marks near both ends, the name with its
    ''' scaled value, the abbreviation, a five-segment gauge placed by the view, a centre tick, and,
    ''' for administrators, the boundary values.
    ''' </summary>
    Private Sub ImprimerNutriment(ByVal myBouton As ModeleBouton, ByVal noPage As Integer, ByVal nutrimentEnCours As NutrimentCalcul, ByVal yPos As Single)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim x As Single = 0
        Dim y As Single = 0
        Dim Ecart As Single
        Dim Texte As String


        Dim LargeurBouton As Single = 153.0! * myBouton.Ech
        Try
            'Récupére les données à afficher
            Dim DonneesCalculEnCours As DonneesCalcul
            DonneesCalculEnCours = RenvoieDonneesModele(noPage, True)

            Dim indexEtape As Integer
            ' Page 0, 1 and 2 map to the model's step for that page; any other page leaves the
            ' step index at 0.
            If noPage = 0 Then
                indexEtape = RationEnCours.ModeleX.CODE_ETAPE_PAGE1
            End If

            If noPage = 1 Then
                indexEtape = RationEnCours.ModeleX.CODE_ETAPE_PAGE2
            End If

            If noPage = 2 Then
                indexEtape = RationEnCours.ModeleX.CODE_ETAPE_PAGE3
            End If

            ' Step indexes above 9 are clamped to 9 before the lookup.
            If indexEtape > 9 Then indexEtape = 9
            ' `SingleOrDefault` returns `Nothing` when no step matches and throws when several do;
            ' in both outcomes the row is not completed.
            Dim Etape = (From rat In RationEnCours.ListeEtapesCalcul Where rat.Numero = indexEtape Select rat).SingleOrDefault
            If IsNothing(Etape) Then
                ' If no step matches, the step numbered 4.5 is used. If that is also missing,
                ' `Etape.Donnees` fails below, after the brackets are already drawn, and the
                ' `Catch` logs the error.
                Etape = (From rat In RationEnCours.ListeEtapesCalcul Where rat.Numero = 4.5 Select rat).SingleOrDefault
            End If


            If Not IsNothing(nutrimentEnCours) Then
                ' A 1 × `Ech` wide rectangle with `Border` 11 (top, bottom, right) draws a
                ' "]"-shaped mark just inside the left end of the row.
                Dim rect As New Rectangle(ConvertX(myBouton.Xpos + (9.5 * myBouton.Ech)), ConvertY(yPos + (0.875 * myBouton.Ech)), ConvertX(myBouton.Xpos + (10.5 * myBouton.Ech)), ConvertY(yPos + (6 * myBouton.Ech))) With {.BorderWidth = myBouton.Ech / 2, .BorderColor = BaseColor.BLACK, .Border = 11}
                doc.Add(rect)

                ' Mirror mark near the right end: `Border` 7 (top, bottom, left) gives a "["
                ' shape.
                rect = New Rectangle(ConvertX(myBouton.Xpos + LargeurBouton - (10.5 * myBouton.Ech)), ConvertY(yPos + (0.875 * myBouton.Ech)), ConvertX(myBouton.Xpos + LargeurBouton - (9.5 * myBouton.Ech)), ConvertY(yPos + (6 * myBouton.Ech))) With {.BorderWidth = myBouton.Ech / 2, .BorderColor = BaseColor.BLACK, .Border = 7}
                doc.Add(rect)


                Dim courbeCristalSystem As New CourbeCristalSystemView()
                ' The view supplies the gauge origin (`position`), the segment widths
                ' `Width1`–`Width5`, the name and `Valeur1`–`Valeur6`.
                courbeCristalSystem.Rafraichit(RationEnCours, nutrimentEnCours, DonneesCalculEnCours, -1)


                'traitement de la valeur
                Dim valeur = nutrimentEnCours.Valeur


                Texte = courbeCristalSystem.Nom
                canvas.SetFontAndSize(bf_helv, 9 * myBouton.Ech)
                ' The name ends at `Xpos` + 10 × `Ech` (right-aligned), and the bracketed value
                ' starts at that same point.
                AddTextAligned(PdfContentByte.ALIGN_RIGHT, Texte, ConvertX(myBouton.Xpos + (10 * myBouton.Ech)), ConvertY(yPos + (4.5 * myBouton.Ech)), 0)

                ' The value shown is the nutrient value times the step's `MSTI`, rounded by
                ' `Arrondi`.
                Texte = " (" & FunctionsApplication.Arrondi(nutrimentEnCours.Valeur * Etape.Donnees.Apports.MSTI) & ")"
                AddTextAligned(PdfContentByte.ALIGN_LEFT, Texte, ConvertX(myBouton.Xpos + (10 * myBouton.Ech)), ConvertY(yPos + (4.5 * myBouton.Ech)), 0)

                Texte = nutrimentEnCours.NutrimentX.ABBREVIATION
                AddTextAligned(PdfContentByte.ALIGN_LEFT, Texte, ConvertX(myBouton.Xpos + LargeurBouton - (10 * myBouton.Ech)), ConvertY(yPos + (4.5 * myBouton.Ech)), 0)

                Dim resultat As Single = (valeur * Etape.Donnees.Apports.MSTI)
                Dim longeurCourbe = (87 * myBouton.Ech)
                ' Gauge length is 87 × `Ech`; the gauge starts left of the row centre by
                ' `position` × that length. For example, with `Ech` 1, width 153 and `position`
                ' 0.5: 76.5 − 43.5 = 33.
                Dim position = ((LargeurBouton / 2) - (courbeCristalSystem.position * longeurCourbe))
                ' Segment widths are scaled from a 500-unit scale: a `Width1` of 100 gives 100 ×
                ' 87 / 500 = 17.4.
                Dim longeur = ((courbeCristalSystem.Width1 * longeurCourbe) / 500)
                Dim rect2 As Rectangle
                ' Both ends are clamped to 0..`LargeurBouton` from `Xpos`, so segments past the
                ' row edge collapse to zero width rather than spill outside.
                rect2 = New Rectangle(ConvertX(myBouton.Xpos + Math.Max(Math.Min(position, LargeurBouton), 0)), ConvertY(yPos + (2 * myBouton.Ech)), ConvertX(myBouton.Xpos + Math.Max(Math.Min(position + longeur, LargeurBouton), 0)), ConvertY(yPos + (5 * myBouton.Ech))) With {.BackgroundColor = New BaseColor(221, 8, 53), .BorderWidth = myBouton.Ech / 2, .BorderColor = BaseColor.BLACK, .Border = 15}
                doc.Add(rect2)


                Dim longeur2 = (courbeCristalSystem.Width2 * longeurCourbe) / 500

                ' Each segment starts where the previous one ends, using the running sum of
                ' widths; the colours run red, orange, green, orange, red.
                rect2 = New Rectangle(ConvertX(myBouton.Xpos + Math.Max(Math.Min(position + longeur, LargeurBouton), 0)), ConvertY(yPos + (2 * myBouton.Ech)), ConvertX(myBouton.Xpos + Math.Max(Math.Min(position + longeur2 + longeur, LargeurBouton), 0)), ConvertY(yPos + (5 * myBouton.Ech))) With {.BackgroundColor = New BaseColor(249, 178, 5), .BorderWidth = myBouton.Ech / 2, .BorderColor = BaseColor.BLACK, .Border = 15}
                doc.Add(rect2)

                Dim longeur3 = (courbeCristalSystem.Width3 * longeurCourbe) / 500
                rect2 = New Rectangle(ConvertX(myBouton.Xpos + Math.Max(Math.Min(position + longeur2 + longeur, LargeurBouton), 0)), ConvertY(yPos + (2 * myBouton.Ech)), ConvertX(myBouton.Xpos + Math.Max(Math.Min(position + longeur3 + longeur2 + longeur, LargeurBouton), 0)), ConvertY(yPos + (5 * myBouton.Ech))) With {.BackgroundColor = New BaseColor(148, 193, 31), .BorderWidth = myBouton.Ech / 2, .BorderColor = BaseColor.BLACK, .Border = 15}
                doc.Add(rect2)

                Dim longeur4 = (courbeCristalSystem.Width4 * longeurCourbe) / 500
                rect2 = New Rectangle(ConvertX(myBouton.Xpos + Math.Max(Math.Min(position + longeur3 + longeur2 + longeur, LargeurBouton), 0)), ConvertY(yPos + (2 * myBouton.Ech)), ConvertX(myBouton.Xpos + Math.Max(Math.Min(position + longeur4 + longeur3 + longeur2 + longeur, LargeurBouton), 0)), ConvertY(yPos + (5 * myBouton.Ech))) With {.BackgroundColor = New BaseColor(249, 178, 5), .BorderWidth = myBouton.Ech / 2, .BorderColor = BaseColor.BLACK, .Border = 15}
                doc.Add(rect2)

                Dim longeur5 = (courbeCristalSystem.Width5 * longeurCourbe) / 500
                rect2 = New Rectangle(ConvertX(myBouton.Xpos + Math.Max(Math.Min(position + longeur4 + longeur3 + longeur2 + longeur, LargeurBouton), 0)), ConvertY(yPos + (2 * myBouton.Ech)), ConvertX(myBouton.Xpos + Math.Max(Math.Min(position + longeur5 + longeur4 + longeur3 + longeur2 + longeur, LargeurBouton), 0)), ConvertY(yPos + (5 * myBouton.Ech))) With {.BackgroundColor = New BaseColor(221, 8, 53), .BorderWidth = myBouton.Ech / 2, .BorderColor = BaseColor.BLACK, .Border = 15}
                doc.Add(rect2)

                ' Administrators also see `Valeur1`–`Valeur6` in 5 pt text, right-aligned on each
                ' segment boundary; these positions are clamped only at the right edge.
                If ADMINISTRATEUR Then

                    canvas.SetFontAndSize(bf_helv, 5 * myBouton.Ech)
                    Ecart = iTextSharp.text.Utilities.PointsToMillimeters(5 * myBouton.Ech)
                    AddTextAligned(PdfContentByte.ALIGN_RIGHT, FunctionsApplication.Arrondi(CSng(courbeCristalSystem.Valeur1)), ConvertX(myBouton.Xpos + (Math.Min(position, LargeurBouton))), ConvertY(yPos + Ecart), 0)
                    AddTextAligned(PdfContentByte.ALIGN_RIGHT, FunctionsApplication.Arrondi(CSng(courbeCristalSystem.Valeur2)), ConvertX(myBouton.Xpos + (Math.Min(position + longeur, LargeurBouton))), ConvertY(yPos + Ecart), 0)
                    AddTextAligned(PdfContentByte.ALIGN_RIGHT, FunctionsApplication.Arrondi(CSng(courbeCristalSystem.Valeur3)), ConvertX(myBouton.Xpos + (Math.Min(position + longeur2 + longeur, LargeurBouton))), ConvertY(yPos + Ecart), 0)
                    AddTextAligned(PdfContentByte.ALIGN_RIGHT, FunctionsApplication.Arrondi(CSng(courbeCristalSystem.Valeur4)), ConvertX(myBouton.Xpos + (Math.Min(position + longeur3 + longeur2 + longeur, LargeurBouton))), ConvertY(yPos + Ecart), 0)
                    AddTextAligned(PdfContentByte.ALIGN_RIGHT, FunctionsApplication.Arrondi(CSng(courbeCristalSystem.Valeur5)), ConvertX(myBouton.Xpos + (Math.Min(position + longeur4 + longeur3 + longeur2 + longeur, LargeurBouton))), ConvertY(yPos + Ecart), 0)
                    AddTextAligned(PdfContentByte.ALIGN_RIGHT, FunctionsApplication.Arrondi(CSng(courbeCristalSystem.Valeur6)), ConvertX(myBouton.Xpos + (Math.Min(position + longeur5 + longeur4 + longeur3 + longeur2 + longeur, LargeurBouton))), ConvertY(yPos + Ecart), 0)

                End If



                'ligne du milieu
                rect = New Rectangle(ConvertX(myBouton.Xpos + (LargeurBouton / 2)), ConvertY(yPos + (1 * myBouton.Ech)), ConvertX(myBouton.Xpos + (LargeurBouton / 2)), ConvertY(yPos + (6 * myBouton.Ech))) With {.BorderWidth = myBouton.Ech / 2, .BorderColor = BaseColor.BLACK, .Border = 4}
                ' The rectangle has zero width, so only its left border (flag 4) is drawn: a
                ' vertical tick at the row centre that marks the gauge reference.
                doc.Add(rect)
            End If


        Catch ex As Exception
            ' Failures are logged and swallowed, and the caller goes on to the next row.
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
        End Try

    End Sub

End Module
