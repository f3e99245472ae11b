' Help page where closing navigates to an empty page and clicking the image starts an executable
' from the Ressources folder.
Imports System.Windows.Markup.XamlWriter
Imports System.Windows.Markup
Imports Ionic.Zip

Public Class Assistance

    Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Translation needs the controls built by InitializeComponent, so it must come after that
        ' call.
        GestionApplication.TraduireForm(Me)

    End Sub


    Private Sub btnFermer_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnFermer.Click
        Call EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Me.NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
    End Sub

    Private Sub imgTeamViewer_MouseRightButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles imgTeamViewer.MouseLeftButtonUp
        Dim sFichier As String = "TeamviewerQS.exe"
        ' Dir returns an empty string when the file is missing, so the click then does nothing.
        If Dir(REP_APPLI & "\Ressources\" & sFichier, FileAttribute.Normal) <> "" Then
            System.Diagnostics.Process.Start(REP_APPLI & "\Ressources\" & sFichier)
        End If
    End Sub
End Class
