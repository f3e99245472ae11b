' Composes the farmer workshop sheet from three sub view models (parameters, criteria and road
' books). All three receive the same EleveurAtelierState and are kept in ListeSubViews in that
' order. Change detection, validation, saving and value copying are forwarded to each of them in
' that order, while SetEnvironnement and SetPotentiel go straight to the criteria view model.
' SetActiveGrid maps a screen state to the sub view model shown in the central area, and Modifier
' and Ajouter act only on that active one.
Option Explicit On

#Region " Imports "

Imports System.Reflection
Imports System.Data.Linq
Imports System.Deployment.Application

#End Region


Public Class EleveurAtelierViewModel
    Inherits EleveurAtelierBase

#Region "Propriétés"

    ''' <summary>
    ''' Propriété binder de la vue principale, elle designe le viewmodel qui est affiché dans la partie centrale de la fiche eleveur
    ''' </summary>
    ''' <remarks></remarks>
    Dim _activeViewModel As EleveurAtelierBase
    ''' <summary>
    ''' Changed only by SetActiveGrid. While it is Nothing, Modifier and Ajouter do nothing.
    ''' </summary>
    Public Property ActiveViewModel As EleveurAtelierBase
        Get
            Return _activeViewModel
        End Get
        Set(value As EleveurAtelierBase)
            _activeViewModel = value
        End Set
    End Property


    Dim _listeParametresViewModel As ListeParametresViewModel
    Public Property ListeParametresViewModel As ListeParametresViewModel
        Get
            Return _listeParametresViewModel
        End Get
        Set(value As ListeParametresViewModel)
            _listeParametresViewModel = value
        End Set
    End Property

    Dim _criteresEleveurViewModel As CriteresEleveurViewModel
    Public Property CriteresEleveurViewModel As CriteresEleveurViewModel
        Get
            Return _criteresEleveurViewModel
        End Get
        Set(value As CriteresEleveurViewModel)
            _criteresEleveurViewModel = value
        End Set
    End Property

    Dim _listeRoadBooksViewModel As ListeRoadBooksViewModel
    Public Property ListeRoadBooksViewModel As ListeRoadBooksViewModel
        Get
            Return _listeRoadBooksViewModel
        End Get
        Set(value As ListeRoadBooksViewModel)
            _listeRoadBooksViewModel = value
        End Set
    End Property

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

#Region "Constructeur"

    Public Sub New(ByVal eleveurAtelierState As EleveurAtelierState)
        MyBase.New(eleveurAtelierState)
        Me.InitSubViewModels()
    End Sub

#End Region

    ''' <summary>
    ''' The sub view models are built in the constructor, so every operation below can assume
    ''' ListeSubViews is populated.
    ''' </summary>
    Private Sub InitSubViewModels()
        Me.ListeParametresViewModel = New ListeParametresViewModel(Me.EleveurAtelierState)
        Me.CriteresEleveurViewModel = New CriteresEleveurViewModel(Me.EleveurAtelierState)
        Me.ListeRoadBooksViewModel = New ListeRoadBooksViewModel(Me.EleveurAtelierState)

        ListeSubViews = New List(Of EleveurAtelierBase)

        ' Insertion order is also the order of saving and change checking.
        ListeSubViews.Add(ListeParametresViewModel)
        ListeSubViews.Add(CriteresEleveurViewModel)
        ListeSubViews.Add(ListeRoadBooksViewModel)

    End Sub

    Friend Overrides Function ModificationApportee() As Boolean

        Dim modif As Boolean = False
        ' Stops querying after the first sub view that reports a change. For example, pending
        ' parameter edits mean the criteria and road book view models are not asked.
        For Each subView In ListeSubViews
            If Not modif Then
                modif = subView.ModificationApportee()
            End If
        Next

        Return modif
    End Function

    Friend Overrides Sub ValiderModifications()
        ' Unlike the query methods, this validates every sub view regardless of the others'
        ' results.
        For Each obj As EleveurAtelierBase In Me.ListeSubViews
            obj.ValiderModifications()
        Next
    End Sub

    Friend Overrides Function Enregistrer() As Boolean
        Dim _retourEnregistrement As Boolean = True
        ' Saving halts at the first failure: if the parameters fail to save, the criteria and road
        ' books are skipped and False is returned.
        For Each subview In Me.ListeSubViews
            If _retourEnregistrement = True Then
                _retourEnregistrement = subview.Enregistrer
            End If
        Next

        Return _retourEnregistrement
    End Function

    Friend Overrides Sub CopierValeurs()
        For Each subView In Me.ListeSubViews
            subView.CopierValeurs()
        Next
    End Sub

    ''' <summary>
    ''' Results reach the criteria grids only through this forwarding, which requires the criteria
    ''' view model's ChargerCriteres to have run.
    ''' </summary>
    Friend Sub SetEnvironnement(ByVal resultat As Integer, ByVal batiment As Integer, ByVal eau As Integer, ByVal paille As Integer)
        Me.CriteresEleveurViewModel.SetEnvironnement(resultat, batiment, eau, paille)
    End Sub

    Friend Sub SetPotentiel(ByVal resultat As Integer)
        Me.CriteresEleveurViewModel.SetPotentiel(resultat)
    End Sub

    Friend Sub SetActiveGrid(ByVal ecran As EtatEcran)
        ' Any screen other than parameters, criteria or ITK clears the active view model.
        Select Case ecran
            Case EtatEcran.ECRAN_PARAMETRAGE
                ActiveViewModel = ListeParametresViewModel
            Case EtatEcran.ECRAN_CRITERES
                ActiveViewModel = CriteresEleveurViewModel
            Case EtatEcran.ECRAN_ITK
                ActiveViewModel = ListeRoadBooksViewModel
            Case Else
                ActiveViewModel = Nothing
        End Select

    End Sub

    Friend Overrides Sub Modifier()
        ' The call is logged before the Nothing check, so it is logged even when no screen is
        ' active.
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        If IsNothing(ActiveViewModel) Then Exit Sub

        ActiveViewModel.Modifier()

    End Sub

    Friend Overrides Sub Ajouter()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        If IsNothing(ActiveViewModel) Then Exit Sub

        ActiveViewModel.Ajouter()

    End Sub

End Class
