''' <summary>
''' Feed efficiency (ECM per kg of dry matter) of the ration; hidden when it is not positive.
''' </summary>
Public Class ECMMSI

    Public Property Affiche As Visibility
    Public Property Titre As String
    Public Property Valeur As String
    Public Property Unite As String

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub Rafraichit(ByVal ration As Ration)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim ecm As Single = ration.EtapeEnCours.Donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.ECMMSI
        Titre = TraitementChaines.Traduire("Efficacité alimentaire", False, False, "")
        Valeur = FunctionsApplication.Arrondi(ecm)
        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            Unite = TraitementChaines.Traduire("kg PL7 / kg de MSI", False, False, "")
        Else
            Unite = TraitementChaines.Traduire("kg ECM / kg de MSI", False, False, "")
        End If
        Affiche = If(ecm > 0, Visibility.Visible, Visibility.Collapsed)
        ' Set again so the bindings read the new values.
        Me.DataContext = Nothing
        Me.DataContext = Me
    End Sub

End Class
