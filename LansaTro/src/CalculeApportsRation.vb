''' <summary>
''' Computes the nutrient supplies of a ration and then adjusts them. CalculeApports adds up the
''' products' dry matter, multiplies each per-kg nutrient value of the current step by that total,
''' and stores the concentrate share, rumen balance, CorrdMO and MOND in donneesEnCours.Apports.
''' CorrigerApports corrects the UFL total according to the protein system and the enabled
''' corrections, then writes the per-kg value back into both nutrient lists. CalculePMSCorrige reads
''' CC, BalProRu, CorrdMO, MOND and MSTI from Apports, so it only gives meaningful results after
''' CalculeApports has run on the same DonneesCalcul. It also needs Besoins.SystemeProteique.PMS67
''' for some production codes.
''' </summary>
Public Class CalculeApportsRation
    ''' <summary>
    ''' Calcule et renvoie les apports
    ''' </summary>
    Public Shared Function CalculeApports(donneesEnCours As DonneesCalcul, corrections As CorrectionsCalcul, criteresProduction As CriteresProduction, productionX As Production) As ApportsCalcul
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Total dry matter intake. Val parses each Quantite_MS and entries that are Nothing are
        ' skipped, so quantities "12.5" and "3" give 15.5.
        Dim MSTI_Animal As Single = 0.0
        For Each produit In donneesEnCours.ListeProduitCumulee
            If Not IsNothing(produit.Quantite_MS) Then
                MSTI_Animal += Val(produit.Quantite_MS)
            End If
        Next
        donneesEnCours.Apports.MSTI = MSTI_Animal
        ' Each supply is the per-kg value of one nutrient code times the total dry matter.
        ' SingleOrDefault throws if a code appears twice in the list and gives the type's default
        ' if the code is absent.
        donneesEnCours.Apports.UFL = CSng(donneesEnCours.ListeNutrimentsEtapeEnCours.Where(Function(apports) apports.Code_nutriment = corrections.RenvoieCodeUFL()).Select(Function(apports) apports.Valeur).SingleOrDefault) * MSTI_Animal
        ' Only one branch is filled. With PDINPDIE, MAT is left untouched. Otherwise PDIN and PDIE
        ' keep whatever values they held before.
        If Not corrections.SystemeProteique = SystemeProteique.PDINPDIE Then
            donneesEnCours.Apports.SystemeProteique.MAT = CSng(Val(donneesEnCours.ListeNutrimentsEtapeEnCours.Where(Function(apports) apports.Code_nutriment = 73).Select(Function(apports) apports.Valeur).SingleOrDefault) * MSTI_Animal)
        Else
            donneesEnCours.Apports.SystemeProteique.PDIN = donneesEnCours.ListeNutrimentsEtapeEnCours.Where(Function(apports) apports.Code_nutriment = 71).Select(Function(apports) apports.Valeur).SingleOrDefault * MSTI_Animal
            donneesEnCours.Apports.SystemeProteique.PDIE = donneesEnCours.ListeNutrimentsEtapeEnCours.Where(Function(apports) apports.Code_nutriment = 72).Select(Function(apports) apports.Valeur).SingleOrDefault * MSTI_Animal
        End If
        ' These four supplies are scaled by MSTI the same way under every protein system.
        donneesEnCours.Apports.P = donneesEnCours.ListeNutrimentsEtapeEnCours.Where(Function(apports) apports.Code_nutriment = 31).Select(Function(apports) apports.Valeur).SingleOrDefault * MSTI_Animal
        donneesEnCours.Apports.Ca = donneesEnCours.ListeNutrimentsEtapeEnCours.Where(Function(apports) apports.Code_nutriment = 33).Select(Function(apports) apports.Valeur).SingleOrDefault * MSTI_Animal
        donneesEnCours.Apports.Lysdi = donneesEnCours.ListeNutrimentsEtapeEnCours.Where(Function(apports) apports.Code_nutriment = 20).Select(Function(apports) apports.Valeur).SingleOrDefault * MSTI_Animal
        donneesEnCours.Apports.Metdi = donneesEnCours.ListeNutrimentsEtapeEnCours.Where(Function(apports) apports.Code_nutriment = 21).Select(Function(apports) apports.Valeur).SingleOrDefault * MSTI_Animal

        ' Despite its name, MAT_Animal adds up dry matter, but only for products whose category is
        ' in the listed set. The sum is stored as Concentres.
        Dim MAT_Animal As Single = 0.0
        For Each produit In donneesEnCours.ListeProduitCumulee
            Dim codeProduit As Integer = produit.Code_produit
            ' The product record is loaded on demand and cached on the product. Later passes and
            ' later calls reuse it without another lookup.
            If IsNothing(produit.ProduitX) Then
                produit.ProduitX = ProduitViewModel.GetElementByCode(codeProduit, -1, -1)
            End If
            If Not IsNothing(produit.ProduitX) Then
                If {1, 2, 6, 7, 9, 11}.Contains(produit.ProduitX.Code_categorie) Then
                    If Not IsNothing(produit.Quantite_MS) Then
                        MAT_Animal += Val(produit.Quantite_MS)
                    End If
                End If
            End If
        Next
        donneesEnCours.Apports.Concentres = MAT_Animal
        ' Energy density per kg of dry matter. It stays 0 for an empty ration, which avoids a
        ' division by zero.
        Dim UFL_MS As Single = 0.0
        If donneesEnCours.Apports.MSTI > 0 Then
            UFL_MS = donneesEnCours.Apports.UFL / donneesEnCours.Apports.MSTI
        End If

        ' CC is reset before the tests so that a ration with no dry matter does not keep an
        ' earlier ratio.
        donneesEnCours.Apports.CC = 0.0
        ' When MSTI > 0 but the protein system is not unique, BalProRu, CorrdMO and MOND keep
        ' their previous values. Only an empty ration resets MOND, to the fixed 318.
        If donneesEnCours.Apports.MSTI > 0 Then
            If corrections.SystemeProteiqueUnique Then
                ' Concentrate share of dry matter. For example, 6 kg of concentrates in 20 kg MSTI
                ' gives CC = 0.3.
                donneesEnCours.Apports.CC = donneesEnCours.Apports.Concentres / donneesEnCours.Apports.MSTI
                Dim MAT As Single = donneesEnCours.ListeNutrimentsEtapeEnCours.Where(Function(apports) apports.Code_nutriment = 73).Select(Function(apports) apports.Valeur).SingleOrDefault
                ' Linear in the per-kg value of nutrient 73. A value of 150 gives -84.5 + 91.5 =
                ' 7.
                donneesEnCours.Apports.BalProRu = -84.5 + 0.61 * MAT


                Dim MAT_RU = CSng(donneesEnCours.ListeNutrimentsEtapeEnCours.Where(Function(apports) apports.Code_nutriment = corrections.RenvoieCodeMAT()(0)).Select(Function(apports) apports.Valeur).SingleOrDefault)
                Dim MAT_RU_COEF = MAT_RU
                ' Intake term combining CC with intake as a percentage of PV, so PV must be
                ' non-zero. With CC 0.3, MSTI 20 and PV 650: -(1.008 + 0.6) + 3.077 = 1.469, times
                ' 2.74 gives about 4.03.
                Dim UFL_ENTrEE = CSng((2.74 * (-(1.44 * (1 - donneesEnCours.Apports.CC) + 2 * donneesEnCours.Apports.CC) + donneesEnCours.Apports.MSTI * 100 / criteresProduction.PV)))
                Dim UFL_PROD_LAIT As Single
                ' The listed production codes get no milk term. Otherwise the term rises with CC
                ' along an S-curve: CC 0.35 gives 6.5 / 2 = 3.25 and CC 0.7 gives about 5.78.
                If Not (productionX.Code_production = 5 OrElse productionX.Code_production = 6 OrElse productionX.Code_production = 7 OrElse productionX.Code_production = 8 OrElse productionX.Code_production = 53) Then
                    UFL_PROD_LAIT = 6.5 / (1 + ((0.35 / donneesEnCours.Apports.CC) ^ 3))
                Else
                    UFL_PROD_LAIT = 0.0
                End If
                ' Rumen balance term. BalProRu 7 gives -0.26 - 0.42 = -0.68.
                Dim BALPRO_RUMEN As Single = -0.26 - 0.06 * donneesEnCours.Apports.BalProRu
                ' Linear prediction from energy density. UFL_MS 0.9 gives about 72.14.
                Dim ECART_UFL_PREDIT As Single = 59.025 * UFL_MS + 19.019
                Dim UFL_CORRIGEE As Single = ECART_UFL_PREDIT - UFL_ENTrEE - UFL_PROD_LAIT - BALPRO_RUMEN
                ' UFL_CORRIGEE is the prediction minus three terms, so CorrdMO equals minus their
                ' sum divided by the prediction. Terms of 4.03, 3.25 and -0.68 over 72.14 give
                ' about -0.091. CalculePMSCorrige uses this ratio to rescale ECART_MP.
                donneesEnCours.Apports.CorrdMO = (UFL_CORRIGEE - ECART_UFL_PREDIT) / ECART_UFL_PREDIT
                Dim MAT_RUMEN = CSng(donneesEnCours.ListeNutrimentsEtapeEnCours.Where(Function(apports) apports.Code_nutriment = 3).Select(Function(apports) apports.Valeur).SingleOrDefault)
                ' With a nutrient-3 value of 80 and UFL_CORRIGEE 65.5: 920 × 0.345 ≈ 317. The
                ' empty-ration default below is close to that order.
                donneesEnCours.Apports.MOND = ((1000 - MAT_RUMEN) * ((100 - UFL_CORRIGEE) / 100))
            End If
        Else
            donneesEnCours.Apports.MOND = 318
        End If

        ' MPRBase is copied as a per-kg value and is not multiplied by MSTI like the other
        ' supplies. CorrigerApports compares it with thresholds around 100–115.
        donneesEnCours.Apports.MPRBase = donneesEnCours.ListeNutrimentsEtapeEnCours.Where(Function(apports) apports.Code_nutriment = 81).Select(Function(apports) apports.Valeur).SingleOrDefault

        Return donneesEnCours.Apports

    End Function

    ''' <summary>
    ''' Corrections stack in order: intake and MPRBase first, then the NDF bonus on the already
    ''' corrected UFL. Apports and the nutrient entries are modified in place.
    ''' </summary>
    Public Shared Sub CorrigerApports(ByRef donneesEnCours As DonneesCalcul, criteresProduction As CriteresProduction, CorrectionsCalcul As CorrectionsCalcul)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Per-kg value of nutrient 6, used only for the graded bonus further down.
        Dim NDF_RU = CSng(donneesEnCours.ListeNutrimentsEtapeEnCours.Where(Function(nutr) nutr.Code_nutriment = 6).Select(Function(nutr) nutr.Valeur).SingleOrDefault)
        Dim MSTI As Single = CSng(Val(donneesEnCours.Apports.MSTI))
        Dim ux_mat As Single
        If Not MSTI = 0 Then
            ux_mat = donneesEnCours.Apports.SystemeProteique.MAT / MSTI
        Else
            ux_mat = 0
        End If
        ' Under PMS or MAEff, both the intake and the MPRBase corrections depend on CorrUflPv
        ' alone and are skipped when MPRBase is Nothing. CorrUflMat plays no part in this branch.
        If CorrectionsCalcul.SystemeProteique = SystemeProteique.PMS Or CorrectionsCalcul.SystemeProteique = SystemeProteique.MAEff Then
            If CorrectionsCalcul.CorrUflPv Then
                If Not IsNothing(donneesEnCours.Apports.MPRBase) Then
                    ' Removes 0.05 UFL per kg of MSTI for each point of intake above 2 % of PV.
                    ' With MSTI 20 and PV 650: (3.077 - 2) × 0.05 × 20 ≈ 1.08 UFL.
                    donneesEnCours.Apports.UFL = donneesEnCours.Apports.UFL - 0.05 * (MSTI * 100 / criteresProduction.PV - 2) * MSTI
                    ' When the flag is set, the reference is 105, or 100 when Icownic returns
                    ' true, and MPRBase is capped at 115.
                    If Declarations.PUBLICATION_CDC_FEV_2019 Then
                        Dim norm = 105
                        If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic() Then
                            norm = 100
                        End If
                        If donneesEnCours.Apports.MPRBase > 115 Then
                            ' With the cap and norm 105, the largest factor is 1 + 10 / 4.5 / 100
                            ' ≈ 1.022. MPRBase 96 would give 1 - 9 / 450 = 0.98 on the branch
                            ' below.
                            donneesEnCours.Apports.UFL = donneesEnCours.Apports.UFL * (1 + (115 - norm) / 4.5 / 100)
                        Else
                            donneesEnCours.Apports.UFL = donneesEnCours.Apports.UFL * (1 + (donneesEnCours.Apports.MPRBase - norm) / 4.5 / 100)
                        End If
                    Else
                        ' Without the flag, there is no cap and the reference is fixed at 105.
                        donneesEnCours.Apports.UFL = donneesEnCours.Apports.UFL * (1 + (donneesEnCours.Apports.MPRBase - 105) / 4.5 / 100)
                    End If
                End If
            End If
        Else
            ' In the other systems, the same intake correction is applied, but only when PV is
            ' non-zero.
            If CorrectionsCalcul.CorrUflPv Then
                If Not criteresProduction.PV = 0 Then
                    donneesEnCours.Apports.UFL = Val(donneesEnCours.Apports.UFL) - 0.05 * (MSTI * 100 / criteresProduction.PV - 2) * MSTI
                End If
            End If
            If CorrectionsCalcul.CorrUflMat Then
                If Not IsNothing(donneesEnCours.Apports.MPRBase) Then
                    ' This correction only lowers UFL, and only when MPRBase is below 105. For
                    ' example, 95 gives a factor of 1 - 10 / 666 ≈ 0.985.
                    If donneesEnCours.Apports.MPRBase < 105 Then
                        donneesEnCours.Apports.UFL = Val(donneesEnCours.Apports.UFL) * (1 + (donneesEnCours.Apports.MPRBase - 105) / 6.66 / 100)
                    End If
                End If
            End If
        End If
        ' Graded bonus by NDF value: at least 50 gives +3 %, at least 40 gives +2 %, at least 30
        ' gives +1 %, and below 30 UFL is unchanged. For example, 45 multiplies UFL by 1.02.
        If CorrectionsCalcul.CorrUflAgi Then
            Dim UFL As Single = CSng(Val(donneesEnCours.Apports.UFL))
            If NDF_RU >= 50 Then
                UFL = UFL * 1.03
            Else
                If NDF_RU >= 40 Then
                    UFL = UFL * 1.02
                Else
                    If NDF_RU >= 30 Then
                        UFL = UFL * 1.01
                    End If
                End If
            End If
            donneesEnCours.Apports.UFL = UFL
        End If
        ' If any correction flag is set, the corrected UFL per kg is written back to nutrient 10
        ' in both lists, even when no correction actually changed UFL. Missing entries or a zero
        ' MSTI leave the lists as they were. Only the complete list also gets ValeurAffichage.
        If CorrectionsCalcul.CorrUflAgi Or CorrectionsCalcul.CorrUflMat Or CorrectionsCalcul.CorrUflPv Then
            Dim nutr = donneesEnCours.ListeNutrimentsEtapeEnCours.Where(Function(nutr1) nutr1.Code_nutriment = 10).Select(Function(nut) nut).SingleOrDefault
            If Not IsNothing(nutr) Then
                If Not Val(donneesEnCours.Apports.MSTI) = 0.0 Then
                    nutr.Valeur = donneesEnCours.Apports.UFL / donneesEnCours.Apports.MSTI
                End If
            End If
            Dim nutr2 = donneesEnCours.ListeNutrimentsCompleteEtapeEnCours.Where(Function(nutr1) nutr1.Code_nutriment = 10).Select(Function(nut) nut).SingleOrDefault
            If Not IsNothing(nutr2) Then
                If Not Val(donneesEnCours.Apports.MSTI) = 0.0 Then
                    nutr2.Valeur = donneesEnCours.Apports.UFL / donneesEnCours.Apports.MSTI
                    nutr2.ValeurAffichage = donneesEnCours.Apports.UFL / donneesEnCours.Apports.MSTI
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Calcule les PMS à partir des UFL en entrée, en prenant en compte un ecart rumen suivant le type de production
    ''' </summary>
    Public Shared Sub CalculePMSCorrige(ByRef donneesEnCours As DonneesCalcul, criteresProduction As CriteresProduction, ProductionX As Production, corrections As CorrectionsCalcul)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'Et correction par rapport au type de la production
        Dim MAT_RUMEN As Single = 0.0
        Dim ECART_MP As Single = 0.0
        Dim ECART_MP_ACTUEL_PMS_BRUT As Single = 0.0
        Dim ECART_MP_ACTUEL_PMS_N_CORRIGE As Single = 0.0
        Dim UF_Entree_actuel As Single = 0.0
        Dim UF_PV_actuel As Single = 0.0
        Dim UF_MO_actuel As Single = 0.0
        Dim UF_POURCENT_production_actuel As Single = 0.0
        Dim ecart_PMS_tp As Single
        ' Reference production level. Code 51 uses PLauge instead of the base-ration value.
        Dim PL_actuel As Single = criteresProduction.PLRationDeBase
        If ProductionX.Code_production = 51 Then
            PL_actuel = criteresProduction.PLauge
        End If

        Dim UFL_APPORT As Single = 0.0
        Dim ECART_MP_ACTUEL_PMS_N_POURCENT_CORRIGE As Single = 0.0
        Dim coef As Single
        Dim PMSNC As Single = 0.0
        Dim ValeurMajeurLait As Single
        Dim nutr As NutrimentCalcul
        ' Entries 81 and 82 are kept whole and may be Nothing. Each use checks for that before
        ' reading Valeur.
        Dim DistributeurLaitMinerale As NutrimentCalcul = donneesEnCours.ListeNutrimentsEtapeEnCours.Where(Function(nutr1) nutr1.Code_nutriment = 81).Select(Function(nut) nut).SingleOrDefault
        Dim DistributeurLaitMajerale As NutrimentCalcul = donneesEnCours.ListeNutrimentsEtapeEnCours.Where(Function(nutr1) nutr1.Code_nutriment = 82).Select(Function(nut) nut).SingleOrDefault
        ' The whole computation runs only for a unique protein system. Otherwise Apports and the
        ' lists are left unchanged.
        If corrections.SystemeProteiqueUnique Then
            nutr = donneesEnCours.ListeNutrimentsEtapeEnCours.Where(Function(apports) apports.Code_nutriment = corrections.RenvoieCodeMAT()(0)).Select(Function(apports) apports).SingleOrDefault
            If Not IsNothing(nutr) Then
                ' MAT_RUMEN stays 0 unless the entry exists and its value is positive.
                If Val(nutr.Valeur) > 0 Then
                    MAT_RUMEN = CSng(Val(nutr.Valeur))
                End If
            End If
            ' The Select has only Case Else, so this formula applies to every production code.
            ' MAT_RUMEN 100 with no entry 82 gives about 1077.6.
            Select Case ProductionX.Code_production
                Case Else
                    ValeurMajeurLait = 0.0
                    If Not IsNothing(DistributeurLaitMajerale) AndAlso Not IsNothing(DistributeurLaitMajerale.Valeur) Then
                        ValeurMajeurLait = DistributeurLaitMajerale.Valeur
                    End If
                    ECART_MP = ((MAT_RUMEN - ValeurMajeurLait * 0.83) / 0.0928)
            End Select

            ' Etape 3 écart Mp corrigé (passage du P0 au PC)
            Dim MOCORRIGEE67 As Single = (ECART_MP) * (1 + donneesEnCours.Apports.CorrdMO)

            ' ''EMP corrigées apports non corrigés prenant en compte les MO actuelles 
            ECART_MP_ACTUEL_PMS_BRUT = CSng(Math.Round(40.7 - 0.114 * donneesEnCours.Apports.BalProRu + 0.0756 * ECART_MP + 8.07 * donneesEnCours.Apports.CC, 1))

            ' ''EMP corrigées apports corrigés prenant en compte les MO actuelles 
            ECART_MP_ACTUEL_PMS_N_CORRIGE = CSng(Math.Round(40.7 - 0.114 * donneesEnCours.Apports.BalProRu + 0.0756 * MOCORRIGEE67 + 8.07 * donneesEnCours.Apports.CC, 1))

            'Ecart en poids d'EMP corrigées bonne pratique / matière organique actuelle
            Dim ECART_MP_ACTUEL_PMS_BRUT_POURCENT_CORRIGE As Single = CSng(Math.Round(ECART_MP_ACTUEL_PMS_BRUT * 0.8 * 0.8 + ValeurMajeurLait * 0.83, 1))
            ' écart en poucent entre l'ecart rumen actuel et l'ecart rumen corrigé
            ECART_MP_ACTUEL_PMS_N_POURCENT_CORRIGE = CSng(Math.Round(ECART_MP_ACTUEL_PMS_N_CORRIGE * 0.8 * 0.8 + ValeurMajeurLait * 0.83, 1))

            ' The two rounded estimates differ only in using ECART_MP or ECART_MP × (1 + CorrdMO).
            ' The ratio is therefore the relative change caused by the MO correction. A base
            ' estimate of exactly 0 would make this a division by zero.
            Dim COEFF_ECART_RUMEN_MO = (ECART_MP_ACTUEL_PMS_N_POURCENT_CORRIGE - ECART_MP_ACTUEL_PMS_BRUT_POURCENT_CORRIGE) / ECART_MP_ACTUEL_PMS_BRUT_POURCENT_CORRIGE
            ' Example: estimates 75.5 and 71.1 give a coefficient of about -0.058, so PMSNC ≈
            ' 0.942 × MAT_RUMEN.
            PMSNC = MAT_RUMEN * (1 + COEFF_ECART_RUMEN_MO)


            ' coefficient d'écart rumen bonne pratique par rapport calcul EMP sur PMS brut (exemple 5% donc 1.05)
            If corrections.SystemeProteique = SystemeProteique.MAEff Then
                ' Under MAEff, code 1 gets 1.07 and every other code 1.06. The other systems
                ' always use 1.07.
                Select Case ProductionX.Code_production
                    Case 1
                        coef = 1.07
                    Case 6, 7, 8, 53
                        coef = 1.06
                    Case Else
                        coef = 1.06
                End Select
            Else
                coef = 1.07
            End If
            ' Total supply before the production-specific adjustment: per-kg value × MSTI × coef.
            UFL_APPORT = PMSNC * donneesEnCours.Apports.MSTI * coef
            Select Case ProductionX.Code_production
                ' The needs are rebuilt from four terms divided by CtP. The supply is then shifted
                ' by the gap between PMS67 and that rebuilt total. These codes need PMS67 in
                ' Besoins and a non-zero CtP.
                Case 2, 3, 4, 51
                    ' EMP calculé avec PMS 49j (ce TP est repris des calculs précédents PA cal, 4A cal, 5A cal..)
                    Dim CtP As Single = 0.0
                    ' Below 32.5, CtP depends on PMS67 and on how far UFL_APPORT lies from a line
                    ' in PMS67. At 32.5 or above, it is fixed at 0.73.
                    If PL_actuel < (32.5) Then
                        CtP = CSng(Math.Round(((0.01983 * donneesEnCours.Besoins.SystemeProteique.PMS67) + 30.41643 - 0.0045 * (UFL_APPORT - (0.8512 * donneesEnCours.Besoins.SystemeProteique.PMS67 + 280.48522))) / 100, 4))
                    Else
                        CtP = 0.73
                    End If
                    UF_PV_actuel = 0.312 * criteresProduction.PV
                    UF_MO_actuel = donneesEnCours.Apports.MSTI * (0.5 * (5.7 + 0.074 * donneesEnCours.Apports.MOND)) / CtP
                    UF_Entree_actuel = (0.2 * criteresProduction.PV ^ (0.6)) / CtP
                    UF_POURCENT_production_actuel = (PL_actuel * criteresProduction.TP) / CtP
                    ' Rounded to a whole number. This is the only branch that sets ecart_PMS_tp,
                    ' so elsewhere it keeps its default of 0.
                    ecart_PMS_tp = CSng(Math.Round(UF_POURCENT_production_actuel + UF_Entree_actuel + UF_MO_actuel + UF_PV_actuel, 0))
                    Dim ECART_MP_PMS = donneesEnCours.Besoins.SystemeProteique.PMS67 - ecart_PMS_tp
                    If UFL_APPORT > 0 Then
                        donneesEnCours.Apports.SystemeProteique.PMS = UFL_APPORT + ECART_MP_PMS
                    Else
                        donneesEnCours.Apports.SystemeProteique.PMS = 0
                    End If
                ' The first assignment is replaced by the ratio test below. Up to a ratio of 1.05,
                ' PMS equals UFL_APPORT. Between 1.05 and 1.17, the factor is 1.8 - 0.77 × ratio,
                ' so 1.1 gives about 0.953. At 1.17 or more, the factor is 0.93.
                Case 5, 6, 7, 8, 53
                    If UFL_APPORT > 0 Then
                        donneesEnCours.Apports.SystemeProteique.PMS = UFL_APPORT
                    Else
                        donneesEnCours.Apports.SystemeProteique.PMS = 0
                    End If

                    ' ecart UX PMS brut / UX apports calculés
                    Dim UX_PMS As Single = UFL_APPORT / donneesEnCours.Besoins.SystemeProteique.PMS67
                    If UX_PMS <= 1.05 Then
                        donneesEnCours.Apports.SystemeProteique.PMS = UFL_APPORT
                    Else
                        If UX_PMS > 1.05 And UX_PMS < 1.17 Then
                            donneesEnCours.Apports.SystemeProteique.PMS = CSng(UFL_APPORT * (-UX_PMS * 0.77 + 1.8))
                        Else
                            donneesEnCours.Apports.SystemeProteique.PMS = CSng(UFL_APPORT * 0.93)
                        End If
                    End If
                Case Else
                    Dim PMS_correction_remobilisation As Single = 0.0
                    ' For codes 20 and 26 only, an entry 81 below 100 lowers PMS by 8 per missing
                    ' point. For example, 90 gives -80.
                    If ProductionX.Code_production = 20 Or ProductionX.Code_production = 26 Then
                        If Not IsNothing(DistributeurLaitMinerale) AndAlso Not IsNothing(DistributeurLaitMinerale.Valeur) AndAlso DistributeurLaitMinerale.Valeur < 100 Then
                            PMS_correction_remobilisation = CSng(Val(Val(DistributeurLaitMinerale.Valeur) - 100) * 8)
                        Else
                            PMS_correction_remobilisation = 0.0
                        End If
                    End If
                    Dim ECART_MP_ACTUEL_PMS_CORR As Single = UFL_APPORT + PMS_correction_remobilisation
                    donneesEnCours.Apports.SystemeProteique.PMS = ECART_MP_ACTUEL_PMS_CORR
            End Select
            ' MAEff is set equal to PMS, so nutrients 137 and 145 receive the same per-kg value.
            donneesEnCours.Apports.SystemeProteique.MAEff = donneesEnCours.Apports.SystemeProteique.PMS
            ' PMS per kg goes to nutrient 137 in both lists. This is skipped when the entry is
            ' missing or MSTI is not positive.
            Dim NUX_PMS_CORR = donneesEnCours.ListeNutrimentsEtapeEnCours.Where(Function(source) source.Code_nutriment = 137).Select(Function(source) source).SingleOrDefault
            If Not IsNothing(NUX_PMS_CORR) Then
                If donneesEnCours.Apports.MSTI > 0 Then
                    NUX_PMS_CORR.Valeur = donneesEnCours.Apports.SystemeProteique.PMS / donneesEnCours.Apports.MSTI
                    NUX_PMS_CORR.ValeurAffichage = donneesEnCours.Apports.SystemeProteique.PMS / donneesEnCours.Apports.MSTI
                End If
            End If
            Dim NUX_PMS_CORR_cplete = donneesEnCours.ListeNutrimentsCompleteEtapeEnCours.Where(Function(source) source.Code_nutriment = 137).Select(Function(source) source).SingleOrDefault
            If Not IsNothing(NUX_PMS_CORR_cplete) Then
                If donneesEnCours.Apports.MSTI > 0.0 Then
                    NUX_PMS_CORR_cplete.Valeur = donneesEnCours.Apports.SystemeProteique.PMS / donneesEnCours.Apports.MSTI
                    NUX_PMS_CORR_cplete.ValeurAffichage = donneesEnCours.Apports.SystemeProteique.PMS / donneesEnCours.Apports.MSTI
                End If
            End If



            Dim MA_UX_MO_CORR As NutrimentCalcul
            ' MAEff per kg goes to nutrient 145 in both lists, under the same conditions as for
            ' 137.
            MA_UX_MO_CORR = donneesEnCours.ListeNutrimentsEtapeEnCours.Where(Function(source) source.Code_nutriment = 145).Select(Function(source) source).SingleOrDefault
            If Not IsNothing(MA_UX_MO_CORR) Then
                If donneesEnCours.Apports.MSTI > 0 Then
                    MA_UX_MO_CORR.Valeur = donneesEnCours.Apports.SystemeProteique.MAEff / donneesEnCours.Apports.MSTI
                    MA_UX_MO_CORR.ValeurAffichage = donneesEnCours.Apports.SystemeProteique.MAEff / donneesEnCours.Apports.MSTI
                End If
            End If
            Dim MA_UX_MO_CORR2 As NutrimentCalcul
            MA_UX_MO_CORR2 = donneesEnCours.ListeNutrimentsCompleteEtapeEnCours.Where(Function(source) source.Code_nutriment = 145).Select(Function(source) source).SingleOrDefault
            If Not IsNothing(MA_UX_MO_CORR2) Then
                If donneesEnCours.Apports.MSTI > 0 Then
                    MA_UX_MO_CORR2.Valeur = donneesEnCours.Apports.SystemeProteique.MAEff / donneesEnCours.Apports.MSTI
                    MA_UX_MO_CORR2.ValeurAffichage = donneesEnCours.Apports.SystemeProteique.MAEff / donneesEnCours.Apports.MSTI
                End If
            End If
            ' For codes other than 2, 3, 4 and 51, ecart_PMS_tp is 0, so EcartPMS equals
            ' UFL_APPORT.
            donneesEnCours.Apports.EcartPMS = UFL_APPORT - ecart_PMS_tp
        End If

    End Sub
End Class
