''' <summary>
''' Growth panel of the ration, drawn from PuissanceToniView.
''' </summary>
Public Class PuissanceToni

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub Rafraichit(ByVal ration As Ration)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim vue As New PuissanceToniView
        vue.Rafraichit(ration)
        Me.DataContext = vue
    End Sub

End Class
