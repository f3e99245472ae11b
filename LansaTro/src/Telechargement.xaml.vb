Option Explicit On
Option Infer Off

Imports System.Windows
Imports System.Windows.Threading
Imports LansaTro.Model.Connexion
Imports LansaTro.Model.Installation
Imports LansaTro.Services

Public Class Telechargement

#Region "Attributes"
    ''' <summary>
    ''' Declared WithEvents so that the Handles clauses in this class and in its subclasses bind to
    ''' its StatutChanged, DownloadCompleted and DownloadError events.
    ''' </summary>
    Friend WithEvents AsyncDownloader As New AsyncDownloader
    ''' <summary>
    ''' This class handles none of the extractor's events; only the subclasses subscribe to
    ''' InstallationCompleted, StatutChanged and ExtractionError.
    ''' </summary>
    Friend WithEvents AsyncZipExtractor As New ZipManager
#End Region

#Region "Constructor"
    ''' <summary>Constructor for class Telechargement</summary>
    Public Sub New()
        InitializeComponent()
    End Sub
#End Region

#Region "Methods"
    ''' <summary>Run on form initialisation</summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub Telechargement_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        ' ChangeTheme runs before SetTitel because both write txtApplicationName: the base
        ' SetTitel is empty, so the update message set here stays, while the subclasses' SetTitel
        ' overwrites it with the plain application name.
        ChangeTheme()
        SetTitel()
    End Sub

    ''' <summary>Run after form is loaded</summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Friend Overridable Sub Telechargement_ContentRenderedAsync(sender As Object, e As EventArgs) Handles Me.Loaded
    End Sub

    ''' <summary>Set "titel"</summary>
    Friend Overridable Sub SetTitel()
    End Sub

    ''' <summary>Set the theme for update downloading</summary>
    Private Sub ChangeTheme()
        Dim appName As String = ApplicationManager.GetApplicationName()

        ' All five logos are hidden first, so at most one is shown afterwards; an application name
        ' that matches no case leaves every logo hidden.
        imgCynobex.Visibility = Windows.Visibility.Hidden
        imgSyvatro.Visibility = Windows.Visibility.Hidden
        imgLornenia.Visibility = Windows.Visibility.Hidden
        imgVelvatra.Visibility = Windows.Visibility.Hidden
        imgElvevan.Visibility = Windows.Visibility.Hidden

        ' This branch wins whatever the application name is; Or evaluates both flags, and all
        ' three brushes take the same MainColorLornenia colour.
        If ConfigApplication.Instance.Lornenia = True Or Declarations.GestionInterfaces.ApplicationJalveLio.Lornenia = True Then
            imgLornenia.Visibility = Windows.Visibility.Visible
            ' The Color of the brush already found in the resources is changed rather than the
            ' resource being replaced, so elements using that brush pick up the new colour.
            CType(Me.FindResource("MainColor"), Media.SolidColorBrush).Color = CType(Application.Current.FindResource("MainColorLornenia"), Media.SolidColorBrush).Color
            CType(Me.FindResource("BorderApplication"), Media.SolidColorBrush).Color = CType(Application.Current.FindResource("MainColorLornenia"), Media.SolidColorBrush).Color
            CType(Me.FindResource("BorderPressedApplication"), Media.SolidColorBrush).Color = CType(Application.Current.FindResource("MainColorLornenia"), Media.SolidColorBrush).Color
            txtApplicationName.Text = MessagesManager.GetMessage(Message.updateAvailable, "Lornenia")
        Else
            ' LCase makes the match case-insensitive, e.g. "Syvatro" becomes "syvatro"; "quabelor"
            ' and "syvatro" share one theme, while caltalin, velvatra and elvevan only swap the
            ' logo and keep the default colours.
            Select Case LCase(appName)
                Case "caltalin"
                    imgCynobex.Visibility = Windows.Visibility.Visible
                Case "quabelor", "syvatro"
                    imgSyvatro.Visibility = Windows.Visibility.Visible
                    CType(Me.FindResource("MainColor"), Media.SolidColorBrush).Color = CType(Application.Current.FindResource("MainColorSyvatro"), Media.SolidColorBrush).Color
                    CType(Me.FindResource("BorderApplication"), Media.SolidColorBrush).Color = CType(Application.Current.FindResource("BorderApplicationSyvatro"), Media.SolidColorBrush).Color
                    CType(Me.FindResource("BorderPressedApplication"), Media.SolidColorBrush).Color = CType(Application.Current.FindResource("BorderPressedApplicationSyvatro"), Media.SolidColorBrush).Color
                Case "lornenia"
                    imgLornenia.Visibility = Windows.Visibility.Visible
                    CType(Me.FindResource("MainColor"), Media.SolidColorBrush).Color = CType(Application.Current.FindResource("MainColorLornenia"), Media.SolidColorBrush).Color
                    CType(Me.FindResource("BorderApplication"), Media.SolidColorBrush).Color = CType(Application.Current.FindResource("MainColorLornenia"), Media.SolidColorBrush).Color
                    CType(Me.FindResource("BorderPressedApplication"), Media.SolidColorBrush).Color = CType(Application.Current.FindResource("MainColorLornenia"), Media.SolidColorBrush).Color
                Case "velvatra"
                    imgVelvatra.Visibility = Windows.Visibility.Visible
                Case "elvevan"
                    imgElvevan.Visibility = Windows.Visibility.Visible
            End Select
            ' StrConv with ProperCase capitalises the name for display, e.g. "velvatra" becomes
            ' "Velvatra".
            txtApplicationName.Text = MessagesManager.GetMessage(Message.updateAvailable, StrConv(appName, VbStrConv.ProperCase))
        End If

        ApplicationManager.ChangerIconeApplication(Me)
    End Sub


    ''' <summary>
    ''' Unlike the extractor status handlers in the subclasses, this writes the text box without
    ''' Dispatcher.Invoke, so the downloader must raise StatutChanged on the UI thread.
    ''' </summary>
    Private Sub AsyncDownloader_StatutChanged(statut As String) Handles AsyncDownloader.StatutChanged
        txtStatus.Text = statut
    End Sub

#End Region


#Region "Events"
    ''' <summary>Run if a download is completed</summary>
    ''' <param name="id">the id of the file downloaded</param>
    Friend Overridable Sub AsyncDownloader_DownloadCompleted(id As Integer) Handles AsyncDownloader.DownloadCompleted
    End Sub


    ''' <summary>
    ''' Empty here; the subclasses override this and DownloadCompleted to chain the next step or
    ''' report the failure.
    ''' </summary>
    Friend Overridable Sub AsyncDownloader_DownloadError() Handles AsyncDownloader.DownloadError
    End Sub
#End Region

End Class

Public Class TelechargementApplication
    Inherits Telechargement

#Region "Attributes"

    ''' <summary>
    ''' These flags make repeated calls to Loaded and DownloadCompleted return early; both the base
    ''' method and the override carry Handles for the same event, so one event can reach the
    ''' override more than once.
    ''' </summary>
    Private downloadStarted As Boolean = False
    Private downloadCompleted As Boolean = False

#End Region

#Region "Methods"

    ''' <summary>Set "titel"</summary>
    Friend Overrides Sub SetTitel()
        Dim appName As String = ApplicationManager.GetApplicationName()

        ' This replaces the update message written by ChangeTheme with the proper-cased
        ' application name.
        txtApplicationName.Text = StrConv(appName, VbStrConv.ProperCase)
    End Sub


    ''' <summary>Run after form is loaded</summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>Deploy the application download</remarks>
    Friend Overrides Sub Telechargement_ContentRenderedAsync(sender As Object, e As EventArgs) Handles Me.Loaded
        ' The flag is set before any work, so a second Loaded call cannot start a second download.
        If downloadStarted Then Return
        downloadStarted = True

        EcritLog("Commence le téléchargement")

        Dim connexionactive As Boolean = False
        Try
            Dim clientFTP As New FtpConnexion
            ' The loop makes four probes (0 To 3) and does not stop at the first success;
            ' connexionactive ends True if any probe finds the URL reachable and the archive size
            ' above zero.
            For i As Integer = 0 To 3
                If clientFTP.IsURLAccessible() Then
                    If clientFTP.GetFileSize(FileManager.GetServerArchiveFile(ApplicationType.Caltalin)) > 0 Then
                        connexionactive = True
                    End If
                End If
            Next
        Catch ex As Exception
            ' Any exception makes the FTP path count as unavailable, even if an earlier probe had
            ' succeeded, e.g. probe one succeeds and probe two throws, giving False.
            connexionactive = False
        End Try
        Try
            If connexionactive Then
                ' The archive is fetched asynchronously into the temp folder under its server file
                ' name, with pbMAJ passed for progress; the next step starts only when
                ' DownloadCompleted fires.
                AsyncDownloader.DownloadFileAsync(FileManager.GetServerPath(), FileManager.GetServerArchiveFileName(ApplicationType.Caltalin), FileManager.GetRepTemp, FileManager.GetServerArchiveFileName(ApplicationType.Caltalin), pbMAJ, ApplicationType.Caltalin, True, 1)
            Else
                ' The fallback fetches the same archive name over the update URL into the same
                ' temp folder and then opens the extraction window directly, because
                ' AsyncDownloader is not used on this path and raises no completion.
                Dim URL As String = URLManager.GetUrlUpdate()
                Connexion.LectureFichierInternet(URL & FileManager.GetServerPath(), FileManager.GetServerArchiveFileName(ApplicationType.Caltalin), FileManager.GetRepTemp, False)

                Dim obj As New TelechargementArchive()
                ' ShowDialog blocks until the extraction window closes; this window then closes
                ' too.
                obj.ShowDialog()
                Me.Close()
            End If
        Catch ex As Exception
            ' A failure on either path is shown to the user and ends the window without
            ' extracting.
            MsgBox(ex.Message)
            Me.Close()
        End Try
    End Sub

    Friend Overrides Sub AsyncDownloader_DownloadCompleted(id As Integer) Handles AsyncDownloader.DownloadCompleted
        If downloadCompleted Then Return
        ' Completion is handled once, so only one extraction window is opened.
        downloadCompleted = True

        EcritLog("Téléchargement est terminé (form event)")

        ' TelechargementArchive reads the file from the same temp folder and file name that the
        ' download step wrote.
        Dim obj As New TelechargementArchive()
        obj.ShowDialog()
        Me.Close()
    End Sub

    Private Sub AsyncZipExtractor_InstallationCompleted() Handles AsyncZipExtractor.InstallationCompleted
        Installator.InstallApplication()
        Me.Close()
    End Sub

    Private Sub AsyncZipExtractor_StatutChanged(statut As String) Handles AsyncZipExtractor.StatutChanged
        Dispatcher.Invoke(Sub()
                              txtStatus.Text = statut
                          End Sub)
    End Sub

    Private Sub AsyncZipExtractor_ExtractionError() Handles AsyncZipExtractor.ExtractionError
        MsgBox(MessagesManager.GetMessage(Message.updateError))
        Me.Close()
    End Sub

    Friend Overrides Sub AsyncDownloader_DownloadError() Handles AsyncDownloader.DownloadError
        MsgBox(MessagesManager.GetMessage(Message.updateError))
        Me.Close()
    End Sub

#End Region

End Class

''' <summary>
''' The second step extracts the archive that TelechargementApplication placed in the temp folder
''' into the temporary install path, then installs the application.
''' </summary>
Public Class TelechargementArchive
    Inherits Telechargement


#Region "Attributes"

    Private downloadStarted As Boolean = False
    Private downloadCompleted As Boolean = False

#End Region

#Region "Methods"

    ''' <summary>Set "titel"</summary>
    Friend Overrides Sub SetTitel()
        Dim appName As String = ApplicationManager.GetApplicationName()

        txtApplicationName.Text = StrConv(appName, VbStrConv.ProperCase)
    End Sub


    ''' <summary>Run after form is loaded</summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>Deploy the application download</remarks>
    Friend Overrides Sub Telechargement_ContentRenderedAsync(sender As Object, e As EventArgs) Handles Me.Loaded
        If downloadStarted Then Return
        downloadStarted = True

        EcritLog("Commence le desarchivage")

        ' The source path is GetRepTemp plus the archive file name, the same folder and name used
        ' as the download destination; pbMAJ shows extraction progress.
        AsyncZipExtractor.ExtractAllAsync(Me, FileManager.GetRepTemp() & FileManager.GetServerArchiveFileName(ApplicationType.Caltalin), FileManager.GetTempInstallPath(), pbMAJ)
    End Sub


    Private Sub AsyncZipExtractor_InstallationCompleted() Handles AsyncZipExtractor.InstallationCompleted
        ' The installation runs on the thread that raised the event, and the close goes through
        ' the Dispatcher because a WPF window must be closed on its UI thread; closing it releases
        ' the ShowDialog call in the window that opened it.
        Installator.InstallApplication()

        Dispatcher.Invoke(Sub() Me.Close())
    End Sub

    Private Sub AsyncZipExtractor_StatutChanged(statut As String) Handles AsyncZipExtractor.StatutChanged
        ' The extractor may report status from a worker thread, so the text update is marshalled
        ' to the UI thread.
        Dispatcher.Invoke(Sub()
                              txtStatus.Text = statut
                          End Sub)
    End Sub

    Private Sub AsyncZipExtractor_ExtractionError() Handles AsyncZipExtractor.ExtractionError
        MsgBox(MessagesManager.GetMessage(Message.updateError))
        Me.Close()
    End Sub

#End Region

End Class
