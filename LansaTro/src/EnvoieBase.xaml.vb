' Zips the local database file and emails it, with a comment, to an address the user types or
' fills in with a preset button. The constructor translates the page, sets up the validate/close
' bar and shows one of two preset grids. Validation checks the address, closes the database,
' compresses it, sends the mail, reopens the database and navigates to an empty page. The database
' must stay closed only while it is being compressed and sent, so every exit after the close
' reopens it.
Imports System.Windows.Input

Public Class EnvoieBase

#Region "New"
    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Traduit la page
        TraduireForm(Me)

        ucBandeauButtons.InitValiderFermer()

        ' Exactly one of the two preset-button grids is visible, chosen by this flag.
        If GestionInterfaces.ApplicationJalveLio.Lornenia Then
            grdLornenia.Visibility = Windows.Visibility.Visible
            grdCaltalin.Visibility = Windows.Visibility.Collapsed
        Else
            grdLornenia.Visibility = Windows.Visibility.Collapsed
            grdCaltalin.Visibility = Windows.Visibility.Visible
        End If

    End Sub
#End Region

#Region "Fermer"
    Private Sub BtnSOLVIVIAClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnSOLVIVIA.Click
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Preset buttons only fill the address field, which the user can still edit before
        ' validating.
        txtEmail.Text = "support@editeur.example"
    End Sub

    Private Sub BtnRenvevanClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnRenvevan.Click
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        txtEmail.Text = "helpdesk@groupe-client.example"
    End Sub

    Private Sub BtnLorneniaClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnLornenia.Click
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        txtEmail.Text = "contact@partenaire.example"
    End Sub
#End Region

#Region "Valider"
    Private Sub BtnValiderClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' This check runs before the database is closed, so returning here leaves nothing to
        ' restore.
        If Not VerifieAdresseCourriel(txtEmail.Text) Then
            MsgBox(Traduire("Email incorrect !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Return
        End If

        Mouse.OverrideCursor = Cursors.Wait

        Dim strNomBaseZip As String
        Dim strRepBaseZip As String

        ' The file is closed so it can be compressed. The compression-failure path and the normal
        ' path both reopen it.
        CloseBaseSandifeed()

        ' This strips the last four characters, such as the extension: "X.SDF" becomes "X", giving
        ' "X.ZIP" beside the base.
        strNomBaseZip = Left(NOM_BASE, Len(NOM_BASE) - 4)
        strRepBaseZip = REPERTOIRE_BASE & "\" & strNomBaseZip & ".ZIP"

        '22/09/2009
        'test changement extension .SDF ==> .ZIP
        If Not CompressFile(REPERTOIRE_BASE & "\" & NOM_BASE, strRepBaseZip, "", True) Then
            ' If writing beside the database fails, the archive is retried in the temp folder.
            strRepBaseZip = REP_TEMP & "\" & strNomBaseZip & ".ZIP"
            If Not CompressFile(REPERTOIRE_BASE & "\" & NOM_BASE, strRepBaseZip, "", True) Then
                Mouse.OverrideCursor = Cursors.Arrow
                MsgBox(Traduire("Erreur lors de la compression de la base !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                OpenBaseSandifeed(False)
                Return
            End If
        End If

        ' If the send fails, no message is shown, but the cursor is still reset, the database
        ' reopened and the page left.
        If EnvoieMessageParMail(txtEmail.Text, "Envoi base " & NOM_TECHNICIEN_BASE, txtCommentaire.Text, strRepBaseZip, False, False) Then
            MsgBox(Traduire("Envoi terminé !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
        End If
        Mouse.OverrideCursor = Cursors.Arrow

        OpenBaseSandifeed(False)

        Me.NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
    End Sub
#End Region

#Region "Fermer"
    Private Sub BtnFermerClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Me.NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
    End Sub
#End Region

End Class
