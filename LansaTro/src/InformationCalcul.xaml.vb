' Fills text fields from a ration and relays the banner's close click to the host through Fermer.
Imports System.Windows
Imports System.Windows.Controls.Primitives

Public Class InformationCalcul

    Public Event Fermer As EventHandler

    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez les initialisations supplémentaires après l'appel InitializeComponent().
        ucBandeauButtons.InitFermer()

    End Sub

    ''' <summary>
    ''' Reads ration and its EleveurX without null checks, so both must be set.
    ''' </summary>
    Public Sub Init(ration As Calcul)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Me.txtNom.Text = ration.Nom
        Me.txtEleveur.Text = ration.EleveurX.Nom_exploitation
        Me.txtDescription.Text = ration.Description

    End Sub

    Private Sub BtnFermerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' The host handles closing; sender and args pass through unchanged.
        RaiseEvent Fermer(sender, e)
    End Sub
End Class
