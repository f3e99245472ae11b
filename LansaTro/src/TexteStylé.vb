Imports System.Windows
Imports System.Windows.Controls
''' <summary>
''' Text block showing TexteChamp, styled by the resource whose key is its Type.
''' </summary>
Public Class TexteStylé
    Inherits TextBlock

    ''' <summary>
    ''' Registering TexteChamp with a change callback copies each new value into Text, so both
    ''' bindings and the setter update the displayed text. The Nothing default does not trigger the
    ''' callback.
    ''' </summary>
    Public Shared ReadOnly TexteChampProperty As DependencyProperty =
        DependencyProperty.Register("TexteChamp", GetType(String), GetType(TexteStylé),
                                    New PropertyMetadata(Nothing, Sub(d, e) DirectCast(d, TexteStylé).Text = CStr(e.NewValue)))

    Public Property TexteChamp As String
        Get
            Return CStr(GetValue(TexteChampProperty))
        End Get
        Set(value As String)
            SetValue(TexteChampProperty, value)
        End Set
    End Property

    Private _type As String
    Public Property Type As String
        Get
            Return _type
        End Get
        Set(value As String)
            _type = value
            ' TryCast yields Nothing both when no resource has this key and when the resource
            ' found is not a Style.
            Dim styleTrouve = TryCast(TryFindResource(value), Style)
            ' Without a matching Style, the current Style stays. The lookup happens only when Type
            ' is set.
            If Not IsNothing(styleTrouve) Then Style = styleTrouve
        End Set
    End Property
End Class
