''' <summary>
''' Lamb growth the ration allows (GMQ of the lambs).
''' </summary>
Public Class Tenor

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub Rafraichit(ByVal ration As Ration)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim vue As New GMQPetitView
        vue.Rafraichit(ration, True)
        Me.DataContext = vue
    End Sub

End Class
