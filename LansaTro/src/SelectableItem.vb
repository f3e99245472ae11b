' A base for items that carry an Etat display state and an integer Code. Init marks an item
' selected when its code is in a list. VerifierDisponibilite shows or hides the item according to
' a list of available codes.
Option Strict On
Option Explicit On 
Imports System.Windows
Imports System.ComponentModel

Public MustInherit Class SelectableItem
    Inherits BaseModeleParametrage

    Private _etat As Etat
    Public Property Etat() As Etat
        Get
            Return _etat
        End Get
        Set(ByVal value As Etat)
            _etat = value
        End Set
    End Property

    Public MustOverride ReadOnly Property Code() As Integer

    Protected Sub New()
        _etat = New Etat
    End Sub

    Friend Sub Init(ByVal listeElementSelectiones As List(Of Integer))
        Etat.NettoyerEtat()
        Me.Etat.EstSelectionne = False
        ' The search is linear and stops at the first match; an empty list leaves the item
        ' unselected.
        For Each element As Integer In listeElementSelectiones
            If Me.Code = element Then
                Etat.EstSelectionne = True
                Exit For
            End If
        Next
    End Sub

    Friend Function VerifierDisponibilite(ByVal listeElementDispo As List(Of Integer), ByVal editionPossible As Boolean) As Boolean
        Dim retourMarquerTableCommeSelectionnee As Boolean = False
        ' EstActive ends up equal to editionPossible.
        Me.Etat.EstActive = False
        If editionPossible Then
            Etat.EstActive = True
        End If

        ' With Code 5 and list {5}, a collapsed item becomes visible and selected and returns
        ' True. An already visible item keeps its selection and returns False. Without 5 in the
        ' list, the item is unselected, collapsed and returns False.
        If listeElementDispo.Contains(Me.Code) Then

            If Etat.Visible = Visibility.Collapsed Then
                Etat.EstSelectionne = True
                retourMarquerTableCommeSelectionnee = True
            End If
            Etat.Visible = Visibility.Visible
        Else
            Etat.EstSelectionne = False
            Etat.Visible = Visibility.Collapsed
        End If

        Return retourMarquerTableCommeSelectionnee
    End Function
End Class
