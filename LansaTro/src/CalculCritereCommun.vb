''' <summary>
''' A criterion value of a calculation (production, breeding or economic criterion), with the
''' bounds it may take. ValiderCritere refuses a value outside them and says why.
''' </summary>
Public MustInherit Class CalculCritereCommun
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public MustOverride Property Valeur() As Single
    Public MustOverride Property Min() As Nullable(Of Single)
    Public MustOverride Property Max() As Nullable(Of Single)
    Public MustOverride Function GetCode() As Integer
    Public MustOverride Function GetNomTraduction() As String

    ''' <summary>
    ''' True when the value lies within Min and Max, a missing bound setting no limit. Otherwise
    ''' the user is told the criterion and its bounds, and False is returned.
    ''' </summary>
    Public Function ValiderCritere() As Boolean
        If (Min.HasValue AndAlso Valeur < Min.Value) OrElse (Max.HasValue AndAlso Valeur > Max.Value) Then
            Dim bornes As String = ""
            If Min.HasValue Then bornes &= " " & Traduire("mini", False, False, "") & " : " & Min.Value
            If Max.HasValue Then bornes &= " " & Traduire("maxi", False, False, "") & " : " & Max.Value
            FunctionsApplication.MsgBox(GetNomTraduction() & " : " & Traduire("valeur hors limites", False, False, "") & bornes, MsgBoxStyle.OkOnly, Nothing)
            Return False
        End If
        Return True
    End Function
End Class
