''' <summary>
''' Indicator gauge of the ration screens. Rafraichit fills a CamembertView for one indicator of
''' the ration and the XAML draws it.
''' </summary>
Public Class Camembert

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' True shows only the value and the name, without the dial.
    ''' </summary>
    Public Property Collapsed As Boolean
        Get
            Return cnvCadran.Visibility <> Visibility.Visible
        End Get
        Set(value As Boolean)
            cnvCadran.Visibility = If(value, Visibility.Collapsed, Visibility.Visible)
        End Set
    End Property

    ''' <summary>
    ''' Computes the gauge for the indicator and shows it; returns False when it stays hidden.
    ''' </summary>
    Public Function Rafraichit(ByVal donnees As DonneesCalcul, ByVal codeIndicateur As Integer, ByVal ration As Ration, ByVal detailRation As Boolean) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim vue As New CamembertView
        Dim affiche As Boolean = vue.Rafraichit(donnees, codeIndicateur, ration, detailRation)
        ' A new view each time makes the bindings read every value again.
        Me.DataContext = vue
        Return affiche
    End Function

End Class
