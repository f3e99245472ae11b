' A WPF dialog where the user sets a name and picks an icon, a logo and a banner image. Each
' chosen file is previewed at once but kept in a pending field. Pressing Valider copies the
' pending paths into the public properties and raises Valider. Fermer is raised without changing
' them. ChangerImage wraps an OpenFileDialog and returns an empty string on cancel or error, which
' every caller treats as no change.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Win32

Partial Public Class AjouterLogo


    Event Fermer As EventHandler
    Event Valider As EventHandler

    ''' <summary>
    ''' Each image has a committed path, exposed by a read-only property, and a matching Tmp path
    ''' filled by the Changer handlers; an empty Tmp path means nothing is pending.
    ''' </summary>
    Private _cheminIcone As String = ""
    Private _cheminIconeTmp As String = ""
    Private _cheminLogo As String = ""
    Private _cheminLogoTmp As String = ""
    Private _cheminBandeau As String = ""
    Private _cheminBandeauTmp As String = ""

    Public ReadOnly Property CheminIcone As String
        Get
            Return _cheminIcone
        End Get
    End Property

    Public ReadOnly Property CheminLogo As String
        Get
            Return _cheminLogo
        End Get
    End Property

    Public ReadOnly Property CheminBandeau As String
        Get
            Return _cheminBandeau
        End Get
    End Property


    Public Sub New()
        InitializeComponent()
        ucBandeauButtons.InitValiderFermer()
        txtNom.Text = LOGO_SOCIETE
    End Sub

    ''' <summary>
    ''' Writes the committed paths directly and leaves the Tmp fields untouched, so a selection made
    ''' before this call is still applied by a later Valider.
    ''' </summary>
    Public Sub SetLogo(ByVal nom As String, ByVal imageIcone As String, ByVal imageLogo As String, imageBandeau As String)
        txtNom.Text = nom

        imgIcone.Source = LoadImageFromFile(imageIcone)
        _cheminIcone = imageIcone

        imgLogo.Source = LoadImageFromFile(imageLogo)
        _cheminLogo = imageLogo

        imgBandeau.Source = LoadImageFromFile(imageBandeau)
        _cheminBandeau = imageBandeau
    End Sub
    Private Sub BtnFermerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Committed paths stay as they were, so the caller sees none of the pending choices,
        ' although the previews keep showing them.
        RaiseEvent Fermer(sender, e)
    End Sub

    Sub BtnValiderClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Only non-empty pending paths win. For example, if just the logo was changed, the icon
        ' and banner keep the values given to SetLogo.
        If _cheminBandeauTmp <> "" Then _cheminBandeau = _cheminBandeauTmp
        If _cheminIconeTmp <> "" Then _cheminIcone = _cheminIconeTmp
        If _cheminLogoTmp <> "" Then _cheminLogo = _cheminLogoTmp

        RaiseEvent Valider(sender, e)
    End Sub

    Private Sub BtnChangerIconeClick(sender As Object, e As RoutedEventArgs) Handles btnChangerIcone.Click
        ' Only .ico files are offered. The app icons folder is used as the start folder only when
        ' the REP_INI branch in ChangerImage is not taken.
        Dim _tmpCheminIcone As String = ChangerImage("Icônes (*.ico)|*.ico", REP_APPLI & "/Images/AppIcons/")

        If _tmpCheminIcone <> "" Then
            _cheminIconeTmp = _tmpCheminIcone
            imgIcone.Source = LoadImageFromFile(_cheminIconeTmp)
        End If
    End Sub

    Private Sub BtnChangerLogoClick(sender As Object, e As RoutedEventArgs) Handles btnChangerLogo.Click
        ' No start folder is passed, so the dialog opens in REP_INI or in its own default.
        Dim _tmpCheminLogo As String = ChangerImage("Images (*.png *.jpg)|*.png;*.jpg")

        If _tmpCheminLogo <> "" Then
            _cheminLogoTmp = _tmpCheminLogo
            imgLogo.Source = LoadImageFromFile(_cheminLogoTmp)
        End If
    End Sub

    Private Sub BtnChangerBandeauClick(sender As Object, e As RoutedEventArgs) Handles btnChangerBandeau.Click
        Dim _tmpCheminBandeau As String = ChangerImage("Images (*.png *.jpg)|*.png;*.jpg")

        If _tmpCheminBandeau <> "" Then
            _cheminBandeauTmp = _tmpCheminBandeau
            imgBandeau.Source = LoadImageFromFile(_cheminBandeauTmp)
        End If
    End Sub

    Private Function ChangerImage(ByVal filter As String, Optional initial As String = "") As String
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim openDlg As New OpenFileDialog

        Try

            openDlg.Filter = filter
            openDlg.FilterIndex = 0
            openDlg.Multiselect = False
            openDlg.Title = Traduire("Sélectionner l'image")

            'Preselection du répertoire (pour les nouveau fichier au changement pays ou ajout pays)
            If REP_APPLI <> "" And Directory.Exists(REP_INI) Then
                ' Whenever REP_APPLI is non-empty and REP_INI exists, REP_INI overrides the
                ' caller's initial folder.
                openDlg.InitialDirectory = System.IO.Path.GetFullPath(REP_INI)
            Else
                If initial <> "" Then
                    openDlg.InitialDirectory = System.IO.Path.GetFullPath(initial)
                End If
            End If

            ' ShowDialog returns a nullable Boolean; a cancel gives False and falls through to the
            ' empty result.
            If openDlg.ShowDialog Then

                ' These are the dialog's validation options, True by default, not checks on the
                ' chosen file; with defaults the file name is returned.
                If openDlg.CheckPathExists Then
                    If openDlg.CheckFileExists Then
                        Try
                            Return openDlg.FileName
                        Catch ex As Exception
                            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())

                            Return ""
                        End Try
                    End If
                End If
            End If

            Return ""
        Catch ex As Exception
            ' Any failure while setting up or showing the dialog is logged, and the method returns
            ' an empty path.
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try

        Return ""

    End Function
End Class
