' Code-behind for a criteria user control that takes its view model from the DataContext and
' passes child-control and view-model events outward as its own events. The DataContext must be
' set before ChargerListeCriteres or ProductionConcreteValide run, since both use _viewModel.
Imports System.Windows

Public Class CriteresEleveur

    Public Event EleveurAtelierModified()

    Private WithEvents _viewModel As CriteresEleveurViewModel = Nothing

    Public Sub New()
        InitializeComponent()
        GestionApplication.TraduireForm(Me)
    End Sub

    Private Sub CriteresEleveurDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' This is the only place _viewModel is set, and assigning the WithEvents field attaches
        ' the CriteresEleveurModified handler below.
        _viewModel = Me.DataContext
    End Sub

    ''' <summary>Charge la liste des critères, suite à initialisation</summary>
    Public Sub ChargerListeCriteres()
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        ' Reinitialises the production menu from the view model's current atelier code and current
        ' eleveur.
        _viewModel.MenuProductionView.InitByAtelier(_viewModel.EleveurAtelierState.AtelierEnCours.Code_atelier, False, _viewModel.EleveurAtelierState.EleveurEnCours, Nothing)
        Me.tabcrtlCriteres.Visibility = Windows.Visibility.Collapsed
    End Sub

    Public Event ProductionConcreteChosi()

    Public Sub ProductionConcreteValide() Handles ucChoixCriteresEleveur.ProduitConcreteValide
        ' Criteria are reloaded before the event is raised, so its handlers see the refreshed
        ' data.
        _viewModel.ChargerCriteres()
        RaiseEvent ProductionConcreteChosi()

    End Sub

    Public Event SaisieEnvironnementCalled()
    Public Event SaisiePotentielCalled()

    Private Sub ucGridCriteresElevage_SaisieEnvironnementCalled() Handles ucGridCriteresElevage.SaisieEnvironnementCalled
        RaiseEvent SaisieEnvironnementCalled()
    End Sub

    Private Sub ucGridCriteresElevage_SaisiePotentielCalled() Handles ucGridCriteresElevage.SaisiePotentielCalled
        RaiseEvent SaisiePotentielCalled()
    End Sub

    ''' <summary>
    ''' Passes view-model changes on to the parent under a different event name.
    ''' </summary>
    Private Sub _viewModelChanged() Handles _viewModel.CriteresEleveurModified
        RaiseEvent EleveurAtelierModified()
    End Sub

End Class
