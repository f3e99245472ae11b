' Loads the lists a Ration needs: calculation steps, mineral and trace-element equations,
' corrections, technical and economic indicators, and the mineral optimisation card. The step list
' comes from EtapeCalculMethodeCalculProductionRepository, keyed by production, calculation method
' and ration type. ChargeListeEtapesCalcul replaces the step list outright, while
' VerifierListeEtapesCalcul reconciles it with a fresh load. Both raise ListeEtapesChanged only
' after they succeed. Most loaders log exceptions and swallow them, so a failed load leaves the
' earlier state in place. ChargerListeCorrectionsCalcul reloads the equations right after the
' corrections.
Imports System.Data.Linq
Imports System.Reflection
Imports System.Windows

Partial Public Class Ration
    Inherits Calcul
    Implements IDisposable

    ''' <summary>
    ''' sombinaison d'étapes à faire apres avoir modifié les correcteurs / criteres
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub VerifierListeEtapesCalcul()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try
            Dim ListeEtapeCalculActualisee As List(Of EtapeCalcul)
            ' When Code_type_ration is Nothing, the repository is queried with type 0.
            ' ChargeListeEtapesCalcul uses the same rule.
            If IsNothing(Code_type_ration) Then
                ListeEtapeCalculActualisee = EtapeCalculMethodeCalculProductionRepository.ChargeListeEtapesCalcul(Code_production, Code_methode_calcul, 0)
            Else
                ListeEtapeCalculActualisee = EtapeCalculMethodeCalculProductionRepository.ChargeListeEtapesCalcul(Code_production, Code_methode_calcul, Code_type_ration)
            End If

            ' The criterion with code 19 is looked up only when IsCriteresConduites is true.
            ' SingleOrDefault throws if more than one criterion matches. The Catch then handles
            ' it, so ListeEtapesCalcul stays unchanged and no event is raised.
            If CorrectionViewModel.IsCriteresConduites Then
                'on enleve l'etape si c'est dans les critere ration
                Dim d_ration As CalculCritere = CriteresViewModel.ListeCalculCritere.Where(Function(crit As CalculCritere) crit.Code_critere = 19).Select(Function(crit) crit).SingleOrDefault
                If Not IsNothing(d_ration) Then
                    ' The step numbered 8.5 is dropped when the criterion value is 2 or
                    ' Plan_rationnement is False. For example, a value of 1 with Plan_rationnement
                    ' True keeps the step.
                    If d_ration.Valeur = 2 Or Not Plan_rationnement Then
                        Dim etape_rationnement As EtapeCalcul = ListeEtapeCalculActualisee.Where(Function(source) source.Numero = 8.5).Select(Function(source) source).SingleOrDefault
                        If Not IsNothing(etape_rationnement) Then ListeEtapeCalculActualisee.Remove(etape_rationnement)
                    End If
                End If
            End If
            'on ajoute les etapes non presentes
            Dim liste_code_etape As List(Of Integer) = ListeEtapesCalcul.Select(Function(et) et.Code_etape_calcul).ToList
            For Each etape As EtapeCalcul In ListeEtapeCalculActualisee
                If Not liste_code_etape.Contains(etape.Code_etape_calcul) Then ListeEtapesCalcul.Add(FunctionsApplication.CloneObjet(etape))
            Next
            'on enleve les etapes en trop
            liste_code_etape = ListeEtapeCalculActualisee.Select(Function(et) et.Code_etape_calcul).ToList
            ' Steps to remove are collected first because removing from ListeEtapesCalcul inside
            ' its own For Each would break the enumeration.
            Dim liste_etape_a_supprimer As New List(Of EtapeCalcul)
            For Each etape_deja_presente In ListeEtapesCalcul
                If Not liste_code_etape.Contains(etape_deja_presente.Code_etape_calcul) Then
                    liste_etape_a_supprimer.Add(etape_deja_presente)
                End If
            Next
            If liste_etape_a_supprimer.Count > 0 Then
                For Each etape As EtapeCalcul In liste_etape_a_supprimer
                    ListeEtapesCalcul.Remove(etape)
                Next
            End If
            'on range avec le numero d'etape
            ListeEtapesCalcul = ListeEtapesCalcul.OrderBy(Function(x) x.Numero).ToList

            RaiseEvent ListeEtapesChanged(Me, New RoutedEventArgs())
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodInfo.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' charge toutes les tapes d'une production
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ChargeListeEtapesCalcul()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try
            If IsNothing(Code_type_ration) Then
                ' The whole list is replaced, so any state held by the previous step objects is
                ' discarded. VerifierListeEtapesCalcul keeps steps that are still present.
                ListeEtapesCalcul = EtapeCalculMethodeCalculProductionRepository.ChargeListeEtapesCalcul(Code_production, Code_methode_calcul, 0)
            Else
                ListeEtapesCalcul = EtapeCalculMethodeCalculProductionRepository.ChargeListeEtapesCalcul(Code_production, Code_methode_calcul, Code_type_ration)
            End If

            RaiseEvent ListeEtapesChanged(Me, New RoutedEventArgs())
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodInfo.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' charge les equations d'une production
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ChargerListeEquations()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try
            ' Mineral equations are filtered by production, phase and nutriment code 31 or 33.
            ' ToList runs the query immediately, so later changes to these codes do not affect the
            ' stored lists.
            EquationsMineraux = (From eq In db.EquationBesoinMineral
                                Where eq.Code_production = Code_production _
                                And eq.Code_phase = Code_phase _
                                And (eq.Code_nutriment = 31 Or eq.Code_nutriment = 33) _
                                Select eq).ToList()

            ' Trace-element equations use the same production and nutriment filter but ignore
            ' Code_phase.
            EquationsOligo = (From eq In db.EquationBesoinOligo
                              Where eq.Code_production = Code_production _
                              And (eq.Code_nutriment = 31 Or eq.Code_nutriment = 33) _
                              Select eq).ToList()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' charge la liste des corrections pour une etape de calcul
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ChargerListeCorrectionsCalcul()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try
            CorrectionViewModel.ChargerListeCorrectionsCalcul()
            ' Equations are reloaded after the corrections, so they follow the current production
            ' and phase each time the corrections are loaded.
            ChargerListeEquations()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod())
        End Try
    End Sub


    Public Sub ChargerListeCorrections()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try
            CorrectionViewModel.ChargerListeCorrections()
            ' Code_option_calcul_mineral is 1 when CristalSystem is set, otherwise 0. If an
            ' exception occurs before this point, it keeps its previous value.
            If CorrectionViewModel.CorrectionsCalcul.CristalSystem Then
                Code_option_calcul_mineral = 1
            Else
                Code_option_calcul_mineral = 0
            End If

        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' charge les indicateurs techniques 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ChargerListeIndicateurs()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        ' The method returns silently when production or race is missing. It has no Try, so
        ' exceptions from the view model reach the caller.
        If IsNothing(Code_production) Or IsNothing(Code_race) Then Return

        IndicateurViewModel.ChargerListeIndicateurs(Code_production, Code_race, Code_calcul, Code_phase)
        ' Only while ChargementCalcul is true, the alternative ration gets its own copy of the
        ' comparison indicators through CloneListe.
        If ChargementCalcul Then
            If Not IsNothing(RationAlternative) Then
                RationAlternative.IndicateurViewModel.ListeIndicateurComparaison = FunctionsApplication.CloneListe(IndicateurViewModel.ListeIndicateurComparaison)
            End If
        End If
    End Sub

    ''' <summary>
    ''' charge les indicateurs economiques
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ChargerListeIndicateursEconomiques()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        If IsNothing(Code_production) Then Return
        ' typeR is 0 for a single-phase ration, 1 for the first phase of a two-phase ration, and 2
        ' for its second phase. RationBiPhase True with PremierePhase False gives 2.
        Dim typeR As Integer
        If Not RationBiPhase Then
            typeR = 0
        Else
            If PremierePhase Then
                typeR = 1
            Else
                typeR = 2
            End If
        End If
        IndicateurEconomiqueViewModel.ChargerListeIndicateursEconomiques(typeR, Code_production, Code_calcul, PeriodeEngraissementViewModel, RationBiPhase)

    End Sub

    ''' <summary>
    ''' si activé, charge la carte d'optimisation mineraux si elle existe en base pour le calcul et la rend active
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ChargerCDCOptimisation()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try
            ' When ChargementCalcul is false, CdcEnCours is left untouched.
            If ChargementCalcul Then
                CdcEnCours = New EvremexCDC
                If ModuleRegionalViewModel.EstGestionMineralCarteOptimisationParRationActive Then
                    ' The new card is kept only if ChargerFromBase returns True. It is set to
                    ' Nothing when loading fails, when the regional option is off, or when an
                    ' exception occurs.
                    If Not CdcEnCours.ChargerFromBase(Me) Then CdcEnCours = Nothing
                Else
                    CdcEnCours = Nothing
                End If
            End If
        Catch ex As Exception
            CdcEnCours = Nothing
            Logger.ErrorWithoutMessage(ex, MethodInfo.GetCurrentMethod())
        End Try
    End Sub
End Class
