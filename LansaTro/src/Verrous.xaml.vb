''' <summary>
''' Popup over the deletion screens listing what still uses the calculations; Fermer asks the
''' screen to close it.
''' </summary>
Public Class Verrous

    Public Event Fermer(ByVal sender As Object, ByVal e As EventArgs)

    Public Sub New()
        InitializeComponent()
        btnFermer.Content = TraitementChaines.Traduire("Fermer", False, False, "")
    End Sub

    Public Sub Init(ByVal calculs As List(Of Calcul))
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim vue As New VerrousCalculView
        vue.Init(calculs)
        Me.DataContext = vue
    End Sub

    Private Sub BtnFermerClick(sender As Object, e As RoutedEventArgs) Handles btnFermer.Click
        RaiseEvent Fermer(Me, EventArgs.Empty)
    End Sub

End Class
