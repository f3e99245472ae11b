''' <summary>
''' Bars of supply against requirement of the ration, drawn from GraphApportsBesoinsView.
''' </summary>
Public Class GraphApportsBesoins

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Width of a requirement bar: the full width LigneApportsBesoinsView gives a supply equal
    ''' to the requirement.
    ''' </summary>
    Public ReadOnly Property LargeurBesoin As Single
        Get
            Return If(GestionInterfaces.ApplicationJalveLio.Icownic, 65, 175)
        End Get
    End Property

    Public Sub Rafraichit(ByVal donnees As DonneesCalcul, ByVal corrections As CorrectionsCalcul, ByVal codeProduction As Integer, ByVal ration As Ration)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim vue As New GraphApportsBesoinsView
        vue.Rafraichit(donnees, corrections, codeProduction, ration)
        lstLignes.ItemsSource = vue.Lignes
    End Sub

End Class
