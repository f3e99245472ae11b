' Runs the startup splash window. The constructor loads INI settings and shows the configured logo
' and icon. Once the content has rendered, the handler checks the password and system date, loads
' the database and documentation, runs backups, update and data checks, then opens Accueil and
' closes itself. Steps share module-level globals such as REP_APPLI, PARAM_BASE and the technician
' names. Order matters: the backup step reads PARAM_BASE dates only after ChargerBase has run.
Imports System.Windows

Partial Public Class Demarrage
    Inherits System.Windows.Window

    Public Sub New()
        InitializeComponent()
        ' When ParcourirProjet is true the constructor stops here, so no INI loading, logo or icon
        ' change happens during construction.
        If ParcourirProjet Then
            Exit Sub
        End If
        EcritLog("Cacher logo")
        txtMessage.Visibility = Visibility.Collapsed
        CacherLogo()
        GestionInterfaces.ValiderVersionLancee()
        Using lanceur As New LancementApplicationManager
            lanceur.ChargerINI()
        End Using
        EcritLog("AfficherLogoApplication")
        AfficherLogoApplication()
        EcritLog("ChangerIconeApplication")
        ChangerIconeApplication(Me)

        ' Pumps pending messages so the splash repaints before the slower startup work begins.
        System.Windows.Forms.Application.DoEvents()

        EcritLog("Show")
    End Sub

    Private Sub VerifieDateSdifeed()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Only a clock earlier than DATE_PASSWORD triggers this path: a warning,
        ' CAUSE_PASSWORD_ERRONE set to 3, a modal DateSandifeed screen, then End terminates the
        ' process. Otherwise nothing happens.
        If Date.Now < DATE_PASSWORD Then
            MsgBox(TradSansBase("Vous ne devez pas changer la date système si vous voulez pouvoir lancer cette application!"), MsgBoxStyle.OkOnly, Nothing)
            CAUSE_PASSWORD_ERRONE = 3
            Dim EcranDate As New DateSandifeed
            EcranDate.Init(Me)
            Dim Fenetre As New WindowVide With {.Owner = Me, .Content = EcranDate}
            Fenetre.ShowDialog()
            End
        End If
    End Sub

    Private Sub CacherLogo()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        imgLogo.Visibility = Visibility.Collapsed
    End Sub

    Private Sub AfficherLogoApplication()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        CacherLogo()
        GestionInterfaces.InitLogoParIni()
        With GestionInterfaces.ApplicationJalveLio
            Dim logoPath As String = REP_APPLI & .GetLogoPath
            ' Dir returns an empty string for a missing file, so an absent logo leaves the image
            ' collapsed rather than attempting a load.
            If Dir(logoPath) <> "" Then
                imgLogo.Source = LoadImageFromFile(logoPath)
                imgLogo.Visibility = Visibility.Visible
            Else
                imgLogo.Visibility = Visibility.Collapsed
            End If
        End With
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' ContentRendered fires after the first render, so the splash is visible while the long steps
    ''' below run inside one LancementApplicationManager, which is disposed at End Using.
    ''' </summary>
    Private Sub Demarrage_ContentRendered(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ContentRendered
        Me.Show()
        ValiderPWD()
        Using GestionnaireInitialisation As New LancementApplicationManager
            GestionnaireInitialisation.ChargerBase()
            EcritLog("AfficherLogoApplication")
            ' The Loaded handler collapsed the logo again after the constructor, so this call
            ' shows it once more, now after ChargerBase.
            AfficherLogoApplication()
            EcritLog("ChangerIconeApplication")
            ChangerIconeApplication(Me)
            System.Windows.Forms.Application.DoEvents()
            GestionnaireInitialisation.ChargerDocumentation()
            GestionnaireInitialisation.ChargerSauvegardeBase()
            SauvegardeBaseAutomatique()
            GestionnaireInitialisation.VerifierBaseManager()
            VerifierMAJAppuis()
            GestionnaireInitialisation.VerifierCoherenceDonnees(Me)
            GestionBase.OpenBaseSandifeed(False)
        End Using
        Dim MenuIcownic As MenuIcownicView
        MenuIcownic = MenuIcownicView.Instance
        MenuIcownic.MenuView = Visibility.Visible
        ' Set only after every startup step succeeded; Accueil is shown before this window closes.
        APPLICATION_LANCEE = True
        Dim ecran As New Accueil
        ecran.Show()
        EcritLog("Accueil")
        Close()
    End Sub

    Private Sub ValiderPWD()
        System.Windows.Forms.Application.DoEvents()
        EcritLog("VerifiePasswordSdifeed")
        ' With SERVICE_RUMINANT false, a failed password check ends the process and the date check
        ' follows; with it true both are skipped. The SignalerPwd alarm runs in either case.
        If Not SERVICE_RUMINANT Then
            If Not VerifiePasswordSdifeed() Then
                End
            End If
        End If

        If Not SERVICE_RUMINANT Then
            VerifieDateSdifeed()
        End If

        If SignalerPwd() Then
            Dim EcranAlarme As New AlarmPwd
            EcranAlarme.Init(Me)
            Dim Fenetre As New WindowVide With {.Owner = Me, .Content = EcranAlarme}
            Fenetre.ShowDialog()
        End If
        EcritLog("Contrôle si base présente.")
    End Sub

    Private Sub VerifierMAJAppuis()
        EcritLog("VerifierMAJAppuis")
        ' Reset before the call so a stale true cannot start a download; the returned list is
        ' passed unchanged to RecupererMAJAppuis.
        AppuisARecuperer = False
        Dim ListeMAJAppuis As String = GestionMAJAppuis.VerifierMAJAppuis(False)
        If AppuisARecuperer Then
            txtMessage.Visibility = Visibility.Visible
            txtMessage.Text = Traduire("RECUPERATION DES APPUIS SUR INTERNET, PATIENTEZ SVP...", False, False, "")
            System.Windows.Forms.Application.DoEvents()
            ' DoEvents plus UpdateLayout lets the message paint before the blocking download.
            Me.UpdateLayout()
            GestionMAJAppuis.RecupererMAJAppuis(ListeMAJAppuis)
            txtMessage.Visibility = Visibility.Collapsed
            System.Windows.Forms.Application.DoEvents()
            Me.UpdateLayout()
        End If
    End Sub

    Private Sub SauvegardeBaseAutomatique()

        If Not DEVELOPPEUR Then
            ' Example: local backup 10 days old, internet backup 3 days old gives 10 > 7, so the
            ' block runs, compacts, makes the local backup and skips the internet one. Compaction
            ' runs whether or not the message is shown.
            If DateDiff("d", PARAM_BASE.Date_derniere_sauvegarde, Date.Now) > 7 Or
               DateDiff("d", PARAM_BASE.Date_derniere_sauvegarde_internet, Date.Now) > 7 Then
                If CONNEXION_ADSL_OUVERTE And
                    NOM_TECHNICIEN_BASE = NOM_TECHNICIEN_INI And ECRITURE_FTP Then
                    txtMessage.Visibility = Visibility.Visible
                    txtMessage.Text = Traduire("SAUVEGARDE AUTOMATIQUE DE LA BASE EN COURS, PATIENTEZ SVP...", False, False, "")
                End If
                System.Windows.Forms.Application.DoEvents()
                Me.UpdateLayout()

                'Compactage de la base 
                CompacterBase(False)
                'Sauvegarde base dans repertoire backupauto et internet

                If DateDiff("d", PARAM_BASE.Date_derniere_sauvegarde, Date.Now) > 7 Then
                    SauvegardeAutomatiqueBase(False)
                End If
                If NOM_TECHNICIEN_BASE = NOM_TECHNICIEN_INI Then
                    ' The internet backup needs matching technician names and an open connection,
                    ' but not ECRITURE_FTP, which only gates the message.
                    If DateDiff("d", PARAM_BASE.Date_derniere_sauvegarde_internet, Date.Now) > 7 And
                        CONNEXION_ADSL_OUVERTE Then
                        SauvegardeAutomatiqueBase(True)
                    End If
                End If
                txtMessage.Visibility = Visibility.Collapsed
                System.Windows.Forms.Application.DoEvents()
                Me.UpdateLayout()
            End If
        End If
    End Sub

    Private Sub DemarrageLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        imgLogo.Visibility = Visibility.Collapsed
        txtMessage.Visibility = Visibility.Collapsed
    End Sub

End Class
