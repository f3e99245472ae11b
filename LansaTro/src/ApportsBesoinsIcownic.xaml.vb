''' <summary>
''' Coverage of the ration's requirements in columns (Icownic), drawn from GraphApportsBesoinsView.
''' </summary>
Public Class ApportsBesoinsIcownic

    Public Sub New()
        InitializeComponent()
        lblTitre.Text = TraitementChaines.Traduire("Couverture des besoins", False, False, "")
    End Sub

    Public Sub Rafraichit(ByVal donnees As DonneesCalcul, ByVal corrections As CorrectionsCalcul, ByVal codeProduction As Integer, ByVal ration As Ration)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim vue As New GraphApportsBesoinsView
        vue.Rafraichit(donnees, corrections, codeProduction, ration)
        ' A supply far over the requirement would overflow the column: it is drawn at most 1.5 times the requirement.
        For Each ligne In vue.Lignes
            ligne.WidthApp = Math.Min(ligne.WidthApp, 97.5F)
        Next
        lstLignes.ItemsSource = vue.Lignes
    End Sub

End Class
