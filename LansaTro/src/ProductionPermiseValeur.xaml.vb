''' <summary>
''' The production a ration allows on the comparison screen, without the entry of the ration screen.
''' </summary>
Public Class ProductionPermiseValeur

    Public Sub New()
        InitializeComponent()
        lblObjectif.Text = TraitementChaines.Traduire("Performance objectif : ", False, False, "")
    End Sub

    Public Sub Rafraichit(ByVal ration As Ration)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim vue As New ProductionPermiseIcownicView
        vue.Rafraichit(ration)
        imgPicto.Source = FunctionsApplication.LoadImageFromFile(vue.ImageSource)
        Me.DataContext = vue
    End Sub

End Class
