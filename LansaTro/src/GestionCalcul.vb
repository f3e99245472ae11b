''' <summary>
''' Turns ration data into a score and into rationing multipliers. One function places a value on a
''' 0–100 banded scale built from production-indicator thresholds, and another averages one nutrient
''' over the cumulated products. Two functions sweep five weight points around a reference value.
''' Both sweeps pick the calculation step numbered 4.5, or the last step when there is none, and
''' total that step's fresh and dry quantities while skipping products from step code 7. They then
''' fill caller-supplied arrays at indexes 1 to 5 and return a Boolean saying whether the sweep ran.
''' </summary>
Module GestionCalcul

    ''' <summary>
    ''' Calcule la position d'un GpH dont les seuils min2, min3 et max2 sont définis
    ''' </summary>
    Public Function CalculePositionGpH(ByVal rationEnCours As Ration, ByVal valeur As Single, ByRef maxGpH As Single, ByVal minGpH As Single) As Single
        ' Maps valeur through four linear bands whose widths 13.3, 31.8, 21.8 and 33.1 add up to
        ' 100, rescales the result into minGpH..maxGpH, then mirrors it so that higher inputs give
        ' lower results. maxGpH is ByRef and comes back to the caller as maxGpH − minGpH. Example
        ' with minGpH 0, maxGpH 200, thresholds 50/100/150 and valeur 75: the second band gives
        ' 25/50 × 31.8 + 13.3 = 29.2, which scales to 58.4 and is returned as 200 − 58.4 = 141.6.
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim valeurMinEtape, valeurMaxEtape As Single
        Dim max2 As Single
        valeurMinEtape = 0
        valeurMaxEtape = 0

        Dim valeurMinRation As Single = 13.3
        Dim valeurMaxRation As Single = 31.8
        Dim valeurWellThanIncomplete As Single = 21.8
        Dim valeurIncompleteThanGood As Single = 33.1

        Dim result As Single
        Dim ind As IndicateurProduction
        ' The three thresholds come from the indicator found for the ration's production code.
        ' When none is found they stay 0, which sends the value down the unbanded branch below.
        ind = IndicateurProductionRepository.GetElement(rationEnCours.Code_production, 0, 9, 0, -1)
        If Not IsNothing(ind) Then
            valeurMinEtape = ind.Min2
            max2 = ind.Min3
            valeurMaxEtape = ind.Max2
        End If

        ' Any zero bound or threshold skips the banding, so valeur is only shifted and mirrored.
        ' For example, min 10, max 110 and valeur 40 give 100 − 30 = 70.
        If minGpH = 0 Or valeurMinEtape = 0 Or max2 = 0 Or valeurMaxEtape = 0 Or maxGpH = 0 Then
            result = valeur
        Else
        If valeur < valeurMinEtape Then ' dans la rubrique Insuffisant
            ' Below Min2, the fraction of the way from minGpH to Min2 is spread over the first
            ' band, 0 to 13.3.
            result = (valeur - minGpH) / (valeurMinEtape - minGpH) * valeurMinRation
        Else
            If valeur < max2 Then 'dans la rubrique Incomplet
            ' Between Min2 and Min3, the position lands between 13.3 and 45.1.
            result = (valeur - valeurMinEtape) / (max2 - valeurMinEtape) * valeurMaxRation + valeurMinRation

            Else
                If valeur < valeurMaxEtape Then
                    ' Between Min3 and Max2, the position lands between 45.1 and 66.9.
                    result = (valeur - max2) / (valeurMaxEtape - max2) * valeurWellThanIncomplete + valeurMaxRation + valeurMinRation
                Else
                    ' At or above Max2, the value is interpolated toward maxGpH into 66.9 to 100.
                    ' A valeur beyond maxGpH yields more than 100.
                    result = (valeur - valeurMaxEtape) / (maxGpH - valeurMaxEtape) * valeurIncompleteThanGood + valeurWellThanIncomplete + valeurMaxRation + valeurMinRation
                End If
            End If
            End If
            ' Converts the 0–100 band position back into GpH units, so both branches reach the
            ' mirroring below on the same scale.
            result = result / 100.0F * (maxGpH - minGpH) + minGpH ' on remet l'échelle à 0-100
        End If
        ' Offset from the bottom of the range.
        result = result - minGpH
        ' Range width, which is also handed back through the ByRef parameter.
        maxGpH = maxGpH - minGpH
        ' Mirrors within the width, so a value at the top of the range returns 0 and one at the
        ' bottom returns the full width.
        result = maxGpH - result

        Return result
    End Function

    ''' <summary>
    ''' Averages one nutrient's fresh-matter value over the cumulated products, weighting each
    ''' product by its share of total fresh quantity. Example: products of 6 and 4 with values 10
    ''' and 20 give 0.6 × 10 + 0.4 × 20 = 14.
    ''' </summary>
    Public Function RenvoieValeurTamisage(codeIndicateur As Integer, donneesEnCours As DonneesCalcul, rationEnCours As Ration) As Single
        Dim codeNutriment As Integer

        Dim resultat As Single = 0
        Dim totalMS As Single = 0
        Dim totalMB As Single = 0

        For Each produit In donneesEnCours.ListeProduitCumulee
            totalMS += produit.Quantite_MS
            totalMB += produit.Quantite_MB
        Next

        ' Indicator codes 30 to 33 select nutrient codes 136 down to 133. Any other indicator code
        ' leaves codeNutriment at 0.
        Select Case codeIndicateur
            Case 30
                codeNutriment = 136
            Case 31
                codeNutriment = 135
            Case 32
                codeNutriment = 134
            Case 33
                codeNutriment = 133
        End Select

        Dim nutr As New NutrimentCalcul
        nutr.ValeurAffichage = 0.0
        For Each produit In donneesEnCours.ListeProduitCumulee
            ' SingleOrDefault returns Nothing when the product has no row for this nutrient, and
            ' throws if the ration holds two such rows.
            Dim nutrProd As NutrimentsRationEnCours =
                (From source In rationEnCours.ListeNutrimentsEnCours
                Where source.Code_nutriment = codeNutriment And source.Code_produit = produit.Code_produit
                Select source).SingleOrDefault
            If Not IsNothing(nutrProd) AndAlso Not IsNothing(nutr.ValeurAffichage) Then
                nutr.ValeurAffichage += nutrProd.ValeurMB * produit.Quantite_MB / totalMB
            Else
                ' A product with no matching row sets the display value to Nothing instead of
                ' adding its weighted share.
                nutr.ValeurAffichage = Nothing
            End If
        Next

        ' Val turns the accumulated display value into the Single that is returned.
        resultat = Val(nutr.ValeurAffichage)
        Return resultat

    End Function

    ''' <summary>
    ''' For each of five weight points, derives an intake capacity and splits it into forage and
    ''' other shares using their current dry-matter proportions. It then computes two requirements
    ''' from the production and race codes and sizes one or two concentrates to cover what the other
    ''' feeds leave uncovered. Results come back as factors on current dry quantities: multMSFI(e),
    ''' multMSMALI(e) and multMSCI(v, e). msti and mbti return the ration totals. The function
    ''' returns False only when the ration holds more than two concentrates.
    ''' </summary>
    Public Function CalculBilanRationnement(rationEnCours As Ration, reference As Integer, Pas As Integer, melange As Integer,
        ByRef msti As Single,
        ByRef mbti As Single,
        ByRef multMSFI() As Single,
        ByRef multMSMALI() As Single,
        ByRef multMSCI(,) As Single) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim k As Integer
        Dim GMQ As Single
        Dim alimeng As Single
        Dim capacite As Single
        Dim CapacInge As Single
        Dim MSFI As Single
        Dim MSMALI As Single
        Dim MSPFSAU As Single
        Dim MSTRUL As Single
        Dim proueng As Single
        Dim proueng_g As Single
        Dim ExcesMSI_Min As Single = 0
        Dim Pf As Single
        Dim Pmali As Single
        Dim MSPCDENT As Single
        Dim InceE As Single
        Dim MSPCDEFF As Single
        Dim ingereBrute As Single
        Dim numeroConcentreEnCours As Integer = 0
        Dim pg(2) As Single
        Dim PC(2) As Single
        Dim MSC(2) As Single
        Dim mbc_min(2) As Single
        Dim masse(2) As Single
        Dim pc_min As Single
        Dim pg_min As Single
        Dim pMSC As Single
        Dim condValidee As Boolean
        Dim ExcesMSI As Single
        Dim MSTI_G As Single = 0
        Dim mbg_glob As Single = 0
        Dim mbc_glob As Single = 0

        MSC(1) = 0
        MSC(2) = 0

        mbti = 0
        msti = 0
        Dim msfiTotal As Single = 0
        Dim msmaliTotal As Single = 0

        Dim mydata As New EtapeCalcul()
        Dim mydataNoGrass As New EtapeCalcul
        Dim nutrimentIngestion As NutrimentCalcul
        Dim gmqCritere As Single
        Dim numeroEssai As Integer

        ' Stops on the step numbered 4.5 and keeps a clone of it. When no such step exists, mydata
        ' ends on the last step of the list.
        For Each etape In rationEnCours.ListeEtapesCalcul
            mydata = DirectCast(etape, EtapeCalcul)
            If mydata.Numero = 4.5 Then
                mydataNoGrass = mydata.Clone
            End If
            If mydata.Numero = 4.5 Then Exit For
        Next

        'tricky case when grassland has not been managed 
        If mydata.Numero = 6 AndAlso
            mydata.Donnees.ListeProduitCumulee.Count < mydataNoGrass.Donnees.ListeProduitCumulee.Count Then
            ' This refill can only run when no step 4.5 was found, because otherwise mydata still
            ' points at that step.
            rationEnCours.RemplitQuantitesPourSauvegarde()
        End If

        ' Builds the ration totals and the category subtotals that set the forage share Pf and the
        ' other share Pmali below.
        For Each produit In mydata.Donnees.ListeProduitCumulee

            If produit.Code_etape_calcul = 7 Then Continue For

            mbti += Val(produit.Quantite_MB)
            msti += Val(produit.Quantite_MS)

            Select Case produit.ProduitX.Code_categorie
                Case 3, 4, 5, 10 ' fourrages
                    msfiTotal += Val(produit.Quantite_MS)
                Case 8, 9, 11
                    msmaliTotal += Val(produit.Quantite_MS)
                Case 1, 2, 6, 7 ' concentrés
                    numeroConcentreEnCours += 1
                    ' Only the first two concentrates record their dry and fresh quantities. The
                    ' counter keeps growing so that the check below can reject the ration.
                    If Not numeroConcentreEnCours > 2 Then
                        MSC(numeroConcentreEnCours) = CSng(Val(produit.Quantite_MS))
                        mbc_glob += Val(produit.Quantite_MB)
                    End If

            End Select
        Next

        ' Rejects the ration before any output array is written, although msti and mbti have
        ' already been filled.
        If numeroConcentreEnCours > 2 Then
            FunctionsApplication.MsgBox(TraitementChaines.Traduire("Impossible de calculer un rationnement si plus de deux concentrés dans la ration !", False, False, ""),
                   MsgBoxStyle.OkOnly, Nothing)
            Return False
        End If

        ' Race offset added to the intake capacity. Races not listed keep 0.
        Select Case rationEnCours.Code_race
            Case 21
                ExcesMSI_Min = -0.5
            Case 10, 15
                ExcesMSI_Min = -0.4
            Case 13
                ExcesMSI_Min = 0
            Case 7, 8
                ExcesMSI_Min = +1
            Case 9, 16, 25, 30
                ExcesMSI_Min = +0.4
        End Select

        ' Nutrient 81 of the chosen step, or 0 when absent. It is used only to decide the 0.95
        ' factor on MSPFSAU.
        nutrimentIngestion =
            (From nutr In mydata.Donnees.ListeNutrimentsEtapeEnCours
            Where nutr.Code_nutriment = 81
            Select nutr).SingleOrDefault

        If Not IsNothing(nutrimentIngestion) Then
            ingereBrute = nutrimentIngestion.Valeur
        Else
            ingereBrute = 0
        End If

        gmqCritere = rationEnCours.CriteresViewModel.criteresProduction.GMQ

        ' Example: reference 400 with Pas 50 gives points 300, 350, 400, 450 and 500. Points with
        ' k ≤ 0 are skipped and their array slots are left untouched, so the arrays must accept
        ' indexes 1 to 5, and 1 to 2 in the first dimension of multMSCI.
        For e = 1 To 5
            k = reference + (e - 3) * Pas

            MSTI_G = 0
            If k <= 0 Then
                Continue For
            End If

            ' Each point restarts at ExcesMSI −5, so on the first pass neither the Pf increase nor
            ' the 0.935 factor on MSTRUL applies.
            condValidee = False
            ExcesMSI = -5
            numeroEssai = 0

            Do While Not condValidee
                ' Only the two-concentrate branch rebuilds mbg_glob, so with a single concentrate
                ' it stays 0 for the acceptance test.
                mbg_glob = 0

                If k > 550 Then
                    ' Above 550 the forage share is lowered. For example, 60 % at k 600 becomes 60
                    ' − 24 + 22 = 58, and with ExcesMSI 5 it becomes 58 × 1.05 = 60.9.
                    Pf = msfiTotal / msti * 100 - 0.04 * k + 22
                Else
                    Pf = msfiTotal / msti * 100
                End If
                If ExcesMSI > 0 Then
                    Pf = Pf * (100 + ExcesMSI) / 100
                End If

                ' The share for categories 8, 9 and 11 gets no weight or ExcesMSI adjustment.
                Pmali = msmaliTotal / msti * 100

                GMQ = CalculeBesoinsJBBR.RenvoieGMQ(k, gmqCritere)
                If k < 550 And GMQ < 1700 Then
                    ' A GMQ below 1700 (or below 1500 from 550 upward) lowers capacity by 0.00025
                    ' per unit. For example, GMQ 1300 at k 400 gives −0.1.
                    alimeng = (GMQ - 1700) * 0.00025
                ElseIf k >= 550 And GMQ < 1500 Then
                    alimeng = (GMQ - 1500) * 0.00025
                Else
                    alimeng = 0
                End If

                ' courbe de capacité d'ingestion
                If k < 300 Then
                    capacite = 2.3
                ElseIf k > 800 Then
                    capacite = 1.6
                Else
                    ' Quadratic between the flat ends. At 300 it gives about 2.29, at 400 about
                    ' 2.12 and at 800 about 1.67.
                    capacite = 0.0000011816 * k ^ 2 - 0.0025424892 * k + 2.9506129497
                End If
                capacite = capacite + alimeng
                ' Example: capacity 2.12 at k 400 gives 8.49, plus the race offset.
                CapacInge = (capacite * k) / 100 + ExcesMSI_Min

                ' The factor is the target dry intake divided by the current dry forage total. It
                ' is 0 when the ration has no forage, which avoids dividing by zero.
                MSFI = CapacInge * Pf / 100
                If Not msfiTotal = 0 Then
                    multMSFI(e) = MSFI / msfiTotal
                Else
                    multMSFI(e) = 0
                End If
                MSMALI = CapacInge * Pmali / 100
                If Not msmaliTotal = 0 Then
                    multMSMALI(e) = MSMALI / msmaliTotal
                Else
                    multMSMALI(e) = 0
                End If

                ' Production codes other than those listed leave MSPCDEFF, MSPCDENT and InceE at
                ' their previous values, which are zero on the very first pass.
                Select Case rationEnCours.Code_production
                    Case 20, 26
                        Select Case rationEnCours.Code_race
                            Case 15
                                MSPCDEFF = 165
                                MSPCDENT = (0.00024 * k ^ 1.5 + 0.01084 * k ^ 0.75 + 2.85)
                                InceE = (GMQ / 100 - 10) * (0.0000006 * k ^ 2 - 0.0000829 * k + 0.1924)
                            Case 13
                                MSPCDEFF = 150
                                MSPCDENT = (0.00024 * k ^ 1.5 + 0.01084 * k ^ 0.75 + 2.85)
                                InceE = (GMQ / 100 - 10) * (0.0000006 * k ^ 2 - 0.0000829 * k + 0.1924)
                            Case 7
                                MSPCDEFF = 140
                                MSPCDENT = (0.00026 * k ^ 1.5 + 0.02168 * k ^ 0.75 - 0.0067 * k + 1.5)
                                InceE = (GMQ / 100) * (0.00067 * k + 0.07036)
                            Case 8
                                MSPCDEFF = 140
                                MSPCDENT = (0.00026 * k ^ 1.5 + 0.02168 * k ^ 0.75 - 0.0067 * k + 1.5)
                                InceE = (GMQ / 100) * (0.00067 * k + 0.07036)
                            Case 9, 16, 25, 30
                                MSPCDEFF = 140
                                MSPCDENT = (0.00026 * k ^ 1.5 + 0.02168 * k ^ 0.75 - 0.0067 * k + 1.3)
                                InceE = (GMQ / 100) * (0.00067 * k + 0.07036)
                            Case 10
                                MSPCDEFF = 165
                                MSPCDENT = (0.00024 * k ^ 1.5 + 0.01084 * k ^ 0.75 + 2.85)
                                InceE = (GMQ / 100 - 10) * (0.0000006 * k ^ 2 - 0.0000829 * k + 0.1924)
                            Case 21
                                MSPCDEFF = 165
                                MSPCDENT = (0.00024 * k ^ 1.5 + 0.01084 * k ^ 0.75 + 3.85)
                                InceE = (GMQ / 100 - 10) * (0.0000006 * k ^ 2 - 0.0000829 * k + 0.1924)
                            Case Else
                                MSPCDEFF = 140
                                MSPCDENT = (0.00026 * k ^ 1.5 + 0.02168 * k ^ 0.75 - 0.0067 * k + 1.3)
                                InceE = (GMQ / 100) * (0.00067 * k + 0.07036)
                        End Select
                    Case 22, 24, 28
                        ' For these production codes MSPCDEFF is fixed, and the race only shifts
                        ' the constant inside MSPCDENT.
                        MSPCDEFF = 165
                        Select Case rationEnCours.Code_race
                            Case 15, 21
                                MSPCDENT = (0.005 * k + 8 + (GMQ / 100 - 10) * 0.5) * 0.93
                                InceE = (GMQ / 100 - 13) * 0.5
                            Case 13
                                MSPCDENT = (0.005 * k + 8.5 + (GMQ / 100 - 10) * 0.5) * 0.93
                                InceE = (GMQ / 100 - 13) * 0.5
                            Case 8
                                MSPCDENT = (0.005 * k + 9.5 + (GMQ / 100 - 10) * 0.5) * 0.93
                                InceE = (GMQ / 100 - 13) * 0.5
                            Case 9
                                MSPCDENT = (0.005 * k + 9 + (GMQ / 100 - 10) * 0.5) * 0.93
                                InceE = (GMQ / 100 - 13) * 0.5
                            Case 10
                                MSPCDENT = (0.005 * k + 7.5 + (GMQ / 100 - 10) * 0.5) * 0.93
                                InceE = (GMQ / 100 - 13) * 0.5
                            Case Else
                                MSPCDENT = (0.005 * k + 9 + (GMQ / 100 - 10) * 0.5) * 0.93
                                InceE = (GMQ / 100 - 13) * 0.5
                        End Select
                    Case 52
                        Select Case rationEnCours.Code_race
                            Case 15
                                MSPCDEFF = 165
                                MSPCDENT = (0.00024 * k ^ 1.5 + 0.01084 * k ^ 0.75 + 2.85)
                                InceE = (GMQ / 100 - 10) * (0.0000006 * k ^ 2 - 0.0000829 * k + 0.1924)
                            Case 13
                                MSPCDEFF = 150
                                MSPCDENT = (0.00024 * k ^ 1.5 + 0.01084 * k ^ 0.75 + 2.85)
                                InceE = (GMQ / 100 - 10) * (0.0000006 * k ^ 2 - 0.0000829 * k + 0.1924)
                            Case 7
                                MSPCDEFF = 140
                                MSPCDENT = (0.00026 * k ^ 1.5 + 0.02168 * k ^ 0.75 - 0.0067 * k + 1.5)
                                InceE = (GMQ / 100) * (0.00067 * k + 0.07036)
                            Case 8
                                MSPCDEFF = 140
                                MSPCDENT = (0.00026 * k ^ 1.5 + 0.02168 * k ^ 0.75 - 0.0067 * k + 1.5)
                                InceE = (GMQ / 100) * (0.00067 * k + 0.07036)
                            Case 9, 16, 25, 30
                                MSPCDEFF = 140
                                MSPCDENT = (0.00026 * k ^ 1.5 + 0.02168 * k ^ 0.75 - 0.0067 * k + 1.3)
                                InceE = (GMQ / 100) * (0.00067 * k + 0.07036)
                            Case 10
                                MSPCDEFF = 165
                                MSPCDENT = (0.00024 * k ^ 1.5 + 0.01084 * k ^ 0.75 + 2.85)
                                InceE = (GMQ / 100 - 10) * (0.0000006 * k ^ 2 - 0.0000829 * k + 0.1924)
                            Case 21
                                MSPCDEFF = 165
                                MSPCDENT = (0.00024 * k ^ 1.5 + 0.01084 * k ^ 0.75 + 3.85)
                                InceE = (GMQ / 100 - 10) * (0.0000006 * k ^ 2 - 0.0000829 * k + 0.1924)
                            Case Else
                                MSPCDEFF = 140
                                MSPCDENT = (0.00026 * k ^ 1.5 + 0.02168 * k ^ 0.75 - 0.0067 * k + 1.3)
                                InceE = (GMQ / 100) * (0.00067 * k + 0.07036)
                        End Select
                End Select

                ' When both options are active the factors multiply, so the requirement becomes
                ' 0.95 × 0.96 = 0.912 of the base value.
                If rationEnCours.ActionCalculViewModel.ActionExcelflore And ingereBrute >= 100 Then
                    MSPFSAU = 0.95 * (MSPCDENT + InceE)
                Else
                    MSPFSAU = MSPCDENT + InceE
                End If

                If rationEnCours.ActionCalculViewModel.ActionProficell Then
                    MSPFSAU = 0.96 * MSPFSAU
                End If

                ' This second requirement scales with intake capacity, and is cut by 0.935 once
                ' ExcesMSI is no longer negative.
                MSTRUL = MSPCDEFF * CapacInge
                If ExcesMSI >= 0 Then
                    MSTRUL = MSTRUL * 0.935
                End If

                ' Recounts the concentrates from zero, so they get numbers 1 and 2 in the same
                ' order as in the first product loop. That keeps PC, pg and masse aligned with
                ' MSC.
                proueng = 0
                proueng_g = 0
                numeroConcentreEnCours = 0
                For Each produit In mydata.Donnees.ListeProduitCumulee

                    If produit.Code_etape_calcul = 7 Then Continue For

                    Select Case produit.ProduitX.Code_categorie
                        Case 3, 4, 5, 10 ' fourrages
                            For Each nutr In produit.ListeNutrimentsProduit
                                If nutr.Code_nutriment = 11 Then
                                    ' Contributions use this pass's multiplier, so they reflect
                                    ' the rescaled quantities rather than the current ones.
                                    proueng = proueng + Val(nutr.Valeur) * produit.Quantite_MS * multMSFI(e)
                                ElseIf nutr.Code_nutriment = 73 Then
                                    proueng_g = proueng_g + Val(nutr.Valeur) * produit.Quantite_MS * multMSFI(e)
                                End If
                            Next

                        Case 8, 9, 11
                            For Each nutr In produit.ListeNutrimentsProduit
                                If nutr.Code_nutriment = 11 Then
                                    proueng = proueng + Val(nutr.Valeur) * produit.Quantite_MS * multMSMALI(e)
                                ElseIf nutr.Code_nutriment = 73 Then
                                    proueng_g = proueng_g + Val(nutr.Valeur) * produit.Quantite_MS * multMSMALI(e)
                                End If
                            Next

                        Case 1, 2, 6, 7 ' concentrés
                            numeroConcentreEnCours += 1

                            For Each nutr In produit.ListeNutrimentsProduit
                                If nutr.Code_nutriment = 1 Then
                                    ' Nutrient 1 is read first because the next loop divides by it
                                    ' when converting values.
                                    masse(numeroConcentreEnCours) = Val(nutr.Valeur)
                                End If
                            Next

                            For Each nutr In produit.ListeNutrimentsProduit
                                If nutr.Code_nutriment = 11 Then
                                    ' Values not flagged Ms are converted to a dry-matter basis
                                    ' with × 100 / masse. For example, 9 with masse 90 becomes 10.
                                    If nutr.Ms Then
                                        PC(numeroConcentreEnCours) = Val(nutr.Valeur)
                                    Else
                                        PC(numeroConcentreEnCours) = Val(nutr.Valeur) * 100 / masse(numeroConcentreEnCours)
                                    End If
                                ElseIf nutr.Code_nutriment = 73 Then
                                    If nutr.Ms Then
                                        pg(numeroConcentreEnCours) = Val(nutr.Valeur)
                                    Else
                                        pg(numeroConcentreEnCours) = Val(nutr.Valeur) * 100 / masse(numeroConcentreEnCours)
                                    End If
                                End If
                            Next
                    End Select

                Next

                Dim TMP, TMP_g, JokSAS, JokDACT, pcmb1_min, pcmb2_min, pgmb1_min, pgmb2_min As Single

                ' With one concentrate, the quantity needed for each requirement is the deficit
                ' divided by its content, and the larger one is kept. For example, deficit 30 with
                ' PC 100 gives 0.3.
                If numeroConcentreEnCours = 1 Then

                    ' calcul concentré énergétique
                    If (MSPFSAU - proueng) > 0 And PC(1) > 0 Then
                        pc_min = (MSPFSAU - proueng) / PC(1)
                    Else
                        pc_min = 0
                    End If

                    ' calcul concentré protéique
                    If (MSTRUL - proueng_g) > 0 And pg(1) > 0 Then
                        pg_min = (MSTRUL - proueng_g) / pg(1)
                    Else
                        pg_min = 0
                    End If

                    If pc_min > pg_min Then
                        mbc_min(1) = pc_min
                    Else
                        mbc_min(1) = pg_min
                    End If

                Else

                    ' Splits the deficit in proportion to the current dry quantities of the two
                    ' concentrates. With MSC 2 and 1, shares are 2/3 and 1/3, PC 90 and 60 weight
                    ' to 80, and deficit 40 gives TMP 0.5, so 0.333 and 0.167.
                    If (MSC(1) + MSC(2)) > 0 Then
                        JokSAS = MSC(1) / (MSC(1) + MSC(2))
                        JokDACT = MSC(2) / (MSC(1) + MSC(2))

                        ' calcul concentré énergétique
                        If (MSPFSAU - proueng) > 0 And (PC(1) > 0 Or PC(2) > 0) Then
                            ' When one concentrate has no content, the other one covers the whole
                            ' deficit alone.
                            If PC(1) = 0 Then
                                pcmb1_min = 0
                                pcmb2_min = (MSPFSAU - proueng) / PC(2)
                            ElseIf PC(2) = 0 Then
                                pcmb2_min = 0
                                pcmb1_min = (MSPFSAU - proueng) / PC(1)
                            Else

                                TMP = (MSPFSAU - proueng) / (JokSAS * PC(1) + JokDACT * PC(2))
                                pcmb1_min = JokSAS * TMP
                                pcmb2_min = JokDACT * TMP
                            End If

                        Else
                            pcmb1_min = 0
                            pcmb2_min = 0
                        End If

                        ' calcul concentré protéique
                        If (MSTRUL - proueng_g) > 0 And (pg(1) > 0 Or pg(2) > 0) Then
                            If pg(1) = 0 Then
                                pgmb1_min = 0
                                pgmb2_min = (MSTRUL - proueng_g) / pg(2)
                            ElseIf pg(2) = 0 Then
                                pgmb2_min = 0
                                pgmb1_min = (MSTRUL - proueng_g) / pg(1)
                            Else

                                TMP_g = (MSTRUL - proueng_g) / (JokSAS * pg(1) + JokDACT * pg(2))
                                pgmb1_min = JokSAS * TMP_g
                                pgmb2_min = JokDACT * TMP_g
                            End If

                        Else
                            pgmb1_min = 0
                            pgmb2_min = 0
                        End If

                        ' Each concentrate takes the larger of its energy-based and protein-based
                        ' quantities.
                        If pcmb1_min > pgmb1_min Then
                            mbc_min(1) = pcmb1_min
                        Else
                            mbc_min(1) = pgmb1_min
                        End If

                        If pcmb2_min > pgmb2_min Then
                            mbc_min(2) = pcmb2_min
                        Else
                            mbc_min(2) = pgmb2_min
                        End If

                        ' Content of the second type contributed by the sized concentrates, plus
                        ' that of the other feeds, to be compared with MSTRUL.
                        For v = 1 To numeroConcentreEnCours
                            If MSC(v) > 0 Then
                                mbg_glob = mbg_glob + pg(v) * mbc_min(v)
                            End If
                        Next v

                        mbg_glob = mbg_glob + proueng_g

                    End If

                End If

                pMSC = 0
                For v = 1 To numeroConcentreEnCours
                    If MSC(v) > 0 Then
                        ' The factor is the sized quantity over the current dry quantity. pMSC
                        ' sums the sized quantities converted with × 100 / masse.
                        multMSCI(v, e) = mbc_min(v) / MSC(v)
                        pMSC += mbc_min(v) * 100 / masse(v)
                    Else
                        multMSCI(v, e) = 0
                    End If

                Next
                'keep the best result
                If mbc_glob <= 5 Then
                    ' Acceptance applies only when total fresh concentrate is at most 5. A pMSC
                    ' above 5 raises ExcesMSI by 5 and retries.
                    If pMSC <= 5 Then
                        condValidee = True
                        ' Coverage above MSTRUL that improves on the last recorded value sets
                        ' ExcesMSI to 5 or more and retries, for at most about twenty attempts.
                        If mbg_glob > MSTRUL And numeroEssai <= 19 Then
                            If MSTI_G = 0 OrElse mbg_glob < MSTI_G Then
                                MSTI_G = mbg_glob
                                condValidee = False
                                If ExcesMSI < 0 Then
                                    ExcesMSI = 0
                                End If
                                ExcesMSI = ExcesMSI + 5
                            End If
                        ElseIf Not MSTI_G = 0 And mbg_glob < MSTRUL Then
                            ' After a recorded pass, falling below MSTRUL steps ExcesMSI back by 5
                            ' for another try.
                            MSTI_G = mbg_glob
                            condValidee = False
                            ExcesMSI = ExcesMSI - 5
                        End If
                    Else
                        condValidee = False
                        ExcesMSI = ExcesMSI + 5
                    End If
                    numeroEssai += 1
                Else
                    ' With more than 5 of fresh concentrate, the first pass is accepted as is.
                    condValidee = True
                End If
            Loop
        Next

        ' Arrays hold the values from the last pass of each point.
        Return True
    End Function

    ''' <summary>
    ''' Builds five multipliers from the needs model itself. For each weight point it sets criterion
    ''' 3 on a cloned ration to k, recalculates needs, and divides the resulting MSTI by the chosen
    ''' step's MSTI. The step choice and the msti/mbti totals follow the same rules as
    ''' CalculBilanRationnement.
    ''' </summary>
    Public Function CalculBilanRationnementLinaire(rationEnCours As Ration, reference As Integer, Pas As Integer, melange As Integer,
        ByRef msti As Single,
        ByRef mbti As Single,
        ByRef MultLinaire() As Single) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim k As Integer

        mbti = 0
        msti = 0

        Dim mydata As New EtapeCalcul()
        Dim mydataNoGrass As New EtapeCalcul

        ' Stops at the first step numbered 4.5. Without one, mydata ends on the last step.
        For Each etape In rationEnCours.ListeEtapesCalcul
            mydata = DirectCast(etape, EtapeCalcul)
            If mydata.Numero = 4.5 Then
                mydataNoGrass = mydata.Clone
                Exit For
            End If
        Next

        'tricky case when grassland has not been managed 
        If mydata.Numero = 6 AndAlso
            mydata.Donnees.ListeProduitCumulee.Count < mydataNoGrass.Donnees.ListeProduitCumulee.Count Then
            ' This refill can only run when no step 4.5 exists, since otherwise mydata still holds
            ' that step.
            rationEnCours.RemplitQuantitesPourSauvegarde()
        End If

        ' Products from step code 7 are left out of both totals.
        For Each produit In mydata.Donnees.ListeProduitCumulee

            If produit.Code_etape_calcul = 7 Then Continue For

            mbti += Val(produit.Quantite_MB)
            msti += Val(produit.Quantite_MS)

        Next

        For e = 1 To 5

            ' Same five points as the other sweep. Points with k ≤ 0 leave their MultLinaire slot
            ' untouched.
            k = reference + (e - 3) * Pas

            If k <= 0 Then
                Continue For
            End If

            Dim rationEnCoursBis As New Ration

            ' Criterion changes and the needs recalculation are made on the object returned by
            ' Clone.
            rationEnCoursBis = rationEnCours.Clone

            Dim calculCriteres = From source In rationEnCoursBis.CriteresViewModel.ListeCalculCritere
                    Where source.Code_critere = 3
                    Select source

            ' Relies on exactly one criterion with code 3. SingleOrDefault throws when there are
            ' two, and returns Nothing when there is none.
            Dim critere As CalculCritere = calculCriteres.SingleOrDefault

            critere.Valeur = k

            ' Recomputes needs for the rewritten weight, so EtapeEnCours carries the MSTI for k.
            rationEnCoursBis.CalculeBesoins(Nothing, False, 0, False)

            Dim mst As Single = rationEnCoursBis.EtapeEnCours.Donnees.Besoins.MSTI

            ' Example: an MSTI of 9.0 at k against 8.0 for the chosen step gives a multiplier of
            ' 1.125.
            Dim result As Single = mst / mydata.Donnees.Besoins.MSTI

            MultLinaire(e) = result

        Next

        ' Always True once the loop completes. It does not report skipped points.
        Return True

    End Function


End Module
