' Defines four code-and-label types used as fixed choice lists. Each has a factory that builds a
' new list, numbers items from 1 and translates every label through Traduire at the moment of the
' call. Setters store a value only when it differs and raise no change notification, so bound
' controls are not told of later edits. Parcours and NEC expose their lists as Shared functions,
' while CritereTypeRation and ChoixGMQ need an instance before their list can be requested.
Imports System.Data.Linq
Imports System.Math
Imports System.Windows
Imports System.Windows.Documents
Imports System.Collections.Generic

''' <summary>
''' Route choice with codes 1 to 3, where code 1 is the no-route entry.
''' </summary>
Public Class Parcours
    Private _code As Integer
    Private _nom As String

    Public Property Code As Integer
        Get
            Return _code
        End Get
        Set(value As Integer)
            If Not IsEquals(_code, value) Then
                _code = value
            End If
        End Set
    End Property

    Public Property Nom As String
        Get
            Return _nom
        End Get
        Set(value As String)
            If Not IsEquals(_nom, value) Then
                _nom = value
            End If
        End Set
    End Property
    Public Shared Function GetListeParcours() As List(Of Parcours)
        Dim lstElementsMessage As New List(Of Parcours)
        ' The object initializers write ._code directly and bypass the Code setter. This is
        ' allowed because the initializer runs inside the class itself.
        lstElementsMessage.Add(New Parcours With {._code = 1, .Nom = Traduire("Pas de parcours")})
        lstElementsMessage.Add(New Parcours With {._code = 2, .Nom = Traduire("Parcours facile")})
        ' A new list is built on each call, so callers may modify it freely. A change of language
        ' is picked up the next time the list is requested.
        lstElementsMessage.Add(New Parcours With {._code = 3, .Nom = Traduire("Parcours vallonné")})
        Return lstElementsMessage
    End Function

End Class

Public Class NEC
    Private _code As Integer
    Private _nom As String

    Public Property Code As Integer
        Get
            Return _code
        End Get
        Set(value As Integer)
            If Not IsEquals(_code, value) Then
                _code = value
            End If
        End Set
    End Property

    Public Property Nom As String
        Get
            Return _nom
        End Get
        Set(value As String)
            If Not IsEquals(_nom, value) Then
                _nom = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Codes run in ascending order from 1 (Basse) to 3 (Elevée), so an item's list index equals
    ''' its Code minus 1.
    ''' </summary>
    Public Shared Function GetListeNEC() As List(Of NEC)
        Dim lstElementsMessage As New List(Of NEC)
        lstElementsMessage.Add(New NEC With {._code = 1, .Nom = Traduire("Basse")})
        lstElementsMessage.Add(New NEC With {._code = 2, .Nom = Traduire("Normale")})
        lstElementsMessage.Add(New NEC With {._code = 3, .Nom = Traduire("Elevée")})
        Return lstElementsMessage
    End Function

End Class

Public Class CritereTypeRation
    Private _code As Integer
    Private _nom As String

    Public Property Code As Integer
        Get
            Return _code
        End Get
        Set(value As Integer)
            If Not IsEquals(_code, value) Then
                _code = value
            End If
        End Set
    End Property

    Public Property Nom As String
        Get
            Return _nom
        End Get
        Set(value As String)
            If Not IsEquals(_nom, value) Then
                _nom = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' This is an instance method, so callers must first create an object, as in New
    ''' CritereTypeRation().GetListeTypeRation(), to get code 1 (Unique) and code 2 (Bi phase).
    ''' </summary>
    Public Function GetListeTypeRation() As List(Of CritereTypeRation)
        Dim lstElementsMessage As New List(Of CritereTypeRation)
        lstElementsMessage.Add(New CritereTypeRation With {._code = 1, .Nom = Traduire("Unique")})
        lstElementsMessage.Add(New CritereTypeRation With {._code = 2, .Nom = Traduire("Bi phase")})
        Return lstElementsMessage
    End Function

End Class

Public Class ChoixGMQ
    Private _code As Integer
    Private _nom As String

    Public Property Code As Integer
        Get
            Return _code
        End Get
        Set(value As Integer)
            If Not IsEquals(_code, value) Then
                _code = value
            End If
        End Set
    End Property

    Public Property Nom As String
        Get
            Return _nom
        End Get
        Set(value As String)
            If Not IsEquals(_nom, value) Then
                _nom = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Returns the same two codes and labels as CritereTypeRation.GetListeTypeRation, typed as
    ''' ChoixGMQ, and it also needs an instance before it can be called.
    ''' </summary>
    Public Function GetListeGMQ() As List(Of ChoixGMQ)
        Dim lstElementsMessage As New List(Of ChoixGMQ)
        lstElementsMessage.Add(New ChoixGMQ With {._code = 1, .Nom = Traduire("Unique")})
        lstElementsMessage.Add(New ChoixGMQ With {._code = 2, .Nom = Traduire("Bi phase")})
        Return lstElementsMessage
    End Function

End Class
