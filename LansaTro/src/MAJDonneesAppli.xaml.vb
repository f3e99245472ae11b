' Lets the user choose which data to send (translation, application, rename), then validates,
' checks access and sends each choice in turn. The constructor decides which checkboxes are
' visible. The validate handler builds a list of IEnvoieMAJDonnees senders from the ticked boxes.
' It then checks the write URL and each sender's access before calling EnvoieMAJ on each sender in
' the list. DoEvents keeps the page repainting while this work runs on the UI thread.
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading

Partial Public Class MAJDonneesAppli
    Inherits Page

    ''' <summary>
    ''' Every checkbox starts unticked, and the schema and installer boxes are always hidden.
    ''' Application and rename are shown only when DEVELOPPEUR is true, and translation is hidden
    ''' when ApplicationJalveLio.Icownic is true.
    ''' </summary>
    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        ucBandeauButtons.InitValiderFermer()
        GestionApplication.TraduireForm(Me)
        chkSchema.IsChecked = False
        chkTraduction.IsChecked = False
        chkApplication.IsChecked = False
        chkInstaller.IsChecked = False
        chkRenommer.IsChecked = False
        chkInstaller.Visibility = Windows.Visibility.Collapsed
        chkSchema.Visibility = Windows.Visibility.Collapsed
        If Not DEVELOPPEUR Then
            chkApplication.Visibility = Windows.Visibility.Collapsed
            chkRenommer.Visibility = Windows.Visibility.Collapsed
        End If
        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            chkTraduction.Visibility = Windows.Visibility.Collapsed
        End If
        lblMessage.Visibility = Windows.Visibility.Collapsed
        pbUpload.Visibility = Windows.Visibility.Collapsed
    End Sub

    Private Sub BtnValiderClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' At least one box must be ticked before anything is validated or sent.
        If Not chkSchema.IsChecked And Not chkTraduction.IsChecked And Not chkApplication.IsChecked And Not chkInstaller.IsChecked And Not chkRenommer.IsChecked Then
            FunctionsApplication.MsgBox(TraitementChaines.Traduire("Choisissez un élement au moins !"))
        Else
            'Deux cas
            'Cas 1 : Une traduction à envoyer
            ' => faut la valider avant
            Dim listeEnvoieMAJ As List(Of IEnvoieMAJDonnees) = New List(Of IEnvoieMAJDonnees)
            ' Each ticked choice is validated before any network work. One refusal leaves the
            ' handler with nothing sent. The order here (translation, application, rename) is also
            ' the order of sending.
            If chkTraduction.IsChecked Then
                Dim envoieMAJ As EnvoieMAJTraduction = New EnvoieMAJTraduction
                If Not envoieMAJ.ValiderEnvoie() Then
                    Exit Sub
                Else
                    listeEnvoieMAJ.Add(envoieMAJ)
                End If
            End If
            'Cas 2 : Une application ou une schema
            If chkApplication.IsChecked Then
                Dim envoieMAJ As EnvoieMAJApplication = New EnvoieMAJApplication
                If Not envoieMAJ.ValiderEnvoie() Then
                    Exit Sub
                Else
                    listeEnvoieMAJ.Add(envoieMAJ)
                End If
            End If
            If chkRenommer.IsChecked Then
                Dim envoieMAJ As EnvoieMAJRenommer = New EnvoieMAJRenommer
                If Not envoieMAJ.ValiderEnvoie() Then
                    Exit Sub
                Else
                    listeEnvoieMAJ.Add(envoieMAJ)
                End If
            End If

            lblMessage.Text = TraitementChaines.Traduire("Contrôle ftp en cours...")
            lblMessage.Visibility = Windows.Visibility.Visible
            ' Forces layout so the status message is up to date before the synchronous check below
            ' blocks the UI thread.
            UpdateLayout()
            ' An empty string from ControleURLAccessibleEcriture counts as an unreachable site and
            ' stops the whole send.
            If Connexion.ControleURLAccessibleEcriture(URLEcriture.SolviviaNouveau) = "" Then
                lblMessage.Visibility = Windows.Visibility.Collapsed
                FunctionsApplication.MsgBox(TraitementChaines.Traduire("Le site FTP n'est pas accessible, impossible de continuer !"))
                Exit Sub
            Else
                ' The wait cursor and disabled buttons stop a second click or closing the page
                ' mid-send. Every exit below restores them.
                Mouse.OverrideCursor = Cursors.Wait
                ucBandeauButtons.btnValider.IsEnabled = False
                ucBandeauButtons.btnFermer.IsEnabled = False

                For Each envoieMAJ As IEnvoieMAJDonnees In listeEnvoieMAJ
                    ' All senders are checked before any of them sends. A single failure therefore
                    ' aborts with nothing uploaded.
                    If Not envoieMAJ.ControleAccessibilite Then
                        Mouse.OverrideCursor = Cursors.Arrow
                        lblMessage.Visibility = Windows.Visibility.Collapsed
                        ucBandeauButtons.btnValider.IsEnabled = True
                        ucBandeauButtons.btnFermer.IsEnabled = True
                        FunctionsApplication.MsgBox(TraitementChaines.Traduire("Le site FTP n'est pas accessible, impossible de continuer !"))
                        Exit Sub
                    End If
                Next
                lblMessage.Text = TraitementChaines.Traduire("Envoi en cours...")
                stkChoixEnvoie.Visibility = Windows.Visibility.Collapsed
                DoEvents()
                ' Sends run one after another on the UI thread. Calling DoEvents after each one
                ' lets the status text repaint between them.
                For Each envoieMAJ As IEnvoieMAJDonnees In listeEnvoieMAJ
                    envoieMAJ.EnvoieMAJ()
                    DoEvents()
                Next
                Mouse.OverrideCursor = Cursors.Arrow
                stkChoixEnvoie.Visibility = Windows.Visibility.Visible
                ucBandeauButtons.btnValider.IsEnabled = True
                ucBandeauButtons.btnFermer.IsEnabled = True
                lblMessage.Visibility = Windows.Visibility.Collapsed
                FunctionsApplication.MsgBox(TraitementChaines.Traduire("Envoi effectué !"))
            End If

        End If
    End Sub

    ''' <summary>
    ''' Invoking an empty action at ContextIdle priority blocks until the dispatcher has handled all
    ''' higher-priority work, such as layout and rendering. This lets the window refresh during long
    ''' synchronous code.
    ''' </summary>
    Public Sub DoEvents()
        Dispatcher.Invoke(New System.Action(Function() Nothing), DispatcherPriority.ContextIdle, Nothing)
    End Sub

    Private Sub BtnFermerClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Closing replaces this page with the blank page supplied by ApplicationJalveLio rather
        ' than going back in history.
        NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
    End Sub

End Class
