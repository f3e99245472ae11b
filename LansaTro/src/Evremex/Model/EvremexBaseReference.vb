' Holds one nutriment row of a base: its code, display order, name, unit and a list of optional
' Single values. Code_nutriment and Valeurs are reassigned only when IsEquals finds a difference.
' No setter raises an event.
Namespace Evremex.Model
Public Class EvremexBaseReference

    Private _Code_nutriment As Integer
    Private _ordreAffichage As Integer
    Private _nomNutriment As String
    Private _unite As String
    ''' <summary>
    ''' Entries are nullable, so a position may hold Nothing where no value exists.
    ''' </summary>
    Private _Valeurs As List(Of Nullable(Of Single))

    Public Property Code_nutriment As Integer
        Get
            Return _Code_nutriment
        End Get
        Set(value As Integer)
            If Not IsEquals(_Code_nutriment, value) Then
                _Code_nutriment = value
                Return
            End If
        End Set
    End Property

    Public Property OrdreAffichage As Integer
        Get
            Return _ordreAffichage
        End Get
        Set(value As Integer)
            _ordreAffichage = value
        End Set
    End Property

    Public Property NomNutriment As String
        Get
            Return _nomNutriment
        End Get
        Set(value As String)
            _nomNutriment = value
        End Set
    End Property

    Public Property Unite As String
        Get
            Return _unite
        End Get
        Set(value As String)
            _unite = value
        End Set
    End Property

    Public Property Valeurs As List(Of Nullable(Of Single))
        Get
            Return _Valeurs
        End Get
        Set(value As List(Of Nullable(Of Single)))
            ' The list is stored by reference, so later changes to the caller's list show up here.
            If Not IsEquals(_Valeurs, value) Then
                _Valeurs = value
            End If
        End Set
    End Property
End Class
End Namespace
