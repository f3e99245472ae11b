' Sets up and maintains two secondary rations hung off a parent Ration: a second-phase
' end-of-fattening ration and an alternative ration. InitRationFinEngraissement and
' InitRationAlternative choose a creation or rebuild path and call InitRationSupplementaire. That
' method copies the parent's settings onto Me, clones its view models and links the two objects
' through RationParent and the parent's RationFinEngraissement or RationAlternative. The two
' ...Sauvegarde methods push the parent's state, in the opposite direction, onto a secondary
' ration that is already attached. ChargementCalcul on the receiving ration decides whether its
' steps and products are reloaded.
Imports System.Windows
Imports System.Reflection
Imports System.Windows.Controls

Partial Public Class Ration
    Inherits Calcul

#Region "Properties"

#End Region

#Region "Methodes"


    ''' <summary>
    ''' Brings every copy of one product up to date after its settings change. It covers both the
    ''' per-step and the cumulated product lists of every calculation step, then renames the
    ''' matching entries in ListeProduitCalculInfo. Products whose Code_produit differs are left
    ''' untouched.
    ''' </summary>
    Public Sub RafraichitListeProduits(ByVal codeProduit As Integer, ByVal codeIngestibilite As Integer, ByVal prix_ms As Nullable(Of Boolean), ByVal prix_kg As Nullable(Of Single), ByVal nom As String)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        For Each etape In Me.ListeEtapesCalcul

            For Each produit In etape.Donnees.ListeProduitCalcul
                If codeProduit = produit.Code_produit Then
                    produit.ProduitCalculInfoX.Code_ingestibilite = codeIngestibilite
                    ' The same lookup runs once per matching product. SingleOrDefault gives
                    ' Nothing when no Ingestibilite row has this code, and throws if more than one
                    ' has it.
                    produit.ProduitCalculInfoX.IngestibiliteX = (From ing In db.Ingestibilite Where ing.Code_ingestibilite = codeIngestibilite).SingleOrDefault()
                    produit.ProduitCalculInfoX.Prix_ms = prix_ms
                    produit.ProduitCalculInfoX.Prix_kg = prix_kg
                End If
            Next

            ' The cumulated list holds its own ProduitCalcul objects, so it gets the same four
            ' assignments; otherwise the two lists would disagree for this step.
            For Each produit In etape.Donnees.ListeProduitCumulee
                If codeProduit = produit.Code_produit Then
                    produit.ProduitCalculInfoX.Code_ingestibilite = codeIngestibilite
                    produit.ProduitCalculInfoX.IngestibiliteX = (From ing In db.Ingestibilite Where ing.Code_ingestibilite = codeIngestibilite).SingleOrDefault()
                    produit.ProduitCalculInfoX.Prix_ms = prix_ms
                    produit.ProduitCalculInfoX.Prix_kg = prix_kg
                End If
            Next

        Next

        ' Only the name is updated here. Prices and ingestibility live on the per-step products
        ' handled above.
        For Each infoProduit In Me.ListeProduitCalculInfo
            If codeProduit = infoProduit.Code_produit Then
                infoProduit.Nom_produit = nom
            End If
        Next

    End Sub

    ''' <summary>
    ''' Has no condition: it logs the call and returns True every time.
    ''' </summary>
    Public Function AffichagePlanRationnement() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Return True

    End Function

    ''' <summary>
    ''' Fills Me as a secondary ration of newCalcul. finEngraissement selects the end-of-fattening
    ''' ration rather than the alternative one. creation = False rebuilds Me from the parent's full
    ''' state. creation = True only links Me to the parent and needs Me.ListeEtapesCalcul to be
    ''' filled already.
    ''' </summary>
    Public Sub InitRationSupplementaire(ByVal newCalcul As Ration, ByVal creation As Boolean, ByVal finEngraissement As Boolean)

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        If Not creation Then

            ' View models are cloned so edits on the secondary ration do not alter the parent's
            ' objects. IdealSystem is then reassigned from the parent directly rather than taken
            ' from the clone.
            Me.CorrectionViewModel = CType(newCalcul.CorrectionViewModel.Clone, CorrectionViewModel)
            Me.CorrectionViewModel.IdealSystem = newCalcul.CorrectionViewModel.IdealSystem

            Me.ProductionX = newCalcul.ProductionX
            Me.Code_production = newCalcul.Code_production
            Me.NiveauX = newCalcul.NiveauX
            Me.Code_niveau = newCalcul.Code_niveau

            Me.RaceX = newCalcul.RaceX
            Me.Code_race = newCalcul.Code_race

            Me.OptionCalculX = newCalcul.OptionCalculX

            Me.PrixLitre = newCalcul.PrixLitre
            Me.ModeleX = newCalcul.ModeleX

            ' These two view models go through CloneObjet rather than a Clone method, but the
            ' purpose is the same: Me gets its own copies.
            Me.IndicateurViewModel = CType(CloneObjet(newCalcul.IndicateurViewModel), IndicateursViewModel)

            Me.IndicateurEconomiqueViewModel = CType(CloneObjet(newCalcul.IndicateurEconomiqueViewModel), IndicateursEconomiquesViewModel)

            Me.CriteresViewModel = CType(newCalcul.CriteresViewModel.Clone, CriteresViewModel)
            Me.PeriodeEngraissementViewModel = CType(newCalcul.PeriodeEngraissementViewModel.Clone, PeriodeEngraissementViewModel)

            ' Only the end-of-fattening ration inherits the parent's actions and criteria lists
            ' and is marked bi-phase. The alternative ration keeps whatever criteria the clone
            ' above produced.
            If finEngraissement Then
                Me.ActionCalculViewModel = CType(newCalcul.ActionCalculViewModel.Clone, RationActionCalculViewModel)

                Me.CriteresViewModel.ListeCalculCritere = CloneListe(Of CalculCritere)(newCalcul.CriteresViewModel.ListeCalculCritere)

                Me.CriteresViewModel.ListeCalculCritereEconomique = CloneListe(Of CalculCritereEconomique)(newCalcul.CriteresViewModel.ListeCalculCritereEconomique)

                Me.CriteresViewModel.ListeCalculCritereElevage = CloneListe(Of CalculCritereElevage)(newCalcul.CriteresViewModel.ListeCalculCritereElevage)

                Me.Dispersion_elevee = newCalcul.Dispersion_elevee

                Me.RationBiPhase = True
            End If

            ' ChargementCalcul is read on Me, not on newCalcul. When it is False, no steps or
            ' products are loaded here.
            If ChargementCalcul Then
                If finEngraissement Then
                    ' The end-of-fattening ration takes a cloned copy of the parent's steps. The
                    ' alternative ration loads its own steps instead.
                    Me.ListeEtapesCalcul = CloneListe(Of EtapeCalcul)(newCalcul.ListeEtapesCalcul)
                Else
                    Me.ChargeListeEtapesCalcul()
                End If

                Me.InitialiserProduitsCalcul()
                Me.ChargerProduitsCalcul()


                ' The link is set both ways, RationParent on Me and RationFinEngraissement or
                ' RationAlternative on the parent, so either side can reach the other.
                Me.RationParent = newCalcul

                ' PrixLitre was copied from the parent above, and here it is passed through the
                ' cloned indicator view model to get the value used from now on.
                Me.PrixLitre = Me.IndicateurViewModel.GetPrixLitre(Me.PrixLitre)


                If finEngraissement Then
                    Me.EcranPlanRationnement = True
                    newCalcul.RationFinEngraissement = Me
                Else

                    Me.EcranRationAlternative = True
                    newCalcul.RationAlternative = Me

                    ' Criteria are loaded only when the cloned list is missing or empty. This
                    ' keeps any criteria already carried over from the parent.
                    If IsNothing(Me.CriteresViewModel.ListeCalculCritere) OrElse Me.CriteresViewModel.ListeCalculCritere.Count = 0 Then
                        Me.CriteresViewModel.ChargerCriteres(False, Me.PeriodeEngraissementViewModel, Me.CritereTypeRationChoisi, Me.RationBiPhase)

                        Me.CriteresViewModel.ChargerCriteresEconomiques(False, Me.PeriodeEngraissementViewModel)

                        Me.CriteresViewModel.ChargerCriteresElevage(False)

                        Me.ActionCalculViewModel.ChargerActionsSauvegardees(Me.Code_calcul)

                    End If
                    ' A second check: actions are loaded when the list is still Nothing, even if
                    ' the criteria block above did not run. InitValeursActionCalcul then runs
                    ' either way.
                    If IsNothing(Me.ActionCalculViewModel.ListeActionCalcul) Then
                        Me.ActionCalculViewModel.ChargerActionsSauvegardees(Me.Code_calcul)
                    End If
                    Me.ActionCalculViewModel.InitValeursActionCalcul()

                End If

                Me.ChargerListeCorrectionsCalcul()

            Else

                If finEngraissement Then
                    Me.ChargerListeNutrimentsRationFinEngraissement()
                End If

            End If
            ' For each parent step, the step in Me with the same Code_etape_calcul first gets a
            ' fresh IndicateursEconomiques. That fresh object is kept when the parent step has no
            ' economic indicators; otherwise it is replaced by the parent's list itself. Parent
            ' steps with no match in Me are skipped.
            If finEngraissement Then

                For Each etape In newCalcul.ListeEtapesCalcul
                    Dim etapePhase2 = (From et As EtapeCalcul In Me.ListeEtapesCalcul
                         Where et.Code_etape_calcul = etape.Code_etape_calcul).SingleOrDefault()

                    If Not IsNothing(etapePhase2) Then etapePhase2.Donnees.IndicateursEconomiquesDonneesViewModel.ListeIndicateursEconomiquesPremierePhase = New IndicateursEconomiques()

                    If Not IsNothing(etapePhase2) AndAlso Not IsNothing(etapePhase2.Donnees.IndicateursEconomiquesDonneesViewModel.ListeIndicateursEconomiquesPremierePhase) AndAlso
                        Not IsNothing(etape.Donnees.IndicateursEconomiquesDonneesViewModel.ListeIndicateursEconomiques) Then
                        etapePhase2.Donnees.IndicateursEconomiquesDonneesViewModel.ListeIndicateursEconomiquesPremierePhase = etape.Donnees.IndicateursEconomiquesDonneesViewModel.ListeIndicateursEconomiques
                    End If
                Next
            End If

        Else
            ' A new secondary ration does not take over an identifier: Code_calcul is set to 0
            ' rather than copied from the parent.
            Me.Code_calcul = 0


            Me.RationParent = newCalcul

            If finEngraissement Then
                ' In this creation path only the end-of-fattening ration is registered on the
                ' parent. The alternative ration just gets its screen flag.
                newCalcul.RationFinEngraissement = Me

                Me.EcranPlanRationnement = True

                For Each etape In newCalcul.ListeEtapesCalcul
                    Dim etapePhase2 = (From et As EtapeCalcul In Me.ListeEtapesCalcul
                         Where et.Code_etape_calcul = etape.Code_etape_calcul).SingleOrDefault()

                    If Not IsNothing(etapePhase2) Then etapePhase2.Donnees.IndicateursEconomiquesDonneesViewModel.ListeIndicateursEconomiquesPremierePhase = New IndicateursEconomiques()

                    If Not IsNothing(etapePhase2) AndAlso Not IsNothing(etapePhase2.Donnees.IndicateursEconomiquesDonneesViewModel.ListeIndicateursEconomiquesPremierePhase) AndAlso
                        Not IsNothing(etape.Donnees.IndicateursEconomiquesDonneesViewModel.ListeIndicateursEconomiques) Then
                        etapePhase2.Donnees.IndicateursEconomiquesDonneesViewModel.ListeIndicateursEconomiquesPremierePhase = etape.Donnees.IndicateursEconomiquesDonneesViewModel.ListeIndicateursEconomiques
                    End If
                Next

            Else
                Me.EcranRationAlternative = True
            End If


            ' Numero can hold a fractional value, so the steps numbered 4 and 4.5 are told apart.
            ' Both must exist, because the next lines use their Donnees without a null check.
            Dim etapePhase1 = (From et In Me.ListeEtapesCalcul
                               Where et.Numero = 4
                               Select et).SingleOrDefault()
            Dim etapePhase1Phase2 = (From et In Me.ListeEtapesCalcul
                               Where et.Numero = 4.5
                               Select et).SingleOrDefault()

            ' Step 4 takes cloned copies of step 4.5's products, so editing one step's products
            ' does not change the other's.
            etapePhase1.Donnees.ListeProduitCalcul = CloneListe(Of ProduitCalcul)(etapePhase1Phase2.Donnees.ListeProduitCalcul)
            etapePhase1.Donnees.ListeProduitCumulee = CloneListe(Of ProduitCalcul)(etapePhase1Phase2.Donnees.ListeProduitCumulee)

            Me.ChargerListeCorrectionsCalcul()

        End If

    End Sub

    ''' <summary>
    ''' The rebuild path is chosen when the parent already has an end-of-fattening ration. Otherwise
    ''' Me is created as a new one. Either way, Me then becomes a second-phase ration.
    ''' </summary>
    Public Sub InitRationFinEngraissement(ByVal newCalcul As Ration)

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        If Not IsNothing(newCalcul.RationFinEngraissement) Then
            Me.InitRationSupplementaire(newCalcul, False, True)
        Else
            Me.InitRationSupplementaire(newCalcul, True, True)
        End If


        Me.CorrectionViewModel.MethodeAdditive = True

        Me.PremierePhase = False
        Me.CriteresViewModel.PremierePhase = False

        ' The current step is the one with Code_etape_calcul 5. It is matched on the code, whereas
        ' InitRationAlternative matches on Numero.
        Me.EtapeEnCours = (From et In Me.ListeEtapesCalcul
                           Where et.Code_etape_calcul = 5).SingleOrDefault

        ' Runs last, after PremierePhase has been cleared on both Me and its criteria view model.
        Me.InitialiserCriteres()

    End Sub


    ''' <summary>
    ''' Returns a translated note only when Code_production is 20 and returns "" in every other
    ''' case. For a single-phase ration, period code 2 gives the whole-batch text and any other
    ''' period gives the current-ration text; a missing period gives "". For a bi-phase ration, text
    ''' comes back only when PremierePhase is False.
    ''' </summary>
    Public Function RenvoieTexteBilletBanque() As String
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Dim result As String = ""

        If Me.Code_production = 20 Then
            If Not Me.RationBiPhase Then
                If Not IsNothing(Me.PeriodeEngraissementViewModel) AndAlso
                    Not IsNothing(Me.PeriodeEngraissementViewModel.Donnees) AndAlso
                    Not IsNothing(Me.PeriodeEngraissementViewModel.Donnees.PeriodeChoisi) Then
                    If Me.PeriodeEngraissementViewModel.Donnees.PeriodeChoisi.Code_periode_engraissement = 2 Then
                        result = Traduire("Les calculs économiques sont estimés pour la totalité de la bande et tiennent compte du GMQ bande prédit", False, False, "")
                    Else
                        result = Traduire("Les calculs économiques ne tiennent compte que de la ration en cours", False, False, "")
                    End If
                End If
            Else
                If Me.PremierePhase = False Then
                    result = Traduire("Les trois derniers calculs sont estimés en tenant compte des performances prédites sur la phase1 + phase 2", False, False, "")
                End If
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Same pattern as InitRationFinEngraissement, keyed on the parent's RationAlternative, but it
    ''' leaves the phase flags and criteria alone. It selects the step with Numero 4, which is then
    ''' followed by SingleOrDefault.
    ''' </summary>
    Public Sub InitRationAlternative(ByVal newCalcul As Ration)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        If Not IsNothing(newCalcul.RationAlternative) Then
            Me.InitRationSupplementaire(newCalcul, False, False)
        Else
            Me.InitRationSupplementaire(newCalcul, True, False)
        End If

        Me.CorrectionViewModel.MethodeAdditive = True

        Me.EtapeEnCours = (From et In Me.ListeEtapesCalcul
                           Where et.Numero = 4).SingleOrDefault

    End Sub

    ''' <summary>
    ''' Works in the opposite direction to InitRationSupplementaire: Me is the parent, and its state
    ''' is written onto rationAModifier, which must not be Nothing.
    ''' </summary>
    Private Sub InitRationSupplimentaireSauvegarde(ByVal rationAModifier As Ration, ByVal finEngraissement As Boolean)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())


        rationAModifier.CriteresViewModel = CType(Me.CriteresViewModel.Clone, CriteresViewModel)


        If finEngraissement Then
            rationAModifier.ActionCalculViewModel = CType(Me.ActionCalculViewModel.Clone, RationActionCalculViewModel)

            ' These criteria lists are assigned directly, not run through CloneListe, so here the
            ' parent and rationAModifier hold the same list objects. InitCriteres then runs with
            ' the parent's period view model.
            rationAModifier.CriteresViewModel.ListeCalculCritere = Me.CriteresViewModel.ListeCalculCritere

            rationAModifier.CriteresViewModel.ListeCalculCritereEconomique = Me.CriteresViewModel.ListeCalculCritereEconomique

            rationAModifier.CriteresViewModel.ListeCalculCritereElevage = Me.CriteresViewModel.ListeCalculCritereElevage

            rationAModifier.CriteresViewModel.InitCriteres(Me.PeriodeEngraissementViewModel)

            rationAModifier.RationBiPhase = True
            rationAModifier.PremierePhase = False
            rationAModifier.CriteresViewModel.PremierePhase = False

            ' The period view model is shared as well, not cloned.
            rationAModifier.PeriodeEngraissementViewModel = Me.PeriodeEngraissementViewModel
        End If

        rationAModifier.CorrectionViewModel = CType(Me.CorrectionViewModel.Clone, CorrectionViewModel)

        rationAModifier.CorrectionViewModel.IdealSystem = Me.CorrectionViewModel.IdealSystem

        rationAModifier.ProductionX = Me.ProductionX
        rationAModifier.Code_production = Me.Code_production
        rationAModifier.NiveauX = Me.NiveauX
        rationAModifier.Code_niveau = Me.Code_niveau

        rationAModifier.RaceX = Me.RaceX
        rationAModifier.Code_race = Me.Code_race
        rationAModifier.Dispersion_elevee = Me.Dispersion_elevee

        rationAModifier.OptionCalculX = Me.OptionCalculX
        rationAModifier.PrixLitre = Me.PrixLitre
        rationAModifier.ModeleX = Me.ModeleX

        rationAModifier.IndicateurViewModel = CType(CloneObjet(Me.IndicateurViewModel), IndicateursViewModel)

        rationAModifier.IndicateurEconomiqueViewModel = CType(CloneObjet(Me.IndicateurEconomiqueViewModel), IndicateursEconomiquesViewModel)

        ' Project data and the start-of-application date are copied here but not in
        ' InitRationSupplementaire.
        rationAModifier.Projet_data = Me.Projet_data
        rationAModifier.Date_debut_application = Me.Date_debut_application

        ' ChargementCalcul of rationAModifier, not of Me, decides whether steps and products are
        ' reloaded.
        If rationAModifier.ChargementCalcul Then

            If finEngraissement Then
                rationAModifier.ListeEtapesCalcul = CloneListe(Of EtapeCalcul)(Me.ListeEtapesCalcul)
                rationAModifier.EcranPlanRationnement = True
            Else
                rationAModifier.ChargeListeEtapesCalcul()
                rationAModifier.EcranRationAlternative = True
            End If

            rationAModifier.InitialiserProduitsCalcul()
            rationAModifier.ChargerProduitsCalcul()

            rationAModifier.RationParent = Me

            rationAModifier.PrixLitre = Me.IndicateurViewModel.GetPrixLitre(rationAModifier.PrixLitre)

            If Not finEngraissement Then

                ' This tests the parent's criteria list, but the load is done on rationAModifier
                ' using the parent's period, ration type and bi-phase settings.
                If IsNothing(Me.CriteresViewModel.ListeCalculCritere) Then
                    rationAModifier.CriteresViewModel.ChargerCriteres(False, Me.PeriodeEngraissementViewModel, Me.CritereTypeRationChoisi, Me.RationBiPhase)

                    rationAModifier.CriteresViewModel.ChargerCriteresEconomiques(False, Me.PeriodeEngraissementViewModel)

                    rationAModifier.CriteresViewModel.ChargerCriteresElevage(False)

                    rationAModifier.ActionCalculViewModel.ChargerActionsSauvegardees(rationAModifier.Code_calcul)

                End If
                ' When rationAModifier has no actions, it reuses the parent's list object, found
                ' through the RationParent set a few lines above.
                If IsNothing(rationAModifier.ActionCalculViewModel.ListeActionCalcul) Then
                    If Not IsNothing(rationAModifier.RationParent) Then
                        rationAModifier.ActionCalculViewModel.ListeActionCalcul = rationAModifier.RationParent.ActionCalculViewModel.ListeActionCalcul
                    Else
                        rationAModifier.ActionCalculViewModel.ListeActionCalcul = Nothing
                    End If
                End If
                rationAModifier.ActionCalculViewModel.InitValeursActionCalcul()

            End If

        Else
            If finEngraissement Then
                rationAModifier.ChargerListeNutrimentsRationFinEngraissement()
            End If

        End If


        rationAModifier.CorrectionViewModel.MethodeAdditive = True

        ' The current step is always the one with Numero 4. Its cumulated products are reset to a
        ' cloned copy of its per-step products, so both lists start out the same. A ration with no
        ' step numbered 4 fails on this line.
        rationAModifier.EtapeEnCours = (From et In rationAModifier.ListeEtapesCalcul
                              Where et.Numero = 4).SingleOrDefault

        rationAModifier.EtapeEnCours.Donnees.ListeProduitCumulee = CloneListe(Of ProduitCalcul)(rationAModifier.EtapeEnCours.Donnees.ListeProduitCalcul)

    End Sub

    ''' <summary>
    ''' Expects RationFinEngraissement to be set already. It is passed on as the ration to update.
    ''' </summary>
    Public Sub InitRationFinEngraissementSauveragde()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Me.InitRationSupplimentaireSauvegarde(Me.RationFinEngraissement, True)
    End Sub

    ''' <summary>
    ''' Expects RationAlternative to be set already. It is passed on as the ration to update, with
    ''' the alternative-ration path selected.
    ''' </summary>
    Public Sub InitRationAlternativeSauvegarde()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Me.InitRationSupplimentaireSauvegarde(Me.RationAlternative, False)
    End Sub


#End Region

End Class
