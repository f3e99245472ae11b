' Defines a code-and-label pair for three situations coded 1 to 3, with translated labels. An
' instance method uses the shared AtelierChoisi to pick which option list to return. NEC, Ecorobuc
' and Porc get lists from other classes, and any other workshop gets this class's three
' situations.
Option Explicit On
Option Infer Off
Imports LansaTro.Declarations
Imports LansaTro.FunctionsApplication
Imports LansaTro.TraitementChaines
Imports System.Xml.Serialization

Public Class EffetGpH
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

    Public Shared Function GetListeEffetGpH() As List(Of EffetGpH)
        Dim listeEffets As List(Of EffetGpH) = New List(Of EffetGpH) From
            {
                New EffetGpH With {._code = 1, .Nom = Traduire("Situation standard", False, False, "")},
                New EffetGpH With {._code = 2, .Nom = Traduire("Situation intermédiaire", False, False, "")},
                New EffetGpH With {._code = 3, .Nom = Traduire("Situation à risque", False, False, "")}
            }
        Return listeEffets
    End Function

    ''' <summary>
    ''' With no As clause the declared result is Object, so callers must cast it to the list type
    ''' that matches AtelierChoisi.
    ''' </summary>
    Public Function GetListeCritereElevage()
        Select Case AtelierChoisi
            Case Atelier.NEC
                Return NEC.GetListeNEC
            Case Atelier.Ecorobuc
                Return Parcours.GetListeParcours
            Case Atelier.Porc
                ' Porc reuses the two options coded 0 and 1 from EffetAdaptation.
                Return EffetAdaptation.GetListeEffetAdaptation
            Case Else
                Return GetListeEffetGpH()
        End Select

    End Function

End Class
