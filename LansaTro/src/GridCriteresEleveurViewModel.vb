' Presents one category of farmer criteria, chosen by TypeCritere, for a given production. A
' ListeCriteresEleveurModel does the loading, computing, change tracking, saving and copying. The
' list is loaded and computed at construction. Validation does not touch the model; it only raises
' GridCriteresEleveurViewModelChanged, and ValiderBornes recomputes and raises that event only
' after the model accepts the bounds.
Option Explicit On

Imports System
Public Class GridCriteresEleveurViewModel
    Inherits EleveurAtelierBase

    Public Delegate Sub GridCriteresEleveurViewModelChangedEventHandler()
    Public Event GridCriteresEleveurViewModelChanged As GridCriteresEleveurViewModelChangedEventHandler
    Private _model As ListeCriteresEleveurModel

    ''' <summary>
    ''' Holds the list returned by the model's ChargerCriteres. CriteresEleveurViewModel searches it
    ''' by Code_critere and edits the entries in place.
    ''' </summary>
    Public _listeCriteres As List(Of CritereCommunEleveur)
    Public Property ListeCriteres As List(Of CritereCommunEleveur)
        Get
            Return _listeCriteres
        End Get
        Set(value As List(Of CritereCommunEleveur))
            _listeCriteres = value
            OnPropertyChanged("ListeCriteres")
        End Set
    End Property

    Dim _productionConcret As ProductionConcret
    Public Property ProductionConcret As ProductionConcret
        Get
            Return _productionConcret
        End Get
        Set(value As ProductionConcret)
            _productionConcret = value
            OnPropertyChanged("ProductionConcret")
        End Set
    End Property

    Dim _typeCritere As TypeCritere
    Property TypeCritere As TypeCritere
        Get
            Return _typeCritere
        End Get
        Set(value As TypeCritere)
            _typeCritere = value
        End Set
    End Property


    Public Sub New(ByVal eleveurAtelierState As EleveurAtelierState, ByVal typeCritere As TypeCritere, ByVal productionConcret As ProductionConcret)
        MyBase.New(eleveurAtelierState)

        Me.TypeCritere = typeCritere

        ' The model is created first so that ListeCriteres comes from it, and CalculerCriteres
        ' runs only once the criteria are loaded.
        Me._model = New ListeCriteresEleveurModel(typeCritere, eleveurAtelierState, productionConcret)

        Me.ListeCriteres = Me._model.ChargerCriteres

        Me.CalculerCriteres()
    End Sub

    Friend Overrides Function ModificationApportee() As Boolean
        Return Me._model.ModificationApportee
    End Function

    Friend Overrides Function Enregistrer() As Boolean
        Return Me._model.Enregistrer
    End Function

    Friend Overrides Sub CopierValeurs()
        Me._model.CopierValeurs()
    End Sub

    Friend Overrides Sub ValiderModifications()
        RaiseEvent GridCriteresEleveurViewModelChanged()
    End Sub

    Friend Sub CalculerCriteres()
        Me._model.CalculerCriteres()
    End Sub

    ''' <summary>
    ''' If the model rejects the bounds, nothing is recomputed and no event is raised. If it accepts
    ''' them, the criteria are recomputed and the change event fires, reaching the parent as
    ''' CriteresEleveurModified.
    ''' </summary>
    Friend Function ValiderBornes() As Boolean
        Dim res As Boolean = Me._model.ValiderBornes

        If res Then
            CalculerCriteres()
            ValiderModifications()
        End If

        Return res
    End Function

End Class
