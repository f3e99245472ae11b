''' <summary>
''' Lysine/methionine balance of the ration detail screen. Rafraichit fills a BalanceView from the
''' ration and the XAML draws it.
''' </summary>
Public Class Balance

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Returns False when the balance stays hidden (a value is missing).
    ''' </summary>
    Public Function Rafraichit(ByVal ration As Ration) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim vue As New BalanceView
        Dim affiche As Boolean = vue.Rafraichit(ration)
        Me.DataContext = vue
        Return affiche
    End Function

End Class
