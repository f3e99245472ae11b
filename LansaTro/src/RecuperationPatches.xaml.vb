' A progress window that runs a PatchCommun update on a BackgroundWorker and closes itself when
' the work ends. SetPatch and SetMax must be called before the window is shown, because
' ContentRendered reads Patch and Maximum to configure the bar and start the worker. Progress
' reports from the patch move the bar and can replace its header text. The close button only
' requests cancellation, and the window closes when the worker completes.
Imports System.ComponentModel
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media.Effects


Public Class RecuperationPatches
    Dim worker As New BackgroundWorker
    ''' <summary>
    ''' Once the close button is clicked, the cursor stays an arrow when it leaves the button.
    ''' </summary>
    Dim fermeture As Boolean = False

    Sub New()
        InitializeComponent()
        TraduireForm(Me)
    End Sub

    'Permet de masquer le bouton fermer
    Friend Sub SetFermeture(ByVal affiche As Boolean)
        If affiche Then
            'le bouton agit comme celui d'annnulation
            btnFermerChargement.Visibility = Windows.Visibility.Visible
        Else
            btnFermerChargement.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    Friend Sub SetMax(ByVal max As Integer)
        Me.Maximum = max
    End Sub

    Friend Sub SetPatch(ByVal patchCommun As PatchCommun)
        Me.Patch = patchCommun
    End Sub


    Private windCalcul As New WindowVide
    Private calcul As Boolean = True

    'Gestion des bars de chargement
    Private Sub RecuperationMAJContentRendered(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ContentRendered
        Call EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ucProgressBar.NettoyerProgressBar()
        ucProgressBar.SetPatience(Traduire("Patience, mise à jour en cours..."))
        ucProgressBar.SetMax(Me.Maximum)


        worker.WorkerReportsProgress = True
        worker.WorkerSupportsCancellation = True

        ' The patch receives the worker itself, so it can call ReportProgress and poll
        ' CancellationPending.
        AddHandler worker.DoWork, Sub() Me.Patch.WorkerDoWork(worker)
        AddHandler worker.ProgressChanged, AddressOf WorkerProgressChanged
        AddHandler worker.RunWorkerCompleted, AddressOf WorkerRunWorkerCompleted

        worker.RunWorkerAsync()
    End Sub

    Private Sub BtnFermerChargementClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnFermerChargement.Click
        Call EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        fermeture = True
        ' CancelAsync only sets CancellationPending. The window stays open until the patch routine
        ' returns.
        worker.CancelAsync()

    End Sub

    'Event est declenché lorsque le curseur entre dans la zone du bouton fermer
    Private Sub BtnFermerChargementMouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles btnFermerChargement.MouseEnter
        Mouse.OverrideCursor = Cursors.Arrow
    End Sub

    'Event est declenché lorsque le curseur sort de la zone du bouton fermer
    Private Sub BtnFermerChargementMouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles btnFermerChargement.MouseLeave
        If Not fermeture Then
            Mouse.OverrideCursor = Cursors.Wait
        End If
    End Sub

    'Met à jour l'avancement de la bar de chargement
    Private Sub WorkerProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
        Call EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' The reported number is used as a raw bar value against the Maximum passed to SetMax, not
        ' as a percentage of 100.
        ucProgressBar.SetPbValue(e.ProgressPercentage)
        ucProgressBar.UpdateEnteteAuto()
        ' The patch may attach a text as UserState, and that text replaces the automatic header.
        If Not IsNothing(e.UserState) Then
            ucProgressBar.SetEntete(e.UserState.ToString)
        End If
    End Sub

    'Récupération du résultat de la bar de chargement
    Private Sub WorkerRunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        Call EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Closes the same way after success, cancellation or an exception in the patch. The
        ' completion arguments are not inspected.
        Me.Close()

    End Sub

    Public Property Patch As PatchCommun

    Public Property Maximum As Integer
End Class
