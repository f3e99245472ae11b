' Shows the update prompt for the main application. On initialization it fills in the server and
' user version texts and themes the window by application name. Theming hides every logo first,
' then shows at most one and may recolour the window's brushes from application resources; the
' window icon is set at the end of either path. The Yes button opens the application download
' window modally and closes this prompt afterwards, while No simply closes it.
Imports System.Windows
Imports System.Windows.Media
Imports LansaTro.Services

Partial Public Class VerifierMAJ

    Private Sub VerifierMAJ_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        UpdateScreen()
    End Sub
    Private Sub UpdateScreen()
        Dim VersionController As New LansaTro.Model.Application.VersionController(ApplicationType.Caltalin)

        ' Both texts come from message templates, with the printed version strings passed as
        ' arguments.
        txtServer.Text = MessagesManager.GetMessage(Message.actualVersion, VersionController.PrintServerVersion)
        txtUser.Text = MessagesManager.GetMessage(Message.userVersion, VersionController.PrintUserVersion)
        ChangeTheme()
    End Sub

    Private Sub ChangeTheme()
        Dim startupAppName As String = StartupName()

        ' All five logos are collapsed before a branch below makes one visible, so a logo left
        ' visible earlier never stays shown.
        imgCynobex.Visibility = Windows.Visibility.Collapsed
        imgSyvatro.Visibility = Windows.Visibility.Collapsed
        imgLornenia.Visibility = Windows.Visibility.Collapsed
        imgVelvatra.Visibility = Windows.Visibility.Collapsed
        imgElvevan.Visibility = Windows.Visibility.Collapsed
        ' The Lornenia setting overrides the startup name and returns before the name-based
        ' choice.
        If (ConfigApplication.Instance.Lornenia = True) Then
            imgLornenia.Visibility = Windows.Visibility.Visible
            ' All three of this window's brushes take the single MainColorLornenia colour. The new
            ' Color is set on the existing brush object found from the window rather than by
            ' replacing the resource.
            DirectCast(Me.FindResource("MainColor"), SolidColorBrush).Color = DirectCast(Application.Current.FindResource("MainColorLornenia"), SolidColorBrush).Color
            DirectCast(Me.FindResource("BorderApplication"), SolidColorBrush).Color = DirectCast(Application.Current.FindResource("MainColorLornenia"), SolidColorBrush).Color
            DirectCast(Me.FindResource("BorderPressedApplication"), SolidColorBrush).Color = DirectCast(Application.Current.FindResource("MainColorLornenia"), SolidColorBrush).Color
            txtApplicationName.Text = MessagesManager.GetMessage(Message.updateAvailable, "Lornenia")
            ApplicationManager.ChangerIconeApplication(Me)
            Return
        End If

        ' "caltalin", "velvatra" and "elvevan" keep the default colours. An unknown name shows no
        ' image but still gets a title.
        Select Case LCase(startupAppName)
            Case "caltalin"
                ' The "caltalin" name shows the Cynobex image and keeps the default brush colours.
                imgCynobex.Visibility = Windows.Visibility.Visible
            Case "quabelor", "syvatro"
                imgSyvatro.Visibility = Windows.Visibility.Visible
                ' Unlike the Lornenia theme, each brush here takes its own Syvatro resource:
                ' MainColorSyvatro, BorderApplicationSyvatro and BorderPressedApplicationSyvatro.
                DirectCast(Me.FindResource("MainColor"), SolidColorBrush).Color = DirectCast(Application.Current.FindResource("MainColorSyvatro"), SolidColorBrush).Color
                DirectCast(Me.FindResource("BorderApplication"), SolidColorBrush).Color = DirectCast(Application.Current.FindResource("BorderApplicationSyvatro"), SolidColorBrush).Color
                DirectCast(Me.FindResource("BorderPressedApplication"), SolidColorBrush).Color = DirectCast(Application.Current.FindResource("BorderPressedApplicationSyvatro"), SolidColorBrush).Color
            ' This branch repeats the Lornenia theme for when the name comes from the startup name
            ' and not from the configuration setting, but it still goes on to the shared title and
            ' icon code below.
            Case "lornenia"
                imgLornenia.Visibility = Windows.Visibility.Visible
                DirectCast(Me.FindResource("MainColor"), SolidColorBrush).Color = DirectCast(Application.Current.FindResource("MainColorLornenia"), SolidColorBrush).Color
                DirectCast(Me.FindResource("BorderApplication"), SolidColorBrush).Color = DirectCast(Application.Current.FindResource("MainColorLornenia"), SolidColorBrush).Color
                DirectCast(Me.FindResource("BorderPressedApplication"), SolidColorBrush).Color = DirectCast(Application.Current.FindResource("MainColorLornenia"), SolidColorBrush).Color
            Case "velvatra"
                imgVelvatra.Visibility = Windows.Visibility.Visible
            Case "elvevan"
                imgElvevan.Visibility = Windows.Visibility.Visible
        End Select

        ' ProperCase turns "quabelor" into "Quabelor" for the title.
        txtApplicationName.Text = MessagesManager.GetMessage(Message.updateAvailable, StrConv(startupAppName, VbStrConv.ProperCase))
        ApplicationManager.ChangerIconeApplication(Me)
    End Sub

    Private Sub btnYes_Click(sender As Object, e As RoutedEventArgs) Handles btnYes.Click
        DownloadApplication()
    End Sub

    Private Sub btnNo_Click(sender As Object, e As RoutedEventArgs) Handles btnNo.Click
        Me.Close()
    End Sub

    Private Sub DownloadApplication()
        Dim telechargement As New TelechargementApplication()
        ' ShowDialog blocks until the download window closes, so this prompt closes only after the
        ' download window has finished.
        telechargement.ShowDialog()
        Me.Close()
    End Sub

End Class
