''' <summary>
''' Choice of a concrete production: workshop, then production, breed, level, ration type and
''' phase, each list following the choice above it. While inactive the choice is kept and can't
''' be changed.
''' </summary>
Public Class MenuProductionView
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Private Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _saufGenerique As Boolean

    Public Property Active As Boolean = True
    Public Property ListeAteliers As List(Of Atelier)
    Public Property ListeProductions As List(Of Production)
    Public Property ListeRaces As List(Of Race)
    Public Property ListeNiveaux As List(Of Niveau)
    Public Property ListeTypesRation As List(Of TypeRation)
    Public Property ListePhases As List(Of Phase)
    Public Property RaceChoisie As Race
    Public Property NiveauChoisi As Niveau
    Public Property TypeRationChoisi As TypeRation
    Public Property PhaseChoisie As Phase

    Public Property AtelierChoisi As Atelier
        Get
            Return _atelierChoisi
        End Get
        Set(value As Atelier)
            _atelierChoisi = value
            ListeProductions = If(IsNothing(value), New List(Of Production), ProductionViewModel.GetListeElementsByAtelier(value.Code_atelier))
            ListeRaces = If(IsNothing(value), New List(Of Race), RaceViewModel.GetListeElementsByAtelier(value.Code_atelier))
            ProductionChoisie = Nothing
            OnPropertyChanged("AtelierChoisi")
            OnPropertyChanged("ListeProductions")
            OnPropertyChanged("ListeRaces")
        End Set
    End Property
    Private _atelierChoisi As Atelier

    Public Property ProductionChoisie As Production
        Get
            Return _productionChoisie
        End Get
        Set(value As Production)
            _productionChoisie = value
            If IsNothing(value) Then
                ListeNiveaux = New List(Of Niveau)
                ListeTypesRation = New List(Of TypeRation)
                ListePhases = New List(Of Phase)
            Else
                ListeNiveaux = NiveauViewModel.GetListeElementsByProduction(value.Code_production, _saufGenerique)
                ListeTypesRation = TypeRationViewModel.GetListeElementsByProduction(value.Code_production)
                ListePhases = PhaseViewModel.GetListeElementsByProduction(value.Code_production, _saufGenerique)
            End If
            NiveauChoisi = Nothing
            TypeRationChoisi = Nothing
            PhaseChoisie = Nothing
            For Each nom In {"ProductionChoisie", "ListeNiveaux", "ListeTypesRation", "ListePhases", "NiveauChoisi", "TypeRationChoisi", "PhaseChoisie"}
                OnPropertyChanged(nom)
            Next
        End Set
    End Property
    Private _productionChoisie As Production

    ''' <summary>
    ''' Every workshop in use.
    ''' </summary>
    Public Sub Init()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ListeAteliers = AtelierViewModel.GetListeElementsUtilise()
        OnPropertyChanged("ListeAteliers")
        Actiter()
    End Sub

    ''' <summary>
    ''' The productions of one workshop (the breeder's), with the production given chosen.
    ''' </summary>
    Public Sub InitByAtelier(ByVal codeAtelier As Integer, ByVal saufGenerique As Boolean, ByVal eleveur As Eleveur, ByVal production As Production)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        _saufGenerique = saufGenerique
        ListeAteliers = New List(Of Atelier) From {AtelierViewModel.GetElementByCode(codeAtelier)}
        OnPropertyChanged("ListeAteliers")
        AtelierChoisi = ListeAteliers(0)
        If Not IsNothing(production) Then ProductionChoisie = production
        Actiter()
    End Sub

    ''' <summary>
    ''' A production, breed and level are chosen, and a ration type and phase wherever the
    ''' production has them.
    ''' </summary>
    Public Function EstSelectionValide() As Boolean
        Return Not IsNothing(ProductionChoisie) AndAlso Not IsNothing(RaceChoisie) AndAlso Not IsNothing(NiveauChoisi) _
            AndAlso (Not IsNothing(TypeRationChoisi) OrElse ListeTypesRation.Count = 0) _
            AndAlso (Not IsNothing(PhaseChoisie) OrElse ListePhases.Count = 0)
    End Function

    Public Function GetProductionConcret() As ProductionConcret
        Return New ProductionConcret With {.Production = ProductionChoisie, .Race = RaceChoisie, .Niveau = NiveauChoisi,
                                           .TypeRation = TypeRationChoisi, .Phase = PhaseChoisie}
    End Function

    ''' <summary>
    ''' After the ration's production changed: the lists that follow the production are reloaded
    ''' and the choices below it cleared, the breed included, as on the ration.
    ''' </summary>
    Public Sub ChangerProduction()
        RaceChoisie = Nothing
        OnPropertyChanged("RaceChoisie")
        ProductionChoisie = _productionChoisie
    End Sub

    ''' <summary>
    ''' Lets the choice be changed again.
    ''' </summary>
    Public Sub Actiter()
        Active = True
        OnPropertyChanged("Active")
    End Sub

    Public Sub Desactiver()
        Active = False
        OnPropertyChanged("Active")
    End Sub

    ''' <summary>Codes of the choice; a ration type or phase not chosen reads as 0.</summary>
    Public ReadOnly Property CodeProduction As Integer
        Get
            Return ProductionChoisie.Code_production
        End Get
    End Property

    Public ReadOnly Property CodeRace As Integer
        Get
            Return RaceChoisie.Code_race
        End Get
    End Property

    Public ReadOnly Property CodeNiveau As Integer
        Get
            Return NiveauChoisi.Code_niveau
        End Get
    End Property

    Public ReadOnly Property CodeTypeRation As Integer
        Get
            Return If(IsNothing(TypeRationChoisi), 0, TypeRationChoisi.Code_type_ration)
        End Get
    End Property

    Public ReadOnly Property CodePhase As Integer
        Get
            Return If(IsNothing(PhaseChoisie), 0, PhaseChoisie.Code_phase)
        End Get
    End Property

End Class
