' Estimates two protein fractions for each ration step from per-product nutrient values, then
' builds the inputs for the indicator and economic calculations and hands them to the step's view
' models. CalculeMPRcMPIc walks the cumulated product list. It calls CalculeMpc for each product
' and writes weighted averages back into nutrient codes 81 and 82. The indicator entry points fill
' a dtoIndicateurs through RemplitDtoIndicateurs. The economic calculation then reads results such
' as LaitUFL and GMQ from the indicator list, so indicators must be computed before it runs.
Imports System.Reflection
Imports CaltaLin.Base.Repository
Imports CaltaLin.Base.Repository.RationRepository
Imports CaltaLin.Outils

Partial Public Class Ration
    Inherits Calcul
    Implements IDisposable

#Region " Generic Calculs"

    ''' <summary>
    ''' When no data is passed, the current step's data is used. The method exits without change
    ''' unless the step list holds nutrient codes 1, 73, 81 and 82.
    ''' </summary>
    Public Sub CalculeMPRcMPIc(Optional donneesEnCours As DonneesCalcul = Nothing)

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        If IsNothing(donneesEnCours) Then
            donneesEnCours = EtapeEnCours.Donnees
        End If

        ' SingleOrDefault returns Nothing when a code is absent and throws when a code appears
        ' more than once in the list.
        Dim mat = donneesEnCours.ListeNutrimentsEtapeEnCours.Where(Function(nutr As NutrimentCalcul) nutr.Code_nutriment = 1).Select(Function(nutr As NutrimentCalcul) nutr).SingleOrDefault
        Dim mpr = donneesEnCours.ListeNutrimentsEtapeEnCours.Where(Function(nutr As NutrimentCalcul) nutr.Code_nutriment = 73).Select(Function(nutr As NutrimentCalcul) nutr).SingleOrDefault
        Dim mpi = donneesEnCours.ListeNutrimentsEtapeEnCours.Where(Function(nutr As NutrimentCalcul) nutr.Code_nutriment = 81).Select(Function(nutr As NutrimentCalcul) nutr).SingleOrDefault
        Dim pconc = donneesEnCours.ListeNutrimentsEtapeEnCours.Where(Function(nutr As NutrimentCalcul) nutr.Code_nutriment = 82).Select(Function(nutr As NutrimentCalcul) nutr).SingleOrDefault

        ' Codes 81 and 82 are also looked up in the complete list, so its entries can mirror the
        ' step values computed below.
        Dim mpcTotalConc = donneesEnCours.ListeNutrimentsCompleteEtapeEnCours.Where(Function(nutr As NutrimentCalcul) nutr.Code_nutriment = 81).Select(Function(nutr As NutrimentCalcul) nutr).SingleOrDefault
        Dim mpcTotalFourr = donneesEnCours.ListeNutrimentsCompleteEtapeEnCours.Where(Function(nutr As NutrimentCalcul) nutr.Code_nutriment = 82).Select(Function(nutr As NutrimentCalcul) nutr).SingleOrDefault

        Dim msTotale As Single = 0
        Dim msConc As Single = 0
        ' A zero PV makes CalculeMpc skip its equations for every product.
        Dim pdvElev As Single = CriteresViewModel.criteresProduction.PV
        Dim mpcMatConc As Single = 0
        Dim mpcMatFourr As Single = 0

        Dim value As Single
        Dim nutrimentValue As Single
        Dim nutrimentValueMS As Single
        Dim nutrimentValueMS2 As Single
        Dim codeProduit As Integer

        ' Output slots filled ByRef by CalculeMpc for the current product.
        Dim mmpc1 As Single = 0
        Dim mmpc2 As Single = 0

        If IsNothing(mat) OrElse IsNothing(mpr) OrElse IsNothing(mpi) OrElse IsNothing(pconc) Then
            Exit Sub
        End If

        ' First pass computes total dry matter and the part coming from categories 1, 2, 6, 7, 9
        ' and 11.
        For Each produit In donneesEnCours.ListeProduitCumulee
            msTotale += Val(produit.Quantite_MS)
            If {1, 2, 6, 7, 9, 11}.Contains(produit.ProduitX.Code_categorie) Then
                msConc += Val(produit.Quantite_MS)
            End If
        Next

        If msTotale <> 0 Then
            ' Converts the category share to a percentage, for example 5 of 20 total gives 25.
            ' With a zero total it stays as a raw sum, which is 0.
            msConc = msConc / msTotale * 100
        End If


        ' Second pass computes each product's two fractions and weights them by its dry matter
        ' quantity.
        For Each produit As ProduitCalcul In donneesEnCours.ListeProduitCumulee

            codeProduit = produit.Code_produit
            ' Reads this product's own value for each code from the ration-wide list. A missing
            ' entry gives Nothing, which Val turns into 0.
            value = Val((From nutr In ListeNutrimentsEnCours Where nutr.Code_nutriment = 1 AndAlso nutr.Code_produit = codeProduit Select nutr.Valeur).SingleOrDefault)
            nutrimentValue = Val((From nutr In ListeNutrimentsEnCours Where nutr.Code_nutriment = 73 AndAlso nutr.Code_produit = codeProduit Select nutr.ValeurMS).SingleOrDefault)
            nutrimentValueMS = Val((From nutr In ListeNutrimentsEnCours Where nutr.Code_nutriment = 81 AndAlso nutr.Code_produit = codeProduit Select nutr.ValeurMS).SingleOrDefault)
            nutrimentValueMS2 = Val((From nutr In ListeNutrimentsEnCours Where nutr.Code_nutriment = 82 AndAlso nutr.Code_produit = codeProduit Select nutr.ValeurMS).SingleOrDefault)

            If Not IsNothing(produit.Quantite_MS) Then
                ' The arguments are passed by position into CalculeMpc's ms, MAT, MPR and MPI
                ' parameters. Code 1 goes in as ms, and codes 73, 81 and 82 follow in that order.
                CalculeMpc(produit.ProduitX, value, nutrimentValue, nutrimentValueMS, nutrimentValueMS2, msTotale, pdvElev, msConc, mmpc1, mmpc2)
            End If

            ' When Quantite_MS is Nothing the call above is skipped, so mmpc1 and mmpc2 still hold
            ' the previous product's results.
            If Not msTotale = 0 Then
                mpcMatConc += mmpc1 * Val(produit.Quantite_MS)
                mpcMatFourr += mmpc2 * Val(produit.Quantite_MS)
            End If

        Next

        'Ajoute les nutriments MPC
        mpi.Valeur = If(msTotale <> 0, mpcMatConc / msTotale, 0.0F)
        ' Both results are dry-matter weighted means. For example, fractions 40 and 20 on 10 and
        ' 30 kg give (400 + 600) / 40 = 25.
        pconc.Valeur = If(msTotale <> 0, mpcMatFourr / msTotale, 0.0F)

        'Ajoute les nutriments MPC totaux
        If Not IsNothing(mpcTotalConc) Then
            ' The complete-list entries get the same value in both Valeur and ValeurAffichage.
            mpcTotalConc.Valeur = mpi.Valeur
            mpcTotalConc.ValeurAffichage = mpi.Valeur
        End If
        If Not IsNothing(mpcTotalFourr) Then
            mpcTotalFourr.Valeur = pconc.Valeur
            mpcTotalFourr.ValeurAffichage = pconc.Valeur
        End If

    End Sub

    ''' <summary>
    ''' Splits MAT into two fractions mpc1 and mpc2 using the ratio CR = MPR / MAT × 100, an intake
    ''' term MSTI / PV × 100 and pconc. The coefficients depend on the product category. In every
    ''' equation branch mpc1 + mpc2 equals MAT.
    ''' </summary>
    Public Sub CalculeMpc(ByVal prod As Produit, _
                          ByVal ms As Single, _
                          ByVal MAT As Single, _
                          ByVal MPR As Single, _
                          ByVal MPI As Single, _
                          ByVal MSTI As Single, _
                          ByVal PV As Single, _
                          ByVal pconc As Single, _
                          ByRef mpc1 As Single, _
                          ByRef mpc2 As Single)

        Dim CR As Single
        Dim beta As Single
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        ' Both MAT and PV are divisors below. If either is zero, MPR and MPI are returned
        ' unchanged.
        If MAT <> 0 And PV <> 0 Then

            Select Case prod.Code_categorie
                Case 3 'Amidonnes - Equations Sauvant 2011
                    CR = (MPR / MAT * 100)
                    ' Categories 3 and 5 use a slope of -3 up to CR 77 and -2 above it.
                    If CR <= 77 Then
                        beta = -3
                    Else
                        beta = -2
                    End If
                    mpc1 = MAT * (CR + beta * (3.362 + 0.479 * MSTI / PV * 100 - 0.007 * pconc - 4.618)) / 100
                    mpc2 = MAT * (100 - (CR + beta * (3.362 + 0.479 * MSTI / PV * 100 - 0.007 * pconc - 4.618))) / 100
                Case 4
                    CR = (MPR / MAT * 100)
                    ' Worked example: MAT 100, MPR 60, MSTI 20, PV 600. The intake term is 3.333,
                    ' so 3.054 + 2.047 - 4.98 = 0.121, and ×1.5 gives 0.181. That makes mpc1 =
                    ' 59.82 and mpc2 = 40.18.
                    mpc1 = (MAT * (CR - 1.5 * (3.054 + 0.614 * MSTI / PV * 100 - 4.98)) / 100) 'le 20/03/2009 coefficient changé 2 à 1,5
                    mpc2 = MAT * (100 - (CR - 1.5 * (3.054 + 0.614 * MSTI / PV * 100 - 4.98))) / 100
                Case 5
                    CR = (MPR / MAT * 100)
                    ' For category 5 the ms argument chooses the equation: 80 or more uses the
                    ' category 3 form, anything lower uses the category 4 form.
                    If ms >= 80 Then
                        If CR <= 77 Then
                            beta = -3
                        Else
                            beta = -2
                        End If
                        mpc1 = MAT * (CR + beta * (3.362 + 0.479 * MSTI / PV * 100 - 0.007 * pconc - 4.618)) / 100
                        mpc2 = MAT * (100 - (CR + beta * (3.362 + 0.479 * MSTI / PV * 100 - 0.007 * pconc - 4.618))) / 100
                    Else
                        mpc1 = (MAT * (CR - 1.5 * (3.054 + 0.614 * MSTI / PV * 100 - 4.98)) / 100)
                        mpc2 = MAT * (100 - (CR - 1.5 * (3.054 + 0.614 * MSTI / PV * 100 - 4.98))) / 100
                    End If
                ' Same form as category 4 but with slope 2.8.
                Case 10
                    CR = (MPR / MAT * 100)
                    mpc1 = (MAT * (CR - 2.8 * (3.054 + 0.614 * MSTI / PV * 100 - 4.98)) / 100)
                    mpc2 = MAT * (100 - (CR - 2.8 * (3.054 + 0.614 * MSTI / PV * 100 - 4.98))) / 100
                Case Else 'Reste - Equations Sauvant 2011
                    CR = (MPR / MAT * 100)
                    ' Slope by CR band, upper bounds inclusive. For example, CR 65 falls in the
                    ' 60–70 band and gets -2.4. Above 90 the slope is 0, so mpc1 equals MPR.
                    If CR <= 20 Then
                        beta = -1
                    ElseIf CR <= 30 Then
                        beta = -2.2
                    ElseIf CR <= 40 Then
                        beta = -2.6
                    ElseIf CR <= 50 Then
                        beta = -3
                    ElseIf CR <= 60 Then
                        beta = -3.2
                    ElseIf CR <= 70 Then
                        beta = -2.4
                    ElseIf CR <= 80 Then
                        beta = -1.7
                    ElseIf CR <= 90 Then
                        beta = -1.2
                    Else
                        beta = 0
                    End If
                    mpc1 = (MAT * (CR + beta * (2.904 + 1.375 * MSTI / PV * 100 - 0.02 * pconc - 6.51)) / 100)
                    mpc2 = (MAT * (100 - (CR + beta * (2.904 + 1.375 * MSTI / PV * 100 - 0.02 * pconc - 6.51))) / 100)
            End Select
        Else
            mpc1 = MPR
            mpc2 = MPI
        End If

    End Sub

    ''' <summary>
    ''' Computes the current step's indicators, then overwrites the code 151 display values from the
    ''' fresh DNDF result.
    ''' </summary>
    Public Sub CalculeIndicateurs()

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        Dim donnees As dtoIndicateurs = RemplitDtoIndicateurs(EtapeEnCours.Donnees)

        ' Indicators must be computed before the NDF correction, which reads DNDF from
        ' ListeIndicateursCalcul.
        Call EtapeEnCours.Donnees.IndicateurDonneesViewModel.CalculeIndicateurs(donnees)
        CorrigerCalculNDF(EtapeEnCours.Donnees)

    End Sub

    ''' <summary>
    ''' niveau is untyped, so Donnees and Valeur are resolved by late binding at run time.
    ''' </summary>
    Public Sub CalculeIndicateursCI(ByRef niveau)

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        Dim donnees As dtoIndicateurs = RemplitDtoIndicateurs(niveau.Donnees)

        niveau.Donnees.IndicateurDonneesViewModel.CalculeIndicateursCI(donnees)
        ' niveau.Valeur is passed as laitUFL, replacing the default that would be read from the
        ' indicator list.
        CalculeIndicateursEconomiques(niveau.Donnees, niveau.Valeur)
        CorrigerCalculNDF(niveau.Donnees)

    End Sub

    ''' <summary>
    ''' Only acts when the Icownic flag is set. The display value of nutrient 151 becomes DNDF × 100
    ''' in both lists, so 0.45 shows as 45.
    ''' </summary>
    Private Sub CorrigerCalculNDF(ByVal donnees As DonneesCalcul)

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        ' Any exception is caught with no action, so the calling calculation continues.
        Try
            If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
                Dim ndfTotalEtape = donnees.ListeNutrimentsEtapeEnCours.Where(Function(source) source.Code_nutriment = 151).FirstOrDefault()
                If Not IsNothing(ndfTotalEtape) Then
                    ndfTotalEtape.ValeurAffichage = donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.DNDF * 100
                End If

                Dim NDFcomplet = donnees.ListeNutrimentsCompleteEtapeEnCours.Where(Function(source) source.Code_nutriment = 151).FirstOrDefault()
                If Not IsNothing(NDFcomplet) Then
                    NDFcomplet.ValeurAffichage = donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.DNDF * 100
                End If
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Collects ration-wide settings such as actions, criteria, corrections and codes, together
    ''' with one step's data. The indicator calculations all take their inputs from this object.
    ''' </summary>
    Private Function RemplitDtoIndicateurs(ByVal donnees As DonneesCalcul) As dtoIndicateurs

        Dim result As New dtoIndicateurs

        result.SetActionExcelflore(ActionCalculViewModel.ActionExcelflore)
        result.SetActionPlanRationnement(Plan_rationnement)
        result.SetActionProficell(ActionCalculViewModel.ActionProficell)
        result.SetActionSandibpro(ActionCalculViewModel.ActionSandibpro)
        result.SetActionTwinboost(ActionCalculViewModel.ActionTwinboost)
        result.SetActionCarnelite(ActionCalculViewModel.ActionCarnelite)
        result.SetApports(donnees.Apports)
        result.SetBesoins(donnees.Besoins)
        ' The .Value reads on CoefficientHeterogenite, Dispersion_elevee, IdealSystem and the
        ' Code_ fields require each to hold a value when this runs.
        result.SetCoefficientHeterogenite(CoefficientHeterogenite.Value)
        result.SetCorrections(CorrectionViewModel.CorrectionsCalcul)
        result.SetCriteres(CriteresViewModel.criteresProduction)
        result.SetCriteresEconomiques(CriteresViewModel.criteresEconomiques)
        result.SetCriteresElevage(CriteresViewModel.criteresElevage)
        result.SetDonnees(donnees)
        result.SetDispersionElevee(Dispersion_elevee.Value)
        result.SetIdealSystem(CorrectionViewModel.IdealSystem.Value)
        result.SetIsCriteresConduit(CorrectionViewModel.IsCriteresConduites)
        result.SetListeProduitCumulee(donnees.ListeProduitCumulee)
        result.SetNiveau(Code_niveau.Value)
        result.SetNutriments(donnees.ListeNutrimentsEtapeEnCours)
        result.SetPremierePhase(PremierePhase)
        result.SetProduction(Code_production.Value)
        result.SetRace(Code_race.Value)
        result.SetRationBiPhase(RationBiPhase)
        result.SetListeNutrimentsCompleteEtapeEnCours(donnees.ListeNutrimentsCompleteEtapeEnCours)
        result.SetListeNutrimentsEtapeEnCours(donnees.ListeNutrimentsEtapeEnCours)
        result.SetListeNutrimentsRationEnCours(ListeNutrimentsEnCours)
        result.codeAtelier = ProductionX.Code_atelier
        ' When a parent ration exists, its current step's economic indicators and fattening period
        ' data are added as first-phase inputs.
        If Not IsNothing(RationParent) Then
            result.ListeIndicateursEconomiquesPremierePhase = RationParent.EtapeEnCours.Donnees.IndicateursEconomiquesDonneesViewModel.ListeIndicateursEconomiques
            result.CriteresEngraissementPremierePhase = RationParent.PeriodeEngraissementViewModel
        End If

        Return result

    End Function

    ''' <summary>
    ''' Both parameters are optional. Missing data falls back to the current step, and a missing
    ''' laitUFL is taken from that data's computed indicators, so those indicators must already
    ''' exist.
    ''' </summary>
    Public Sub CalculeIndicateursEconomiques(Optional ByVal donnees As DonneesCalcul = Nothing, _
                                                    Optional ByVal laitUFL As Single? = Nothing)

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        If IsNothing(donnees) Then
            donnees = EtapeEnCours.Donnees
        End If

        If IsNothing(laitUFL) Then
            laitUFL = donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.LaitUFL
        End If

        Dim objDto As dtoIndicateursEconomiques = New dtoIndicateursEconomiques()

        objDto.SetActionExcelflore(ActionCalculViewModel.ActionExcelflore)
        objDto.SetActionPlanRationnement(Plan_rationnement)
        objDto.SetActionProficell(ActionCalculViewModel.ActionProficell)
        objDto.SetActionSandibpro(ActionCalculViewModel.ActionSandibpro)
        objDto.SetActionTwinboost(ActionCalculViewModel.ActionTwinboost)
        objDto.SetActionCarnelite(ActionCalculViewModel.ActionCarnelite)
        objDto.SetApports(donnees.Apports)
        ' Unlike the indicator object, this one also receives the atelier code, PrixLitre and the
        ' fattening periods.
        objDto.SetAtelier(ProductionX.Code_atelier)
        objDto.SetBesoins(donnees.Besoins)
        objDto.SetCoefficientHeterogenite(CoefficientHeterogenite.Value)
        objDto.SetCorrections(CorrectionViewModel.CorrectionsCalcul)
        objDto.SetCriteres(CriteresViewModel.criteresProduction)
        objDto.SetCriteresEconomiques(CriteresViewModel.criteresEconomiques)
        objDto.SetCriteresElevage(CriteresViewModel.criteresElevage)
        objDto.SetDispersionElevee(Dispersion_elevee.Value)
        objDto.SetIdealSystem(CorrectionViewModel.IdealSystem.Value)
        objDto.SetIsCriteresConduit(CorrectionViewModel.IsCriteresConduites)
        objDto.SetListeNutrimentsEnCours(ListeNutrimentsEnCours)
        objDto.SetListeProduitCumulee(donnees.ListeProduitCumulee)
        objDto.SetNiveau(Code_niveau.Value)
        objDto.SetNutriments(donnees.ListeNutrimentsEtapeEnCours)
        objDto.SetPremierePhase(PremierePhase)
        objDto.SetPrixLitre(PrixLitre)
        objDto.SetProduction(Code_production.Value)
        objDto.SetRace(Code_race.Value)
        objDto.SetRationBiPhase(RationBiPhase)

        ''------------------ Nouvelle Interface Periode Engraissement ------------------
        objDto.SetListePeriodesEngraissement(PeriodeEngraissementViewModel)

        ' The GMQ and milk values come from the indicator results, so this must follow the
        ' indicator calculation for the same data.
        objDto.SetGMQPermise(donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.GMQPermise)
        objDto.SetGMQPermiseSansAction(donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.GmqPermiseSansAction)
        objDto.SetGMQAgneaux(donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.GMQAgneau)
        objDto.SetGMQCarcasse(donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.GMQCarcasse)
        objDto.SetLaitUFL(laitUFL, _
                          donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.LaitPDIN, _
                          donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.LaitPDIE)

        ' The parent's first-phase economic indicators are passed so a second phase can build on
        ' them.
        If Not IsNothing(RationParent) Then
            objDto.SetListeIndicateursEconomiquesPremierePhase(RationParent.EtapeEnCours.Donnees.IndicateursEconomiquesDonneesViewModel.ListeIndicateursEconomiques)
        End If

        ' After the calculation, the view list is filled from donnees, and the calculation list
        ' from the current step.
        donnees.IndicateursEconomiquesDonneesViewModel.CalculeIndicateursEconomiques(objDto)

        'Remplit la liste d'indicateurs de la vue
        Call RemplitListeIndicateursEconomiques(donnees)

        'Remplit la liste d'indicateurs calcul selon la config paramètréee pour Excel
        Call RemplitListeIndicateursEconomiquesCalcul()

    End Sub

    ''' <summary>
    ''' Builds a fresh input object for the current step and returns only the GpH value, without
    ''' storing any indicator.
    ''' </summary>
    Public Function GetIndicateurGpH() As Single

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Dim dto As dtoIndicateurs = RemplitDtoIndicateurs(EtapeEnCours.Donnees)
        Return EtapeEnCours.Donnees.IndicateurDonneesViewModel.GetGpH(dto)

    End Function

    ''' <summary>
    ''' Same pattern as GetIndicateurGpH, returning only the acidogenic risk value.
    ''' </summary>
    Public Function GetIndicateurRisqueAcidogene() As Single

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Dim dto As dtoIndicateurs = RemplitDtoIndicateurs(EtapeEnCours.Donnees)
        Return EtapeEnCours.Donnees.IndicateurDonneesViewModel.GetRisqueAcidogene(dto)

    End Function

    'Remplit la liste d'indicateurs de la vue
    Public Sub RemplitListeIndicateursCalcul()

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' Passes every calculation step, so the list covers all steps rather than only the current
        ' one.
        IndicateurViewModel.RemplitListeIndicateursCalcul(ListeEtapesCalcul, RationBiPhase, PrixLitre, CorrectionViewModel)

    End Sub

    'Remplit la liste d'indicateurs calcul selon la config paramètréee pour Excel
    Public Sub RemplitListeIndicateursEconomiquesCalcul()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' Always uses the current step's data.
        IndicateurEconomiqueViewModel.RemplitListeIndicateursEconomiques(EtapeEnCours.Donnees)

    End Sub
#End Region

End Class
