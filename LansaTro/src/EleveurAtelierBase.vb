' Defines the abstract contract shared by the farmer workshop view models. Each must report
' pending changes, validate and save, while Modifier, Ajouter, Supprimer and CopierValeurs do
' nothing unless overridden. The constructor stores the shared EleveurAtelierState through the
' property, so a change notification is raised.
#Region " Imports "

Imports System.Data.Linq

#End Region

Public MustInherit Class EleveurAtelierBase
    Inherits BaseModeleParametrage

    Friend MustOverride Function ModificationApportee() As Boolean
    Friend MustOverride Sub ValiderModifications()
    Friend MustOverride Function Enregistrer() As Boolean

    Private _eleveurAtelierState As EleveurAtelierState
    Property EleveurAtelierState As EleveurAtelierState
        Get
            Return _eleveurAtelierState
        End Get
        Set(value As EleveurAtelierState)
            _eleveurAtelierState = value
            OnPropertyChanged("EleveurAtelierState")
        End Set
    End Property

    Public Sub New(ByVal eleveurAtelierState As EleveurAtelierState)
        Me.EleveurAtelierState = eleveurAtelierState
    End Sub

    Friend Overridable Sub Modifier()

    End Sub

    Friend Overridable Sub Ajouter()

    End Sub

    Friend Overridable Sub Supprimer()
    End Sub

    Friend Overridable Sub CopierValeurs()

    End Sub

End Class
