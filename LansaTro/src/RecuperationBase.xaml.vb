' Downloads a list of files chosen through the view model into a local temporary folder on a
' background thread, with a progress overlay and a final result message. The validate click takes
' the list, sizes the progress bar and starts a new BackgroundWorker. WorkerDoWork downloads each
' file and reports progress, which WorkerProgressChanged shows on the UI thread.
' WorkerRunWorkerCompleted hides the overlay and reports success or failure. The result field is
' shared by the UI handlers and the worker thread.
Imports Microsoft.VisualBasic
Imports System.IO
Imports System.ComponentModel

Public Class RecuperationBase

    Private worker As BackgroundWorker
    Private viewModel As New RecuperationBaseViewModel
    Private result As List(Of String)
    ''' <summary>
    ''' Local target folder; the worker creates it if it is missing, and it is opened with
    ''' Process.Start after a successful run.
    ''' </summary>
    Private repertoireDownload As String = Declarations.REP_TEMP & "/RecuperationBase"

    Public Sub New()
        Me.InitializeComponent()
        GestionApplication.TraduireForm(Me)

        ucBandeauButtons.InitValiderFermer()
        DataContext = viewModel

    End Sub

    Private Sub ucBandeauButtons_BtnFermerClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        NavigationService.Navigate(Declarations.GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)

    End Sub

    Private Sub ucBandeauButtons_BtnValiderClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Kept in a field so the worker and the progress handler read the same list; an empty list
        ' starts nothing and never shows the overlay.
        result = viewModel.RenvoieListeARecuperer
        If result.Count > 0 Then
            grdChargement.Visibility = Windows.Visibility.Visible
            lblProgress.Text = ""
            lblTechnicien.Text = ""
            pbMAJ.Value = 0
            With pbMAJ
                .Minimum = 0
                ' The maximum is the file count, so progress values are file counts, not
                ' percentages: with 3 files the bar runs from 0 to 3.
                .Maximum = result.Count
                .Value = 0
            End With
            worker = New BackgroundWorker
            worker.WorkerReportsProgress = True
            AddHandler worker.DoWork, AddressOf WorkerDoWork
            AddHandler worker.ProgressChanged, AddressOf WorkerProgressChanged
            AddHandler worker.RunWorkerCompleted, AddressOf WorkerRunWorkerCompleted
            worker.RunWorkerAsync()
        End If

    End Sub

    Private Sub WorkerDoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' The first report carries no UserState, so the label reads "0/n" and the technician text
        ' stays blank.
        worker.ReportProgress(0)
        GestionApplication.ChangerCultureInfo()
        If (Directory.Exists(repertoireDownload) = False) Then
            Directory.CreateDirectory(repertoireDownload)
        End If
        Dim Url As String = Connexion.ControleURLAccessibleLecture()
        ' The result is True only when a non-empty URL comes back; an empty one skips every
        ' download, and completion then reports failure.
        e.Result = (Url <> "")
        If Url <> "" Then
            Dim compteur As Integer = 0
            For Each fic As String In result
                compteur = compteur + 1
                ' Each file is reported twice, before and after its download: for file 2 of 3,
                ' progress goes to 1 and then to 2.
                worker.ReportProgress(compteur - 1, TraitementChaines.Traduire("Récupération ", False, False, "") & fic)
                ' Remote path is /clients/<SousDossier>/ followed by the file name.
                Connexion.LectureFichier("/clients/" & viewModel.SousDossier & "/", fic, repertoireDownload, False)
                worker.ReportProgress(compteur, TraitementChaines.Traduire("Récupération ", False, False, "") & fic)
            Next
        End If

    End Sub

    Private Sub WorkerProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        pbMAJ.Value = e.ProgressPercentage
        lblProgress.Text = pbMAJ.Value & "/" & result.Count
        If Not IsNothing(e.UserState) Then
            lblTechnicien.Text = e.UserState.ToString
        End If

    End Sub

    Private Sub WorkerRunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        grdChargement.Visibility = Windows.Visibility.Collapsed
        ' OrElse short-circuits, so e.Result is not read when the worker threw.
        If e.Error IsNot Nothing OrElse Not CBool(e.Result) Then
            Dim message As String = TraitementChaines.Traduire("La récupération a échoué !", False, False, "")
            If e.Error IsNot Nothing Then
                message = message & " " & e.Error.Message
            End If
            FunctionsApplication.MsgBox(message, MsgBoxStyle.Critical, Nothing)
        Else
            FunctionsApplication.MsgBox(TraitementChaines.Traduire("La récupération est réussie !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Process.Start(repertoireDownload)
        End If

    End Sub

End Class
