Namespace Produits.View
Partial Public Class EnvoieProduit
    Inherits System.Windows.Controls.UserControl

    Public Sub New()
        ' The named tree and message elements stay Nothing until this call runs.
        Call Me.InitializeComponent()
    End Sub
End Class
End Namespace
