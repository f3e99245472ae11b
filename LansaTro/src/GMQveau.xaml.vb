''' <summary>
''' Calf growth the ration allows, with the cow's gain and weights.
''' </summary>
Public Class GMQveau

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub Rafraichit(ByVal ration As Ration)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim vue As New GMQPetitView
        vue.Rafraichit(ration, False)
        Me.DataContext = vue
    End Sub

End Class
