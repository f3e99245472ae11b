' Loads the criteria of one type (general, economic or rearing) for a concrete production and
' fills them with reference values, optional national values and the breeder's saved answers. It
' also derives computed criteria, checks bounds, detects unsaved edits and saves. ChargerCriteres
' must run first: it picks the repositories used later by Enregistrer and fills both the editable
' list and the cloned snapshot. ModificationApportee compares those two lists, and a successful
' Enregistrer takes a new snapshot.
Option Explicit On
Option Strict On

Imports LansaTro.Declarations

Public Class ListeCriteresEleveurModel

    ''' <summary>
    ''' These repositories are set by InitRepository from TypeCritere and stay Nothing until
    ''' ChargerCriteres has run.
    ''' </summary>
    Private _eleveurRepository As CritereCommunProductionEleveurRepository
    Private _critereRepository As CritereCommunRepository
    Private _referenceRepository As CritereCommunReferenceRepository
    ''' <summary>
    ''' Only the economic criterion type assigns this repository, so national values are loaded only
    ''' for that type.
    ''' </summary>
    Private _nationalRepository As CritereCommunNational
    ''' <summary>
    ''' Snapshot of the values as last loaded or saved, held as clones so that edits made through
    ''' ListeCriteresEnCours can be told apart from it.
    ''' </summary>
    Private ListeCriteresSource As List(Of CritereCommunEleveur) = New List(Of CritereCommunEleveur)


    ''' <summary>
    ''' Liste des critères actuellement proposés à la saisie
    ''' </summary>
    Public Property ListeCriteresEnCours As List(Of CritereCommunEleveur) = New List(Of CritereCommunEleveur)

    Public Property ProductionConcret As ProductionConcret


    Public Property EleveurAtelierState As EleveurAtelierState

    Public Property TypeCritere As TypeCritere

    ''' <summary>
    ''' Only stores the context; nothing is loaded until ChargerCriteres is called.
    ''' </summary>
    Public Sub New(ByVal typeCritere As TypeCritere, ByVal eleveurAtelierState As EleveurAtelierState, ByVal productionConcret As ProductionConcret)
        ListeCriteresSource = New List(Of CritereCommunEleveur)
        Me.TypeCritere = typeCritere
        Me.EleveurAtelierState = eleveurAtelierState
        Me.ProductionConcret = productionConcret
    End Sub

    ''' <summary>
    ''' Initilisation des repository permettant de charger la liste des critères
    ''' </summary>
    Private Sub InitRepository()

        ' Any TypeCritere value not listed here leaves the repositories unassigned, so the first
        ' repository call in ChargerCriteres fails and is caught there.
        Select Case TypeCritere
            Case Declarations.TypeCritere.Critere
                _eleveurRepository = New CritereProductionEleveurRepository
                _critereRepository = New CritereProductionRepository
                _referenceRepository = New CritereProductionReferenceRepository

            Case Declarations.TypeCritere.CritereEconomique
                _eleveurRepository = New CritereEconomiqueProductionEleveurRepository()
                _critereRepository = New CritereEconomiqueProductionRepository
                _referenceRepository = New CritereEconomiqueProductionReferenceRepository
                _nationalRepository = New CritereEconomiqueProductionNationalRepository

            Case Declarations.TypeCritere.CritereElevage
                _eleveurRepository = New CritereElevageProductionEleveurRepository()
                _critereRepository = New CritereElevageProductionRepository
                _referenceRepository = New CritereElevageProductionReferenceRepository

        End Select

    End Sub

    ''' <summary>
    ''' Charge les critères de résultats pour la production Concret
    ''' </summary>
    Public Function ChargerCriteres() As List(Of CritereCommunEleveur)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        InitRepository()

        Try

            ' The criteria list defines which criteria are shown, and reference, national and
            ' breeder values are merged onto these same objects.
            Dim ListeCriteres = _critereRepository.ChargerListeCriteresByProduction(ProductionConcret.Production, ProductionConcret.TypeRation)

            Dim ListeCriteresReferences = _referenceRepository.ChargerListeCriteres(ProductionConcret)
            ' Ascending by criterion code, then descending by race, level, ration type and phase,
            ' so RenvoieCritereReference picks the most specific row among those with the same
            ' code; for example, with rows of criterion 5 for race 0 and race 3, the race 3 row is
            ' used.
            ListeCriteresReferences = ListeCriteresReferences.OrderBy(Function(x) x.Code_critere).ThenByDescending(Function(x) x.Code_race).ThenByDescending(Function(x) x.Code_niveau).ThenByDescending(Function(x) x.Code_type_ration).ThenByDescending(Function(x) x.Code_phase).ToList

            Dim ListeCriteresNational = New List(Of CritereCommunEleveur)
            If Not IsNothing(_nationalRepository) Then
                ListeCriteresNational = _nationalRepository.GetListeCriteres(ProductionConcret)
            End If

            Dim ListeCriteresEleveur_ValeurEnCours = _eleveurRepository.ChargerListeCriteresCommunEleveur(EleveurAtelierState, ProductionConcret)

            ' Both lists are replaced rather than cleared, so any reference held to an earlier
            ' ListeCriteresEnCours no longer tracks this model.
            ListeCriteresEnCours = New List(Of CritereCommunEleveur)
            ListeCriteresSource = New List(Of CritereCommunEleveur)

            For Each Critere As CritereCommunEleveur In ListeCriteres
                Dim CodeCritere = Critere.Code_critere
                Dim CritereReference As CritereCommunEleveur = RenvoieCritereReference(CodeCritere, ListeCriteresReferences)

                If Not IsNothing(CritereReference) Then
                    Critere.Valeur_ref = CritereReference.Valeur_ref
                    Critere.Valeur_min = CritereReference.Valeur_min
                    Critere.Valeur_max = CritereReference.Valeur_max
                End If

                ' For any base country other than 1, the criterion takes the national row's
                ' reference value, after the workshop reference has been applied.
                If CODE_PAYS_BASE <> 1 Then
                    ' No early exit, so if several national rows share the code, the last one
                    ' wins.
                    For Each critereNational In ListeCriteresNational
                        If critereNational.Code_critere = Critere.Code_critere Then
                            Critere.Valeur_ref = critereNational.Valeur_ref
                        End If
                    Next
                End If
                ' The last matching answer wins; a criterion with no saved answer keeps the Valeur
                ' returned by the criteria repository.
                For Each Reponses As CritereCommunEleveur In ListeCriteresEleveur_ValeurEnCours
                    If Reponses.Code_critere = Critere.Code_critere Then
                        Critere.Valeur = Reponses.Valeur
                    End If
                Next
                ListeCriteresEnCours.Add(Critere)
                ' The snapshot takes a copy while the current list keeps the live object, so later
                ' edits change only ListeCriteresEnCours.
                ListeCriteresSource.Add(CType(Critere.Clone, CritereCommunEleveur))
            Next

            Return ListeCriteresEnCours

        Catch ex As Exception

            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            ' Any failure during the load is logged and reported to the caller as Nothing instead
            ' of a partial list.
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Linear search returning the first match, which depends on the order produced by the sort in
    ''' ChargerCriteres; returns Nothing when no reference row exists, leaving the criterion's own
    ''' bounds in place.
    ''' </summary>
    Private Function RenvoieCritereReference(ByVal codeCritere As Integer, ByVal listeReference As List(Of CritereCommunEleveur)) As CritereCommunEleveur

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        For Each CritereValeur As CritereCommunEleveur In listeReference
            If CritereValeur.Code_critere = codeCritere Then
                Return CritereValeur
            End If
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Matches snapshot and current criteria by code, in a nested loop. A changed value counts only
    ''' when the current criterion is enabled, so edits to disabled criteria never make this return
    ''' True. Criteria present in only one list are ignored.
    ''' </summary>
    Public Function ModificationApportee() As Boolean

        For Each Critere As CritereCommunEleveur In ListeCriteresSource
            For Each CritereEnCours As CritereCommunEleveur In ListeCriteresEnCours
                If Critere.Code_critere = CritereEnCours.Code_critere Then
                    If Not IsEquals(CritereEnCours.Valeur, Critere.Valeur) Then
                        If CritereEnCours.IsEnabled Then
                            Return True
                        End If
                    End If
                End If
            Next
        Next

        Return False

    End Function

    ''' <summary>
    ''' Uses the repository chosen by the last ChargerCriteres. When saving fails the old snapshot
    ''' is kept, so ModificationApportee still reports the pending edits.
    ''' </summary>
    Friend Function Enregistrer() As Boolean

        Dim resultat = _eleveurRepository.SauvegarderListeCriteresCommunEleveur(EleveurAtelierState, ProductionConcret, ListeCriteresEnCours)

        If resultat Then
            ListeCriteresSource = CloneListe(ListeCriteresEnCours)
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Copier les valeurs selon l'énoncé
    ''' </summary>
    Friend Function CopierValeurs() As Boolean

        ' The return value is always True. An exception from one criterion is logged and stops the
        ' remaining criteria from being copied.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try
            For Each critere As CritereCommunEleveur In ListeCriteresEnCours
                critere.CopierValeurs()
            Next
        Catch ex As Exception
            EcritLog(ex.Message)
            EnvoieLog(True, False)
        End Try

        Return True

    End Function

    ''' <summary>
    ''' The general criterion type has no derived criterion, so nothing is computed for it.
    ''' </summary>
    Friend Sub CalculerCriteres()
        Select Case TypeCritere
            Case Declarations.TypeCritere.Critere

            Case Declarations.TypeCritere.CritereEconomique
                CalculCritereEconomique()

            Case Declarations.TypeCritere.CritereElevage
                CalculCritereElevage()

        End Select

    End Sub

    ''' <summary>
    ''' Sets criterion 4 to the product of criteria 2 and 3, for both the entered value and the
    ''' reference value. SingleOrDefault throws if a code appears twice, and criteria 2 and 3 must
    ''' be present whenever 4 is.
    ''' </summary>
    Sub CalculCritereEconomique()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim critere_prix_kilo = (From element1 As CritereCommunEleveur In ListeCriteresEnCours
                               Where element1.Code_critere = 2
                               Select element1).SingleOrDefault

        Dim critere_gain_moyen_jour = (From element1 As CritereCommunEleveur In ListeCriteresEnCours
                               Where element1.Code_critere = 3
                               Select element1).SingleOrDefault

        Dim critere_cout_aliment_animal = (From element1 As CritereCommunEleveur In ListeCriteresEnCours
                               Where element1.Code_critere = 4
                               Select element1).SingleOrDefault

        If Not IsNothing(critere_cout_aliment_animal) Then
            critere_cout_aliment_animal.Valeur = RenvoieValeurPrixAnimal(critere_prix_kilo.Valeur, critere_gain_moyen_jour.Valeur)
            critere_cout_aliment_animal.Valeur_ref = RenvoieValeurPrixAnimal(critere_prix_kilo.Valeur_ref, critere_gain_moyen_jour.Valeur_ref)
        End If

    End Sub

    ''' <summary>
    ''' Sets criterion 10 from criteria 2 (temperature) and 9 (humidity) through RenvoieValeurTHI,
    ''' rounded by Arrondi, for both the entered and the reference values. Criteria 2 and 9 must be
    ''' present whenever 10 is.
    ''' </summary>
    Sub CalculCritereElevage()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim critere_temperature = (From element1 As CritereCommunEleveur In ListeCriteresEnCours
                             Where element1.Code_critere = 2
                             Select element1).SingleOrDefault

        Dim critere_humidite = (From element1 As CritereCommunEleveur In ListeCriteresEnCours
                               Where element1.Code_critere = 9
                               Select element1).SingleOrDefault

        Dim critere_Etablissement_lactation = (From element1 As CritereCommunEleveur In ListeCriteresEnCours
                               Where element1.Code_critere = 10
                               Select element1).SingleOrDefault

        If Not IsNothing(critere_Etablissement_lactation) Then
            critere_Etablissement_lactation.Valeur = CType(Arrondi(RenvoieValeurTHI(critere_temperature.Valeur, critere_humidite.Valeur)), Nullable(Of Single))
            critere_Etablissement_lactation.Valeur_ref = CType(Arrondi(RenvoieValeurTHI(critere_temperature.Valeur_ref, critere_humidite.Valeur_ref)), Nullable(Of Single))
        End If

    End Sub

    ''' <summary>
    ''' Returns Nothing when either input has no value; otherwise the product is passed to Arrondi,
    ''' for example 2.5 and 1.2 give Arrondi(3).
    ''' </summary>
    Public Shared Function RenvoieValeurPrixAnimal(valPoids As Nullable(Of Single), valPrix As Nullable(Of Single)) As Nullable(Of Single)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If IsNothing(valPoids) Or IsNothing(valPrix) Then
            Return Nothing
        Else

            Return CType(Arrondi(CType(valPoids * valPrix, Single)), Single)
        End If

    End Function

    ''' <summary>
    ''' Returns the fixed value 64 when the temperature is below 22 or when an exception is caught.
    ''' Otherwise it applies the formula below; for example, a temperature of 25 and a humidity of
    ''' 60 give 45 + 32 − 0.22 × 19 = 72.82.
    ''' </summary>
    Public Shared Function RenvoieValeurTHI(valTemperature As Nullable(Of Single), valHumidite As Nullable(Of Single)) As Single

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        '-Indice humidex= 1,8 t° +32 - (0,55 - 0,0055 x humidité relative) * (1,8 t° - 26)

        Try
            valTemperature = CType(Val(valTemperature), Single)
            valHumidite = CType(Val(valHumidite), Single)

            If valTemperature < 22 Then
                Return 64
            End If

            Return CType(1.8 * CType(valTemperature, Double) + 32 - (0.55 - 0.0055 * CType(valHumidite, Double)) * (1.8 * CType(valTemperature, Double) - 26), Single)

        Catch ex As Exception
            EcritLog(ex.Message)
            EnvoieLog(True, False)
        End Try

        Return 64


    End Function

    ''' <summary>
    ''' Stops at the first criterion that fails CritereValide, and an empty list counts as valid.
    ''' </summary>
    Friend Function ValiderBornes() As Boolean

        '' Si un critère est vide on sort, le message d'erreur est afficher automatiquement
        For Each Critere As CritereCommunEleveur In ListeCriteresEnCours
            If Not Critere.CritereValide() Then
                Return False
            End If
        Next

        Return True
    End Function
End Class
