Partial Public Class ButtonsView
    ''' <summary>
    ''' For a view model that listens to its buttons' view rather than to the BandeauButtons
    ''' showing the buttons: the host passes the click on.
    ''' </summary>
    Public Sub OnBtnValiderClick(sender As Object, e As RoutedEventArgs)
        RaiseEvent BtnValiderClick(sender, e)
    End Sub

    Public Sub OnBtnFermerClick(sender As Object, e As RoutedEventArgs)
        RaiseEvent BtnFermerClick(sender, e)
    End Sub
End Class
