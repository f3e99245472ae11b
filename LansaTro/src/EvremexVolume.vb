Imports Microsoft.VisualBasic

''' <summary>
''' Holds one volume value as a string and builds the fixed list of fourteen choices in
''' GetListeEvremexVolume.
''' </summary>
Public Class EvremexVolume

    Private _valeur As String

    Public Property Valeur As String
        Get
            Return _valeur
        End Get
        Set(value As String)
            ' Assignment is skipped when IsEquals returns True for the current and new values.
            If IsEquals(_valeur, value) = False Then
                _valeur = value
            End If
        End Set
    End Property

    Public Shared Function GetListeEvremexVolume() As List(Of EvremexVolume)
        Dim res As New List(Of EvremexVolume)
        For i = 1 To 14
            ' Values 2, 4, … 28. The product is stored as a string, bypassing the setter.
            res.Add(New EvremexVolume With {._valeur = i * 2})
        Next
        Return res
    End Function

End Class
