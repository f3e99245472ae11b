' Manages the criteria screen of a farmer's workshop. A production menu is created at
' construction. ChargerCriteres later reads the chosen production from that menu and builds three
' criteria grids (technical, economic and breeding), which it keeps in ListeSubViews. Validation,
' change detection, saving and value copying fan out over that list in the order technical,
' economic, breeding. Change events from any grid, and each validation, are re-raised as
' CriteresEleveurModified so that views bound to this model can refresh. SetPotentiel and
' SetEnvironnement write externally computed results into single criteria of the breeding grid, so
' ChargerCriteres must have run before either is called.
Option Explicit On

#Region " Imports "

Imports System.Data.Linq
Imports System.Deployment.Application

#End Region

Public Class CriteresEleveurViewModel

    Inherits EleveurAtelierBase
#Region "Propriétés"

    ''' <summary>
    ''' Delegate de l'event qui indique que la liste des criteres a été modifié
    ''' </summary>
    ''' <remarks></remarks>
    Public Delegate Sub CriteresEleveurModifiedEventHandler()
    ''' <summary>
    ''' Event de signalement de la modification de la liste des criteres
    ''' De façon à rafraichir les vues qui sont connectés sur les ViewModels de cette classes
    ''' </summary>
    ''' <remarks></remarks>
    Public Event CriteresEleveurModified As CriteresEleveurModifiedEventHandler

    ''' <summary>
    ''' Production menu built in InitSubViewModels. Its Active flag gates ValiderModifications and
    ''' ModificationApportee, and it supplies the ProductionConcret used by ChargerCriteres.
    ''' </summary>
    Private WithEvents _menuProductionView As MenuProductionView
    Public Property MenuProductionView As MenuProductionView
        Get
            Return _menuProductionView
        End Get
        Set(ByVal value As MenuProductionView)
            _menuProductionView = value
        End Set
    End Property

    ''' <summary>
    ''' Becomes True only in ChargerCriteres, once the grids and ListeSubViews exist. CopierValeurs
    ''' relies on it to skip work before that point.
    ''' </summary>
    Dim _productionValide As Boolean = False
    Property ProductionValide As Boolean
        Get
            Return _productionValide
        End Get
        Set(value As Boolean)
            _productionValide = value
            OnPropertyChanged("ProductionValide")
        End Set
    End Property

    Private _SaisieEnvironnementViewModel As SaisieEnvironnementViewModel
    Public Property SaisieEnvironnementViewModel As SaisieEnvironnementViewModel
        Get
            Return _SaisieEnvironnementViewModel
        End Get
        Set(value As SaisieEnvironnementViewModel)
            _SaisieEnvironnementViewModel = value
            OnPropertyChanged("SaisieEnvironnementViewModel")
        End Set
    End Property


    Private _SaisiePotentielViewModel As SaisiePotentielViewModel
    Public Property SaisiePotentielViewModel As SaisiePotentielViewModel
        Get
            Return _SaisiePotentielViewModel
        End Get
        Set(value As SaisiePotentielViewModel)
            _SaisiePotentielViewModel = value
            OnPropertyChanged("SaisiePotentielViewModel")
        End Set
    End Property

    ''' <summary>
    ''' The three grid fields are WithEvents, so reassigning them through their properties in
    ''' ChargerCriteres rebinds the shared change handler to the new grids.
    ''' </summary>
    Private WithEvents _gridCriteresTechniquesVM As GridCriteresEleveurViewModel
    Public Property GridCriteresTechniquesVM As GridCriteresEleveurViewModel
        Get
            Return _gridCriteresTechniquesVM
        End Get
        Set(value As GridCriteresEleveurViewModel)
            _gridCriteresTechniquesVM = value
            OnPropertyChanged("GridCriteresTechniquesVM")
        End Set
    End Property


    Private WithEvents _gridCriteresEconomiquesVM As GridCriteresEleveurViewModel
    Public Property GridCriteresEconomiquesVM As GridCriteresEleveurViewModel
        Get
            Return _gridCriteresEconomiquesVM
        End Get
        Set(value As GridCriteresEleveurViewModel)
            _gridCriteresEconomiquesVM = value
            OnPropertyChanged("GridCriteresEconomiquesVM")
        End Set
    End Property

    Private WithEvents _gridCriteresElevageVM As GridCriteresEleveurViewModel
    Public Property GridCriteresElevageVM As GridCriteresEleveurViewModel
        Get
            Return _gridCriteresElevageVM
        End Get
        Set(value As GridCriteresEleveurViewModel)
            _gridCriteresElevageVM = value
            OnPropertyChanged("GridCriteresElevageVM")
        End Set
    End Property

    ''' <summary>
    ''' Holds the three grids in save order; it stays Nothing until ChargerCriteres runs.
    ''' </summary>
    Dim _listeSubViews As List(Of EleveurAtelierBase)
    Public Property ListeSubViews As List(Of EleveurAtelierBase)
        Get
            Return _listeSubViews
        End Get
        Set(value As List(Of EleveurAtelierBase))
            _listeSubViews = value
        End Set
    End Property

#End Region

    Public Sub New(ByVal eleveurAtelierState As EleveurAtelierState)
        MyBase.New(eleveurAtelierState)

        Me.InitSubViewModels()

    End Sub

    Private Sub InitSubViewModels()

        ' The menu is initialised with the current workshop code and the current farmer from the
        ' shared EleveurAtelierState, so the state must already hold both when this view model is
        ' constructed.
        Me._menuProductionView = New MenuProductionView()
        Me._menuProductionView.InitByAtelier(Me.EleveurAtelierState.AtelierEnCours.Code_atelier, False, Me.EleveurAtelierState.EleveurEnCours, Nothing)

    End Sub


    ''' <summary>
    ''' When the menu is active, each grid's ValiderModifications raises its changed event, and the
    ''' handler below turns it into CriteresEleveurModified. With three grids the event therefore
    ''' fires four times (three from the grids, one here), but only once when the menu is inactive.
    ''' </summary>
    Friend Overrides Sub ValiderModifications()
        If _menuProductionView.Active Then
            For Each obj As EleveurAtelierBase In ListeSubViews
                obj.ValiderModifications()
            Next
        End If

        RaiseEvent CriteresEleveurModified()

    End Sub

    Friend Sub SetPotentiel(ByVal resultat As Integer)
        ' Finds the breeding criterion whose Code_critere is 5. SingleOrDefault throws if more
        ' than one matches, and GridCriteresElevageVM only exists after ChargerCriteres.
        Dim critereTrouve As CritereCommunEleveur = (From crit As CritereCommunEleveur In Me.GridCriteresElevageVM.ListeCriteres Where crit.Code_critere = 5 Select crit).SingleOrDefault

        critereTrouve.Valeur = resultat
    End Sub


    Friend Sub SetEnvironnement(ByVal resultat As Integer, ByVal batiment As Integer, ByVal eau As Integer, ByVal paille As Integer)
        ' Same lookup as SetPotentiel but for Code_critere 4; besides the overall result, this
        ' entry also stores the Batiment, Eau and Paille values.
        Dim critereTrouve As CritereCommunEleveur = (From crit As CritereCommunEleveur In Me.GridCriteresElevageVM.ListeCriteres Where crit.Code_critere = 4 Select crit).SingleOrDefault

        critereTrouve.Valeur = resultat
        critereTrouve.Batiment = batiment
        critereTrouve.Eau = eau
        critereTrouve.Paille = paille
    End Sub

    Friend Overrides Function ModificationApportee() As Boolean
        ' An inactive menu reports no changes, even if grids exist.
        If Not _menuProductionView.Active Then
            Return False
        End If

        Dim modif As Boolean = False

        If Not IsNothing(ListeSubViews) Then
            ' Once one grid reports a change, later grids are not queried. For example, a change
            ' in the technical grid means the economic and breeding grids are never asked.
            For Each subView In ListeSubViews
                If Not modif Then
                    modif = subView.ModificationApportee()
                End If
            Next
        End If

        Return modif

    End Function

    Friend Overrides Function Enregistrer() As Boolean
        Dim _retourEnregistrement As Boolean = True
        ' Saving stops at the first failure: if the economic grid returns False, the breeding
        ' grid's Enregistrer is never called and False is returned.
        For Each subview In Me.ListeSubViews
            If _retourEnregistrement = True Then
                _retourEnregistrement = subview.Enregistrer
            End If
        Next

        Return _retourEnregistrement
    End Function

    Public Sub ChargerCriteres()
        ' Reads the production currently selected in the menu; all three grids are built for this
        ' same production.
        Dim prod As ProductionConcret = Me._menuProductionView.GetProductionConcret

        ' Each grid constructor loads and computes its criteria immediately, so these assignments
        ' replace the previous grids and their lists with fresh ones from the model.
        Me.GridCriteresTechniquesVM = New GridCriteresEleveurViewModel(Me.EleveurAtelierState, TypeCritere.Critere, prod)
        Me.GridCriteresEconomiquesVM = New GridCriteresEleveurViewModel(Me.EleveurAtelierState, TypeCritere.CritereEconomique, prod)
        Me.GridCriteresElevageVM = New GridCriteresEleveurViewModel(Me.EleveurAtelierState, TypeCritere.CritereElevage, prod)

        ' A new list is created rather than the old one cleared, so a caller holding the old list
        ' still sees the old grids.
        Me.ListeSubViews = New List(Of EleveurAtelierBase)
        Me.ListeSubViews.Add(Me.GridCriteresTechniquesVM)
        Me.ListeSubViews.Add(Me.GridCriteresEconomiquesVM)
        Me.ListeSubViews.Add(Me.GridCriteresElevageVM)

        Me.ProductionValide = True
    End Sub

    ''' <summary>
    ''' Single handler for all three grids: any grid's change or validation is forwarded as
    ''' CriteresEleveurModified.
    ''' </summary>
    Private Sub _gridCriteresTechniquesVM_GridCriteresEleveurViewModelChanged() Handles _gridCriteresTechniquesVM.GridCriteresEleveurViewModelChanged, _gridCriteresEconomiquesVM.GridCriteresEleveurViewModelChanged, _gridCriteresElevageVM.GridCriteresEleveurViewModelChanged
        RaiseEvent CriteresEleveurModified()
    End Sub

    Friend Overrides Sub CopierValeurs()
        ' This guard ensures ListeSubViews has already been built by ChargerCriteres.
        If Me.ProductionValide Then
            For Each obj As EleveurAtelierBase In Me.ListeSubViews
                obj.CopierValeurs()
            Next
        End If
    End Sub

End Class
