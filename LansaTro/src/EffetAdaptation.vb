' Defines a code-and-label pair and a shared factory returning two options, code 0 and code 1,
' with labels from Traduire. The setters write the private fields only when IsEquals reports a
' change.
Option Explicit On
Option Infer Off
Imports LansaTro.Declarations
Imports LansaTro.FunctionsApplication
Imports LansaTro.TraitementChaines
Imports System.Xml.Serialization

Public Class EffetAdaptation
    Private _code As Integer
    Public Property Code() As Integer
        Get
            Return _code
        End Get
        Set(ByVal Value As Integer)
            If Not IsEquals(_code, Value) Then
                _code = Value
            End If
        End Set
    End Property
    Private _nom As String
    Public Property Nom() As String
        Get
            Return _nom
        End Get
        Set(ByVal Value As String)
            If Not IsEquals(_nom, Value) Then
                _nom = Value
            End If
        End Set
    End Property

    Public Shared Function GetListeEffetAdaptation() As List(Of EffetAdaptation)
        ' The initializers set the private _code field directly, which is allowed inside the
        ' class, so the Code setter is skipped; Nom still goes through its setter.
        Dim listeEffets As List(Of EffetAdaptation) = New List(Of EffetAdaptation) From
            {
                New EffetAdaptation With {._code = 0, .Nom = Traduire("Non", False, False, "")},
                New EffetAdaptation With {._code = 1, .Nom = Traduire("Oui", False, False, "")}
            }
        Return listeEffets
    End Function

End Class
