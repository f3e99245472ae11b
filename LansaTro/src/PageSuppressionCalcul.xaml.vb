' Code-behind for a page that archives, deletes or recovers calculations. The constructor
' configures the banner buttons and four calculation-list controls, collects their views into the
' shared `_view`, and binds `_view` as the page's DataContext. The archive, delete and recover
' buttons share one handler: it asks for confirmation, then runs `_view.EffectuerAction` on a
' BackgroundWorker that feeds the progress bar. When the worker completes, any error is shown, the
' locks panel opens if some elements were not deleted, and the lists are refreshed. The other
' handlers open and close the info and locks panels, and show only the banner button that matches
' the view's active action.
Imports System.ComponentModel

''' <summary>
''' Classe de la vue de la page gérant la page
''' </summary>
Public Class PageSuppressionCalcul

    ''' <summary>
    ''' Shared state for every handler; `WithEvents` is what lets `_view_ActionSupressionChanged`
    ''' receive the view's event.
    ''' </summary>
    Private WithEvents _view As New SuppressionCalculView
    ''' <summary>
    ''' Replaced by a new instance for each action and set to Nothing once that action completes.
    ''' </summary>
    Private worker As New BackgroundWorker

    Sub New()
        InitializeComponent()
        GestionApplication.TraduireForm(Me)

        ucBandeauButtons.InitFermer()

        ucBandeauButtons.AfficherBtnInfo()

        ucCalculsAArchiver.SetCalculsAArchiver()
        ucCalculsARecuperer.SetCalculsARecuperer()
        ucCalculsASupprimer.SetCalculsASupprimer()
        ucCalculsASupprimerDefinitivement.SetCalculsASupprimerDefenitivement()

        ' The list controls are configured first, and only then are their views registered on
        ' `_view` and the tab change validated.
        _view.Init()

        _view.ListeSubViews.Add(ucCalculsAArchiver.GetView)

        _view.ListeSubViews.Add(ucCalculsASupprimer.GetView)

        _view.ListeSubViews.Add(ucCalculsARecuperer.GetView)

        _view.SubViewSupression = ucCalculsASupprimerDefinitivement.GetView


        _view.ValiderChangementOnglet()


        ' Bound last, once `_view` holds all its sub-views.
        Me.DataContext = _view
    End Sub

    Private Sub BtnInformationCalculClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnInformationClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim Calcul As Calcul = _view.RenvoieRationSelectionne

        ' With no calculation selected, a message is shown and the info panel stays closed.
        If (Not IsNothing(Calcul)) Then
            _view.ActiverInfo()

            ucInformationCalcul.Init(Calcul)
        Else
            FunctionsApplication.MsgBox(TraitementChaines.Traduire("Choisissez d'abord un calcul !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
        End If

    End Sub

    Private Sub UCInformationCalculFermer(sender As Object, e As System.EventArgs) Handles ucInformationCalcul.Fermer
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        _view.DesactiverInfo()

    End Sub

    Private Sub UCVerrousFermer(sender As Object, e As System.EventArgs) Handles ucVerrous.Fermer
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        _view.DesactiverVerrous()
        ' The locks panel is closed first, then the view cleans up its not-deleted elements.
        _view.NettoyerElementsPasSuprrimer()
    End Sub


    ''' <summary>
    ''' `sender` is never read, so which operation runs is decided by the view's active action, not
    ''' by the button clicked.
    ''' </summary>
    Public Sub BtnSupprimerClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnSupprimerClick, ucBandeauButtons.BtnArchiverClick, ucBandeauButtons.BtnRecupererClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If (_view.ValiderAction) Then
            Dim msg As String = _view.RenvoieMessageAction
            Dim ret As MsgBoxResult
            ret = FunctionsApplication.MsgBox(msg, MsgBoxStyle.OkCancel, Nothing)
            If ret = MsgBoxResult.Ok Then
                ucProgressBar.NettoyerProgressBar()
                ucProgressBar.SetPatience(_view.RenvoieMessagePatience)
                ' Values reported by the worker go straight to `SetPbValue`, so they are read
                ' against this maximum.
                ucProgressBar.SetMax(_view.GetQuantiteAction)
                ' A fresh worker per run keeps handlers from an earlier run from piling up on the
                ' same instance.
                worker = New BackgroundWorker
                ' Required because the view calls `ReportProgress` on the worker it is given;
                ' without this, that call throws an InvalidOperationException.
                worker.WorkerReportsProgress = True
                AddHandler worker.DoWork, _
                Sub() _view.EffectuerAction(worker)
                AddHandler worker.ProgressChanged, AddressOf WorkerProgressChanged
                AddHandler worker.RunWorkerCompleted, AddressOf WorkerRunWorkerCompleted
                ' In WPF, ProgressChanged and RunWorkerCompleted are raised on the UI thread that
                ' started the worker, so those handlers may touch controls.
                worker.RunWorkerAsync()

            End If
        Else
            FunctionsApplication.MsgBox(TraitementChaines.Traduire("Choisissez d'abord un calcul !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
        End If
    End Sub
    Private Sub BtnFermerClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' The flag chooses between a new `CalculVide` page and the page returned by
        ' `RenvoiePageVide`.
        If (Declarations.GestionInterfaces.ApplicationJalveLio.Icownic) Then
            NavigationService.Navigate(New CalculVide)
        Else
            NavigationService.Navigate(Declarations.GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
        End If

    End Sub
    Private Sub _view_ActionSupressionChanged() Handles _view.ActionSupressionChanged

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' All three buttons are hidden first; if the action matches no Case, none is shown.
        ucBandeauButtons.CacherBtnArchiver()
        ucBandeauButtons.CacherBtnSupprimer()
        ucBandeauButtons.CacherBtnRecuperer()

        Select Case _view.ActionSuppressionActive
            Case ActionSuppressionEnum.Archiver
                ucBandeauButtons.AfficherBtnArchiver()
            Case ActionSuppressionEnum.Recuperer
                ucBandeauButtons.AfficherBtnRecuperer()
            Case ActionSuppressionEnum.Supprimer
                ucBandeauButtons.AfficherBtnSupprimer()
        End Select

    End Sub

    Private Sub WorkerProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ucProgressBar.SetPbValue(e.ProgressPercentage)
        ucProgressBar.UpdateEnteteAuto()

        ' A UserState, when present, replaces the header just set by `UpdateEnteteAuto`.
        If (Not IsNothing(e.UserState)) Then
            ucProgressBar.SetEntete(e.UserState.ToString)
        End If


    End Sub

    Private Sub WorkerRunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        _view.DesactiverPb()

        ' An exception raised in `EffectuerAction` arrives here as `e.Error`; after the message,
        ' the locks check and list refresh still run.
        If (Not IsNothing(e.Error)) Then
            FunctionsApplication.MsgBox(e.Error.Message, MsgBoxStyle.OkOnly, Nothing)
        End If

        worker = Nothing

        ValiderVerrous()

        _view.RafraichitListesCalcul()

    End Sub

    Private Sub ValiderVerrous()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' For example, if two calculations could not be handled, the count is 2, so `ucVerrous`
        ' receives the list and the locks panel is activated.
        If (_view.GetQuantiteElementsPasSupprime > 0) Then
            ucVerrous.Init(_view.GetListeElementsPasSupprime)

            _view.ActiverVerrous()
        End If

    End Sub
End Class
