''' <summary>
''' The criteria of a ration: the production, economic and husbandry criteria lines of the
''' calculation (CALCUL_CRITERE...) and the values read from them.
''' </summary>
Public Class CriteresViewModel
    Implements ICloneable

    ''' <summary>Raised when the reference gain (GMQRef) changes.</summary>
    Public Event GMQRefChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)

    Public Property ListeCalculCritere As New List(Of CalculCritere)
    Public Property ListeCalculCritereEconomique As New List(Of CalculCritereEconomique)
    Public Property ListeCalculCritereElevage As New List(Of CalculCritereElevage)
    Public Property criteresProduction As New CriteresProduction
    Public Property criteresEconomiques As New CriteresEconomiques
    Public Property criteresElevage As New CriteresElevage
    Public Property Code_production As Integer
    Public Property PremierePhase As Boolean

    Private _gmqRef As Nullable(Of Single)
    Public Property GMQRef As Nullable(Of Single)
        Get
            Return _gmqRef
        End Get
        Set(value As Nullable(Of Single))
            If Not Nullable.Equals(_gmqRef, value) Then
                _gmqRef = value
                RaiseEvent GMQRefChanged(Me, New RoutedEventArgs)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads the production criteria from the calculation's lines. The fattening periods are
    ''' passed along by the callers; nothing here reads them.
    ''' </summary>
    Public Sub InitCriteres(periodes As PeriodeEngraissementViewModel)
        Me.criteresProduction.source = Me.ListeCalculCritere
        Me.criteresProduction.InitCriteres()
    End Sub

    ''' <summary>Reads the economic criteria from the calculation's lines.</summary>
    Public Sub CalculCritereEconomique()
        Me.criteresEconomiques.source = Me.ListeCalculCritereEconomique
        Me.criteresEconomiques.InitCriteresEconomiques()
    End Sub

    ''' <summary>Reads the husbandry criteria from the calculation's lines.</summary>
    Public Sub CalculCritereElevage()
        Me.criteresElevage.source = Me.ListeCalculCritereElevage
        Me.criteresElevage.InitCriteresElevage()
    End Sub

    Public Function Clone() As Object Implements ICloneable.Clone
        Dim copie = DirectCast(Me.MemberwiseClone(), CriteresViewModel)
        copie.ListeCalculCritere = FunctionsApplication.CloneListe(Of CalculCritere)(Me.ListeCalculCritere)
        copie.ListeCalculCritereEconomique = FunctionsApplication.CloneListe(Of CalculCritereEconomique)(Me.ListeCalculCritereEconomique)
        copie.ListeCalculCritereElevage = FunctionsApplication.CloneListe(Of CalculCritereElevage)(Me.ListeCalculCritereElevage)
        copie.criteresProduction = CType(Me.criteresProduction.Clone(), CriteresProduction)
        Return copie
    End Function
    Public Property Code_eleveur As Integer
    Public Property Code_niveau As Integer?
    Public Property Code_race As Integer?
    Public Property Code_type_ration As Integer?
    Public Property Code_phase As Integer
    Public Property Code_calcul As Integer
    ''' <summary>Set when the step 2 criteria were changed.</summary>
    Public Property Etape2Change As Boolean
    Public Property ListeGMQ As List(Of Integer)

    ''' <summary>
    ''' The production criteria of the calculation: those saved with it (Code_calcul) or, when none
    ''' are saved, the production's criteria for its ration type, valued from the reference values
    ''' of its level, breed and phase. The other arguments are passed on as by InitCriteres.
    ''' </summary>
    Public Sub ChargerCriteres(chargementCalcul As Boolean, periodes As PeriodeEngraissementViewModel, critereTypeRationChoisi As Boolean, rationBiPhase As Boolean)
        Me.ListeCalculCritere = CalculCritereRepository.ChargerListeCriteresCalcul(Me.Code_calcul)
        If Me.ListeCalculCritere.Count = 0 Then Me.ListeCalculCritere = CriteresReference(Me.Code_production, Me.Code_type_ration)
        InitCriteres(periodes)
    End Sub

    ''' <summary>
    ''' The economic criteria saved with the calculation or, when none are, the production's, valued
    ''' from the breeder's values, else the reference values of the level and breed.
    ''' </summary>
    Public Sub ChargerCriteresEconomiques(chargementCalcul As Boolean, periodes As PeriodeEngraissementViewModel)
        Me.ListeCalculCritereEconomique = CalculCritereEconomiqueRepository.ChargerListeCriteresCalcul(Me.Code_calcul)
        If Me.ListeCalculCritereEconomique.Count = 0 Then
            Dim niveau = CInt(Val(Me.Code_niveau)), race = CInt(Val(Me.Code_race))
            Dim references = CritereEconomiqueProductionReferenceRepository.ChargerListeCriteresReferenceByProduction(Me.Code_production, niveau, race)
            For Each cri In CritereEconomiqueProductionRepository.ChargerListeCriteresEconomiquesByProduction(Me.Code_production, False)
                Dim code = cri.Code_critere_economique
                Dim valeur = CritereEconomiqueProductionEleveurRepository.ChargerValeurCritereEleveur(Me.Code_production, niveau, race, Me.Code_eleveur, code)
                If IsNothing(valeur) Then valeur = references.Where(Function(r) r.Code_critere_economique = code).Select(Function(r) r.Valeur_ref).FirstOrDefault
                Me.ListeCalculCritereEconomique.Add(New CalculCritereEconomique With {.Code_calcul = Me.Code_calcul, .Code_critere_economique = code, .CritereEconomiqueX = cri, .Valeur = valeur.GetValueOrDefault})
            Next
        End If
    End Sub

    ''' <summary>
    ''' The husbandry criteria saved with the calculation or, when none are, the production's, valued
    ''' from the breeder's values, else the reference values of the level and breed.
    ''' </summary>
    Public Sub ChargerCriteresElevage(chargementCalcul As Boolean)
        Me.ListeCalculCritereElevage = CalculCritereElevageRepository.ChargerListeCriteresCalcul(Me.Code_calcul)
        If Me.ListeCalculCritereElevage.Count = 0 Then
            Dim niveau = CInt(Val(Me.Code_niveau)), race = CInt(Val(Me.Code_race))
            Dim references = CritereElevageProductionReferenceRepository.ChargerListeCriteresReferenceByProduction(Me.Code_production, niveau, race)
            For Each cri In CritereElevageProductionRepository.ChargerListeCriteresElevageByProduction(Me.Code_production, False)
                Dim code = cri.Code_critere_elevage
                Dim valeur = CritereElevageProductionEleveurRepository.ChargerValeurCritereEleveur(Me.Code_production, niveau, race, Me.Code_eleveur, code)
                If IsNothing(valeur) Then valeur = references.Where(Function(r) r.Code_critere_elevage = code).Select(Function(r) r.Valeur_ref).FirstOrDefault
                Me.ListeCalculCritereElevage.Add(New CalculCritereElevage With {.Code_calcul = Me.Code_calcul, .Code_critere_elevage = code, .CritereElevageX = cri, .Valeur = valeur.GetValueOrDefault})
            Next
        End If
    End Sub

    ''' <summary>The production criteria of a production and ration type, valued from the reference values of the ration's level, breed and phase.</summary>
    Private Function CriteresReference(codeProduction As Integer, codeTypeRation As Integer?) As List(Of CalculCritere)
        Dim references = CritereProductionReferenceRepository.ChargerListeCriteresReferenceByProduction(codeProduction, CInt(Val(codeTypeRation)), CInt(Val(Me.Code_niveau)), CInt(Val(Me.Code_race)), Me.Code_phase)
        Dim liste As New List(Of CalculCritere)
        For Each cri In CritereProductionRepository.ChargerListeCriteresByProductionTypeRation(codeProduction, codeTypeRation, False)
            Dim code = cri.Code_critere
            Dim valeur = references.Where(Function(r) r.Code_critere = code).Select(Function(r) r.Valeur_ref).FirstOrDefault
            liste.Add(New CalculCritere With {.Code_calcul = Me.Code_calcul, .Code_critere = code, .CritereX = cri, .Valeur = valeur.GetValueOrDefault})
        Next
        Return liste
    End Function

    ''' <summary>
    ''' The production criteria the requirements are worked out with: the ration's criteria at the
    ''' level given (a nonzero level stands for the milk yields, see CriteresProduction.InitCriteres)
    ''' and its heterogeneity coefficient; for the mid-lactation calculation (ML) the milk yield is
    ''' read from the criteria of productionACalculer.
    ''' </summary>
    Public Function PreparerCriteresCalculBesoins(ML As Boolean, niveau As Single, ligneCalcul As Boolean, productionACalculer As Integer, coefficientHeterogenite As Single) As CriteresProductionsBuilder
        Dim builder = New CriteresProductionsBuilder().SetSource(Me.ListeCalculCritere).SetNiveau(CInt(niveau)).SetCoefficientHeterogenite(coefficientHeterogenite)
        If ML Then builder.SetCriteresML(CriteresReference(productionACalculer, 0))
        builder.Init()
        Return builder
    End Function

    Public Property ListeCalculCritereInitial As List(Of CalculCritere)
    Public Property ListeCalculCritereEconomiqueInitial As List(Of CalculCritereEconomique)
    Public Property ListeCalculCritereElevageInitial As List(Of CalculCritereElevage)

    ''' <summary>Keeps a copy of the three criteria lists as they stand once the calculation is loaded.</summary>
    Public Sub SauvegarderListesCriteresInitial()
        ListeCalculCritereInitial = FunctionsApplication.CloneListe(Of CalculCritere)(ListeCalculCritere)
        ListeCalculCritereEconomiqueInitial = FunctionsApplication.CloneListe(Of CalculCritereEconomique)(ListeCalculCritereEconomique)
        ListeCalculCritereElevageInitial = FunctionsApplication.CloneListe(Of CalculCritereElevage)(ListeCalculCritereElevage)
    End Sub

    ''' <summary>True when every production, economic and husbandry criterion lies within its bounds (CalculCritereCommun.ValiderCritere); stops at the first that doesn't.</summary>
    Public Function ValiderCriteres() As Boolean
        Return Me.ListeCalculCritere.Cast(Of CalculCritereCommun).Concat(Me.ListeCalculCritereEconomique).Concat(Me.ListeCalculCritereElevage).All(Function(c) c.ValiderCritere())
    End Function
End Class
