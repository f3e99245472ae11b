''' <summary>
''' Base of the popup windows (ListeVariablesPopup): a small window over its owner, kept out of
''' the task bar.
''' </summary>
Public Class PopupEcranEtendu
    Inherits Window

    Public Sub New()
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ShowInTaskbar = False
    End Sub
End Class
