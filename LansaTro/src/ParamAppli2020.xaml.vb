' Implements the application settings page: the constructor builds a ParamAppliView, binds it as
' DataContext and fills the backup sync controls from global settings. The user and owner are
' picked through the ucPwdUtilisateur overlay, and changing the region reloads the logo and
' regional module lists. Saving runs Valider first, then EnregistrerModifications writes each
' changed value to the registry, the INI file or the database, and updates the matching globals.
' Every way out (the close button, navigating away, closing the host window) goes through
' BtnFermerClick. The Abandonner flag is raised just before the page leaves on its own, so those
' handlers do not ask the user again.
Imports Microsoft.Win32
Imports System.IO
Imports System.Security.Permissions
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Navigation

Partial Public Class ParamAppli2020

    ''' <summary>
    ''' Assigned in the Loaded handler so its Navigating event is handled. It is cleared once a
    ''' navigation has been allowed, so later navigations are not intercepted.
    ''' </summary>
    Private WithEvents Navigation As NavigationService
    ''' <summary>
    ''' Owner code at construction, or CODE_TECHNICIEN_BASE when the view has no owner.
    ''' </summary>
    Dim technicienAvant As Integer
    Dim regionAvant As Integer
    ''' <summary>
    ''' Code of the last user picked through the password overlay; passed to
    ''' RafraichitPaysRegionTechnicien when the owner changes.
    ''' </summary>
    Dim codeUtilisateurChoisi As Integer = CODE_TECHNICIEN_INI
    Dim codeProprietaireChoisi As Integer = CODE_TECHNICIEN_BASE
    ''' <summary>
    ''' Set by Init. When not Nothing, the save and close paths close the hosting Window instead of
    ''' navigating to the empty page.
    ''' </summary>
    Dim ParentPage As Object
    ''' <summary>
    ''' Captured in Loaded as the parent Window so its Closing event reaches FormeClosing.
    ''' </summary>
    Private WithEvents Win As Window
    ''' <summary>
    ''' Raised just before this page closes or navigates itself, so BtnFermerClick and FormeClosing
    ''' return at once instead of asking again.
    ''' </summary>
    Private Abandonner As Boolean = False
    Private view As ParamAppliView
    ''' <summary>
    ''' True while ChkOligoChecked sets chkOligo.IsChecked itself, so the Checked or Unchecked event
    ''' this raises returns immediately.
    ''' </summary>
    Private _oligoChanged As Boolean = False
    ''' <summary>
    ''' Reset to False before the CristalSystem dialog opens and read after it closes; only True
    ''' keeps chkOligo checked.
    ''' </summary>
    Private _pwdBon As Boolean

    Public Sub New()
        InitializeComponent()

        ucBandeauButtons.InitValiderFermer()

        TraduireForm(Me)

        MiseAJourAffichageBoutonAction()
        ' The view must exist before ChargerParametres, which refreshes it and binds it as
        ' DataContext.
        Me.view = New ParamAppliView()
        ChargerParametres()
        ChargerBackup()
        ' Cleared here, so neither save nor close asks about an interrupted download until
        ' something sets the flag.
        ChargementEnCours = False
        UnenabledBorder.Visibility = Windows.Visibility.Collapsed
        grdAjouterLogo.Visibility = Windows.Visibility.Collapsed
        If Not IsNothing(view.Proprietaire) Then
            technicienAvant = view.Proprietaire.Code_technicien
        Else
            technicienAvant = CODE_TECHNICIEN_BASE
        End If
        regionAvant = CODE_REGION_BASE
        chkArchivageCalcul.Visibility = Windows.Visibility.Visible
        ' The backup sync grid is shown only in developer mode.
        If DEVELOPPEUR Then
            grdBackup.Visibility = Windows.Visibility.Visible
        Else
            grdBackup.Visibility = Windows.Visibility.Collapsed
        End If
        ' The Application tab is shown first; the tab headers below switch grids through
        ' CacherGrids.
        grdApplication.Visibility = Windows.Visibility.Visible
        grdRationnement.Visibility = Windows.Visibility.Collapsed
        ' Sets the initial visibility of btnAttribuer from the bound user and owner.
        ValiderUserProprietaire()
    End Sub

    Public Sub Init(page As Object)
        EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Me.ParentPage = page
    End Sub

    ''' <summary>
    ''' Fills lvChoixModules for the selected region. Only module 1 is kept, and only when the
    ''' region has it selected; its check state is then replaced by whether LISTE_MODULES contains
    ''' it. For example, if the region selects module 1 and LISTE_MODULES is empty, module 1 is
    ''' listed unchecked. If the region does not select it, the list is empty.
    ''' </summary>
    Public Sub ChargerModules()
        EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        ' No regional modules are handled when Icownic is set.
        If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then Exit Sub
        If Not PUBLICATION_CDC_EVREMEX Then
            grdModulesRegionaux.Visibility = Windows.Visibility.Collapsed
        Else
            grdModulesRegionaux.Visibility = Windows.Visibility.Visible
            Try
                grdModulesRegionaux.Visibility = Windows.Visibility.Visible
                ' With no region chosen, the module grid is hidden.
                If Not IsNothing(cboRegion.SelectedItem) Then
                    Dim liste As List(Of ModuleRegionalRegion) = ModuleRegionalViewModel.GetListeElementsByCodeRegion(cboRegion.SelectedItem.Code_region)

                    Dim liste2 As New List(Of ModuleRegionalRegion)()
                    For Each m As ModuleRegionalRegion In liste
                        If m.Code_module_regional = 1 Then
                            If (m.Etat.EstSelectionne) Then
                                m.Etat.EstSelectionne = False
                                For Each mod1 As Integer In LISTE_MODULES
                                    If (mod1 = m.Code_module_regional) Then
                                        m.Etat.EstSelectionne = True
                                    End If
                                Next
                                liste2.Add(m)
                            End If
                        End If
                    Next
                    ' EnregistrerModifications reads the checked state back from this ItemsSource.
                    lvChoixModules.ItemsSource = liste2
                Else
                    grdModulesRegionaux.Visibility = Windows.Visibility.Collapsed
                End If
            Catch ex As Exception
                ' On error the grid stays visible with its previous list.
                Logger.ErrorMessage(ex, Reflection.MethodInfo.GetCurrentMethod())
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The check state lives in the bound ModuleRegionalRegion.Etat and is read on save, not here.
    ''' </summary>
    Private Sub LigneModuleCheckedChanged(sender As Object, e As RoutedEventArgs)
        EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())

        Dim module1 As ModuleRegionalRegion = sender
    End Sub

    Private Sub ChargerParametres()
        EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Try
            ' Refreshed before binding so the controls read the loaded values; on error
            ' DataContext stays unset.
            view.Rafraichit()

            Me.DataContext = view
        Catch ex As Exception
            Logger.ErrorMessage(ex, Reflection.MethodInfo.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' Copies the OneDrive and Dropbox settings into the controls. The path panels are collapsed
    ''' when sync is off, and the check handlers toggle them afterwards.
    ''' </summary>
    Private Sub ChargerBackup()
        EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Try
            chkOneDrive.IsChecked = SYNC_ONEDRIVE
            txtCheminOnedrive.Text = CHEMIN_ONEDRIVE

            chkDropbox.IsChecked = SYNC_DROPBOX
            txtCheminDropbox.Text = CHEMIN_DROPBOX

            If Not SYNC_ONEDRIVE Then stpOneDrive.Visibility = Windows.Visibility.Collapsed
            If Not SYNC_DROPBOX Then stpDropbox.Visibility = Windows.Visibility.Collapsed

        Catch ex As Exception
            Logger.ErrorMessage(ex, Reflection.MethodInfo.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' Returns False only when Valider fails, otherwise True. Each changed setting is persisted and
    ''' copied to its global. suppDbx is set when connection, sync, language, centralisation, oligo
    ''' or module settings change.
    ''' </summary>
    Private Function EnregistrerModifications(Optional ByVal sender As Object = Nothing) As Boolean
        EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        If Not Valider() Then Return False
        Dim suppDbx As Boolean
        Dim majLibelles As Boolean

        ' SauvegarderValeurRegistre's return value becomes the global. When the connection is
        ' switched on, the live internet state is checked at once.
        If CONNEXION_ADSL <> chkConnection.IsChecked.Value Then
            EcritLog("Connexion change")
            suppDbx = True

            If chkConnection.IsChecked.Value Then
                majLibelles = True
            End If
            CONNEXION_ADSL = SauvegarderValeurRegistre("APPLICATIONS", "CONNEXION_ADSL", chkConnection.IsChecked.Value)
            If CONNEXION_ADSL Then
                EcritLog("Connexion ADSL")
                CONNEXION_ADSL_OUVERTE = Services.Connexion.GestionConnexion.ConnexionInternetActive()
                EcritLog("Connexion ouverte - " & CONNEXION_ADSL_OUVERTE)
            Else
                CONNEXION_ADSL_OUVERTE = False
            End If
        End If

        If ECRITURE_FTP = chkEcritureFTP.IsChecked.Value Then
            EcritLog("Ecriture ftp change")
            suppDbx = True
            ECRITURE_FTP = SauvegarderValeurRegistre("APPLICATIONS", "ECRITURE_FTP", Not chkEcritureFTP.IsChecked.Value)
        End If

        ' Selections are read before the managers are called; Valider has already ensured country
        ' and region are set.
        Dim technicienActuel As Technicien = view.Proprietaire
        Dim paysActuel As Pays = cboPays.SelectedItem
        Dim regionActuelle As Region = cboRegion.SelectedItem
        ' The user change is validated before the owner change. The owner change also receives the
        ' region, country, logo and centralisation flag.
        UsersManager.ValiderChangementUtilisateurApplication(view.Utilisateur, True)
        UsersManager.ValiderChangementProprietaireBase(technicienActuel, False, regionActuelle, paysActuel, cboLogo.SelectedItem, chkCentralisation.IsChecked.GetValueOrDefault())

        majLibelles = False
        ' These three ASPECT flags are written every time, whether or not they changed.
        CALCUL_AUTOMATIQUE = SauvegarderValeurRegistre("ASPECT", "CALCUL_AUTOMATIQUE", chkCalculAutomatique.IsChecked.Value)
        ARCHIVAGE_CALCUL = SauvegarderValeurRegistre("ASPECT", "ARCHIVAGE_CALCUL", chkArchivageCalcul.IsChecked.Value)
        RATION_MAT = SauvegarderValeurRegistre("ASPECT", "RATION_MAT", chkRationMAT.IsChecked.Value)

        ' Ensures a trailing backslash so later concatenation forms a path, e.g. C:\Temp becomes
        ' C:\Temp\.
        If Right(REP_TEMP, 1) <> "\" Then REP_TEMP &= "\"

        ' Sync flags go to the registry, sync paths to the INI file. Paths are compared as exact
        ' text, so a change of case alone counts as a change.
        If chkOneDrive.IsChecked.GetValueOrDefault() <> SYNC_ONEDRIVE Then
            suppDbx = True
            SYNC_ONEDRIVE = SauvegarderValeurRegistre("APPLICATIONS", "SYNC_ONEDRIVE", chkOneDrive.IsChecked.Value)
        End If
        If txtCheminOnedrive.Text <> CHEMIN_ONEDRIVE Then
            suppDbx = True
            WritePrivateProfileString("APPLICATIONS", "CHEMIN_ONEDRIVE", txtCheminOnedrive.Text, NOM_FICHIER_INI)
            CHEMIN_ONEDRIVE = txtCheminOnedrive.Text
        End If
        If chkDropbox.IsChecked.GetValueOrDefault() <> SYNC_DROPBOX Then
            suppDbx = True
            SYNC_DROPBOX = SauvegarderValeurRegistre("APPLICATIONS", "SYNC_DROPBOX", chkDropbox.IsChecked.Value)
        End If
        If txtCheminDropbox.Text <> CHEMIN_DROPBOX Then
            suppDbx = True
            WritePrivateProfileString("APPLICATIONS", "CHEMIN_DROPBOX", txtCheminDropbox.Text, NOM_FICHIER_INI)
            CHEMIN_DROPBOX = txtCheminDropbox.Text
        End If

        ' A new language is written under PAYS/LANGUE and flags a restart. An unchanged language
        ' refreshes the currency symbol from the selected country instead.
        If Not IsNothing(cboLangue.SelectedItem) Then
            Dim langueSelect As Langue = cboLangue.SelectedItem
            If LANGUE_TXT <> CType(cboLangue.SelectedItem, Langue).Nom Then
                EcritLog("Langue change")
                suppDbx = True
                majLibelles = True
                LANGUE_TXT = langueSelect.Nom
                LANGUE_ABBR = langueSelect.Symbole
                WritePrivateProfileString("PAYS", "LANGUE", LANGUE_TXT, NOM_FICHIER_INI)
            Else
                SYMBOLE_MONETAIRE = RenvoieMonnaiePays(paysActuel.Code_pays).Symbole
            End If
        End If
        ' Centralisation is stored both in the global and in PARAM_APPLI, which is saved through
        ' db.SubmitChanges.
        If CENTRALISATION <> chkCentralisation.IsChecked.Value Then
            EcritLog("Centralisation change")
            suppDbx = True
            CENTRALISATION = CType(chkCentralisation.IsChecked, Boolean)
            PARAM_APPLI.Centralisation = CENTRALISATION
            db.SubmitChanges()
        End If
        If CRISTAL_SYSTEM <> chkOligo.IsChecked.Value Then
            EcritLog("Cristal system change")
            suppDbx = True
            CRISTAL_SYSTEM = chkOligo.IsChecked.Value
            EnregistreDroitCristalSystem(CRISTAL_SYSTEM)
        End If

        ' Collects checked module codes in listeElements order. This order matters because the
        ' comparison with LISTE_MODULES below is positional.
        Dim listeElements As List(Of ModuleRegional) = ModuleRegionalViewModel.GetListeElements()

        Dim listeModules As New List(Of Integer)
        For Each m2 As ModuleRegional In listeElements
            If Not IsNothing(lvChoixModules.ItemsSource) Then
                For Each mr As ModuleRegionalRegion In lvChoixModules.ItemsSource
                    If (mr.Code_module_regional = m2.Code_module_regional) Then
                        If (mr.Etat.EstSelectionne) Then
                            listeModules.Add(mr.Code_module_regional)
                        End If
                    End If
                Next
            End If
        Next
        ' Different counts mean a change, e.g. {1} against an empty list. Equal counts are
        ' compared element by element.
        If listeModules.Count <> LISTE_MODULES.Count Then
            suppDbx = True
        Else
            For i As Integer = 0 To listeModules.Count - 1
                If listeModules(i) <> LISTE_MODULES(i) Then
                    suppDbx = True
                End If
            Next
        End If
        LISTE_MODULES = listeModules
        ' Only module 1 is written to the INI, as MODULE1 = OUI or NON.
        For Each m As ModuleRegional In listeElements
            If m.Code_module_regional = 1 Then
                Dim valeur As String = "NON"
                If LISTE_MODULES.Contains(m.Code_module_regional) Then valeur = "OUI"
                WritePrivateProfileString("MODULE_REGIONAL", "MODULE" & m.Code_module_regional, valeur, NOM_FICHIER_INI)
            End If
        Next
        Dim utilisateurModifie As Boolean = True

        EcritLog("icone a modifier")
        ModifieIcone()
        EcritLog("icone modifie")
        If Not IsNothing(MyMainWindow) Then
            MyMainWindow.ChangerTitle()
            ChangerIconeApplication(MyMainWindow)
            If Not IsNothing(MyMainWindow) And APPLICATION_LANCEE Then
                MyMainWindow.Hide()
                MyMainWindow.Show()
            End If

            ' Abandonner is raised first so this page's Navigating handler lets the move to the
            ' empty page through without prompting; it is lowered again if navigation throws.
            Try
                Abandonner = True
                MyMainWindow.fraCadreCentral.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
                MyMainWindow.pageVide = GestionInterfaces.ApplicationJalveLio.RenvoiePageVide
            Catch
                Abandonner = False
            End Try

            MsgBox(Traduire("Changements enregistrés !"))
            ChangerDroitsDAccess()

            ' At this point majLibelles is True only after a language change. End then terminates
            ' the whole application.
            If majLibelles Then
                MsgBox(Traduire("Relancez l'application pour valider les modifications !"))
                End
            End If
        End If

        ' Global flag telling callers the settings were validated.
        ParamAppliValide = True
        If Not IsNothing(ParentPage) Then
            Abandonner = True
            CType(Parent, Window).Close()
        Else
            ' The navigator is reloaded only when the save came from the validate button; errors
            ' there are ignored.
            If Not IsNothing(sender) Then
                If sender.Equals(ucBandeauButtons.btnValider) Then
                    Abandonner = True
                    Try
                        MyMainWindow.RechargerNavigator()

                    Catch ex As Exception
                    End Try

                End If
            End If
            Abandonner = True
        End If
        Return True
    End Function

    ''' <summary>
    ''' Checks owner, user, country and region in that order; the first missing one shows a message
    ''' and returns False. A country and region pair with no PaysRegion row needs the user's
    ''' confirmation. For example, a region not listed under the chosen country asks the question,
    ''' and answering No cancels the save.
    ''' </summary>
    Private Function Valider() As Boolean
        EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        If Not IsNothing(view.Proprietaire) Then
            If view.Proprietaire.NomPrenom <> NOM_TECHNICIEN_BASE Or NOM_TECHNICIEN_BASE = "" Then
            End If
        Else
            MsgBox(Traduire("Le nom du propriétaire de la base est obligatoire !"))
            Return False
        End If

        If IsNothing(view.Utilisateur) Then
            MsgBox(Traduire("Le nom de l'utilisateur du logiciel est obligatoire !"))
            Return False
        End If
        If IsNothing(cboPays.SelectedItem) Then
            MsgBox(Traduire("Vous devez obligatoirement indiquer le pays !"))
            Return False
        End If
        If IsNothing(cboRegion.SelectedItem) Then
            MsgBox(Traduire("Vous devez obligatoirement indiquer le client !"))
            Return False
        Else
            ' Looks up the PaysRegion rows that link the selected region to the selected country.
            Dim listePaysRegion As List(Of PaysRegion) = (From pr As PaysRegion In db.PaysRegion
                                                            Where pr.Code_region = CType(cboRegion.SelectedItem, Region).Code_region _
                                                            And pr.Code_pays = CType(cboPays.SelectedItem, Pays).Code_pays Select pr).ToList()
            If (listePaysRegion.Count = 0) Then
                If MsgBox(Traduire("Etes-vous sûr du pays choisi (le client n'en fait pas partie) ?"), vbYesNo) = MsgBoxResult.No Then
                    Return False
                End If
            End If
            Return True
        End If
    End Function

    ''' <summary>
    ''' When a download is flagged as running, the user must confirm before saving interrupts it.
    ''' </summary>
    Private Sub BtnEnregistrerClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        If ChargementEnCours Then
            If MsgBox(Traduire("Un téléchargement est en cours, enregistrer maintenant l'interrompra, on continue  ? "), vbYesNo) = MsgBoxResult.No Then
                Exit Sub
            End If
        End If

        EnregistrerModifications(ucBandeauButtons.btnValider)
    End Sub

    ''' <summary>
    ''' Returns True when leaving is allowed. Yes saves first (a failed save returns False), No
    ''' leaves without saving, and Cancel returns False. With btnFermer as sender the page closes or
    ''' navigates itself. Any other sender, such as Me from the Navigating handler, just gets True
    ''' so the pending navigation continues.
    ''' </summary>
    Private Function BtnFermerClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) As Boolean Handles ucBandeauButtons.BtnFermerClick
        EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        If Abandonner Then Return True
        If ChargementEnCours Then
            If MsgBox(Traduire(" Etes-vous sûr de vouloir abandonner le téléchargement en cours ? "), vbYesNo) = MsgBoxResult.No Then
            End If
        End If
        ' Reset before asking; set again only after a successful save.
        ParamAppliValide = False
        Dim result As MsgBoxResult = MsgBox(Traduire("Voulez-vous enregistrer les modifications apportées ?"), vbYesNoCancel)
        If result = MsgBoxResult.Yes Then
            If EnregistrerModifications() Then
                ParamAppliValide = True
                ' Only the close button makes the page leave on its own; other callers perform the
                ' leaving themselves.
                If sender.Equals(ucBandeauButtons.btnFermer) Then
                    If Not IsNothing(ParentPage) Then
                        Abandonner = True
                        CType(Parent, Window).Close()
                        Return True
                    End If
                    If sender.Equals(ucBandeauButtons.btnFermer) Then
                        Abandonner = True
                        If Not IsNothing(Me.NavigationService) Then Me.NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
                    Else
                        Return True
                    End If
                Else
                    Return True
                End If
            Else
                Return False
            End If
        ElseIf result = MsgBoxResult.Cancel Then
            Return False
        End If
        ' Reached after No, or after Yes from the close button without a host window.
        If Not IsNothing(ParentPage) Then
            Abandonner = True
            CType(Parent, Window).Close()
            Return True
        Else
            ' Navigation errors here are ignored, since the answer has already been given.
            If sender.Equals(ucBandeauButtons.btnFermer) Then
                Abandonner = True
                Try
                    Me.NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
                Catch

                End Try
            Else
                Return True
            End If
        End If
        Return True
    End Function

    Private Sub MiseAJourAffichageBoutonAction()
        EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        ucBandeauButtons.MiseAJourAffichageBoutonAction()
    End Sub

    ''' <summary>
    ''' Checking opens CristalSystem in a modal WindowVide owned by the main window, and the box
    ''' stays checked only if _pwdBon was set meanwhile. Unchecking asks for confirmation, and No
    ''' checks it again. Events before Loaded are ignored so binding the initial value opens no
    ''' dialog.
    ''' </summary>
    Private Sub ChkOligoChecked(sender As Object, e As RoutedEventArgs) Handles chkOligo.Checked, chkOligo.Unchecked
        EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        If Not Me.IsLoaded Then Exit Sub
        If _oligoChanged Then Exit Sub
        If e.RoutedEvent.Equals(CheckBox.CheckedEvent) Then
            _pwdBon = False
            Dim fenetre As New CristalSystem()
            fenetre.init(Me)
            Dim fenetreVide = New WindowVide()
            fenetreVide.Owner = MyMainWindow
            fenetreVide.Content = fenetre
            fenetreVide.ShowDialog()
            _oligoChanged = True
            If _pwdBon Then
                chkOligo.IsChecked = True
            Else
                chkOligo.IsChecked = False
            End If
            _oligoChanged = False
        Else
            If Not Me.IsLoaded Then Exit Sub
            _oligoChanged = True
            If MsgBox(Traduire("ATTENTION, si vous décochez cette option, vous ne pourrez plus la recocher, voulez-vous continuer ?"), vbYesNo) = MsgBoxResult.No Then
                chkOligo.IsChecked = True
            End If

            _oligoChanged = False
        End If
    End Sub

    ''' <summary>
    ''' Any navigation away asks BtnFermerClick and is cancelled when it returns False. Once
    ''' allowed, the handler is detached by clearing the field.
    ''' </summary>
    Private Sub NavigationServiceNavigating(sender As Object, e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles Navigation.Navigating
        EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        If Not BtnFermerClick(Me, New RoutedEventArgs()) Then
            e.Cancel = True
            Return
        End If
        Me.Navigation = Nothing
    End Sub

    ''' <summary>
    ''' Passes btnFermer as sender so BtnFermerClick takes the branch that closes the host window
    ''' itself.
    ''' </summary>
    Private Sub FormeClosing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Win.Closing
        EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        If Abandonner Then Exit Sub
        If Not BtnFermerClick(Me.ucBandeauButtons.btnFermer, New RoutedEventArgs()) Then
            e.Cancel = True
        End If

    End Sub

    ''' <summary>
    ''' Assigning these WithEvents fields attaches the Closing and Navigating handlers; this happens
    ''' only once the page is in its host.
    ''' </summary>
    Private Sub ParamAtelierLoaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Me.Win = CType(Me.Parent, Window)
        Me.Navigation = Me.NavigationService
    End Sub

    ''' <summary>
    ''' Each path comes from ucAjouterLogo when it is set. Otherwise the logo and banner are looked
    ''' up under rep_ini by logo name, .jpg before .png. For example, logo X gives rep_ini/X.jpg,
    ''' else rep_ini/X.png, else an empty path. The icon path is built under rep_appli without
    ''' checking that the file exists.
    ''' </summary>
    Private Sub BtnAjouterLogoClick(sender As Object, e As RoutedEventArgs) Handles btnAjouterLogo.Click
        EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Dim cheminLogo As String = ""
        If ucAjouterLogo.CheminLogo <> "" Then
            cheminLogo = ucAjouterLogo.CheminLogo
        Else
            If File.Exists(rep_ini & "/" & cboLogo.SelectedItem & ".jpg") Then
                cheminLogo = rep_ini & "/" & cboLogo.SelectedItem & ".jpg"
            ElseIf File.Exists(rep_ini & "/" & cboLogo.SelectedItem & ".png") Then
                cheminLogo = rep_ini & "/" & cboLogo.SelectedItem & ".png"
            End If
        End If
        Dim cheminIcone As String
        If ucAjouterLogo.CheminIcone <> "" Then
            cheminIcone = ucAjouterLogo.CheminIcone
        Else
            cheminIcone = rep_appli & "/Images/AppIcons/" & cboLogo.SelectedItem & ".ico"
        End If

        Dim cheminBandeau As String = ""
        If ucAjouterLogo.CheminBandeau <> "" Then
            cheminBandeau = ucAjouterLogo.CheminBandeau
        Else
            If File.Exists(rep_ini & "/" & cboLogo.SelectedItem & "_bandeau.jpg") Then
                cheminBandeau = rep_ini & "/" & cboLogo.SelectedItem & "_bandeau.jpg"
            ElseIf File.Exists(rep_ini & "/" & cboLogo.SelectedItem & "_bandeau.png") Then
                cheminBandeau = rep_ini & "/" & cboLogo.SelectedItem & "_bandeau.png"
            End If
        End If

        ucAjouterLogo.SetLogo(cboLogo.SelectedItem, cheminIcone, cheminLogo, cheminBandeau)
        ' Shows the logo editor overlay until it raises Fermer or Valider.
        grdAjouterLogo.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub UcAjouterLogoFermer(sender As Object, e As EventArgs) Handles ucAjouterLogo.Fermer
        grdAjouterLogo.Visibility = Windows.Visibility.Collapsed

        EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
    End Sub

    Private Sub UcAjouterLogoValider(sender As Object, e As EventArgs) Handles ucAjouterLogo.Valider
        EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        grdAjouterLogo.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Any logo change hides the add-logo button.
    ''' </summary>
    Private Sub CboLogoSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboLogo.SelectionChanged
        EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        btnAjouterLogo.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Shows the Dropbox path panel only while sync is checked; OneDrive below works the same way.
    ''' </summary>
    Private Sub ChkDropboxChecked(sender As Object, e As RoutedEventArgs) Handles chkDropbox.Checked, chkDropbox.Unchecked
        EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        If chkDropbox.IsChecked = True Then
            stpDropbox.Visibility = Windows.Visibility.Visible
        Else
            stpDropbox.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    Private Sub ChkOneDriveChecked(sender As Object, e As RoutedEventArgs) Handles chkOneDrive.Checked, chkOneDrive.Unchecked
        EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        If chkOneDrive.IsChecked = True Then
            stpOneDrive.Visibility = Windows.Visibility.Visible
        Else
            stpOneDrive.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' The folder dialog opens at the current path when one is set.
    ''' </summary>
    Private Sub BtnChemindropboxClick(sender As Object, e As RoutedEventArgs) Handles btnChemindropbox.Click
        EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Try
            Using folderDialog As New System.Windows.Forms.FolderBrowserDialog
                folderDialog.Description = Traduire("Selectionner le répertoire de Dropbox")
                If txtCheminDropbox.Text <> "" Then
                    folderDialog.SelectedPath = txtCheminDropbox.Text
                End If
                Dim userClickedOK As System.Windows.Forms.DialogResult = folderDialog.ShowDialog()
                If userClickedOK <> System.Windows.Forms.DialogResult.None Then
                    txtCheminDropbox.Text = folderDialog.SelectedPath
                End If
            End Using
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, Reflection.MethodInfo.GetCurrentMethod())
        End Try
    End Sub

    Private Sub BtnCheminOneDriveClick(sender As Object, e As RoutedEventArgs) Handles btnCheminOneDrive.Click
        EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Try
            Using folderDialog As New System.Windows.Forms.FolderBrowserDialog
                folderDialog.Description = Traduire("Selectionner le répertoire de OneDrive")
                If txtCheminOnedrive.Text <> "" Then
                    folderDialog.SelectedPath = txtCheminOnedrive.Text
                End If
                Dim userClickedOK As System.Windows.Forms.DialogResult = folderDialog.ShowDialog()
                If userClickedOK <> System.Windows.Forms.DialogResult.None Then
                    txtCheminOnedrive.Text = folderDialog.SelectedPath
                End If
            End Using
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, Reflection.MethodInfo.GetCurrentMethod())
        End Try

    End Sub

    ''' <summary>
    ''' A new region reloads its logos and regional modules.
    ''' </summary>
    Private Sub CboRegionSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboRegion.SelectionChanged
        EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        view.ChargerListeLogos()
        ChargerModules()
    End Sub

    Private Sub TxtApplicationMouseDown(sender As Object, e As MouseButtonEventArgs) Handles txtApplication.MouseDown
        EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        CacherGrids()
        grdApplication.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub TxtRationnementMouseDown(sender As Object, e As MouseButtonEventArgs) Handles txtRationnement.MouseDown
        EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        CacherGrids()
        grdRationnement.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Collapses the three tab grids; each caller then shows one of them.
    ''' </summary>
    Private Sub CacherGrids()
        EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Dim liste() As Grid = {grdUtilisateur, grdApplication, grdRationnement}
        For Each grd As Grid In liste
            grd.Visibility = Windows.Visibility.Collapsed
        Next
    End Sub

    ''' <summary>
    ''' One handler serves both buttons: Init(True) prepares a user change, Init(False) an owner
    ''' change. The overlay stays visible until the control raises Valider or Fermer.
    ''' </summary>
    Private Sub BtnChangerUserClick(sender As Object, e As RoutedEventArgs) Handles btnChangerUser.Click, btnChangerProprietaire.Click
        If sender.Equals(btnChangerUser) Then
            ucPwdUtilisateur.Init(True)
        Else
            ucPwdUtilisateur.Init(False)
        End If
        UnenabledBorder.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' isUtilisateur decides which name field is filled and which change method runs.
    ''' </summary>
    Private Sub ucPwdUtilisateur_Valider() Handles ucPwdUtilisateur.Valider
        UnenabledBorder.Visibility = Windows.Visibility.Collapsed
        If Not ucPwdUtilisateur.isUtilisateur Then
            txtNomProprietaire.Text = ucPwdUtilisateur.login.NomPrenom
            ChangerProprietaire()
        Else
            txtNomUtilisateur.Text = ucPwdUtilisateur.login.NomPrenom
            ChangerUtilisateur()
        End If
    End Sub

    Private Sub ucPwdUtilisateur_Fermer() Handles ucPwdUtilisateur.Fermer
        UnenabledBorder.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' The stored code is later passed when the owner's country and region are refreshed.
    ''' </summary>
    Private Sub ChangerUtilisateur()
        EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        codeUtilisateurChoisi = ucPwdUtilisateur.login.Code_technicien
        view.Utilisateur = ucPwdUtilisateur.login
        ValiderUserProprietaire()
    End Sub

    ''' <summary>
    ''' Reads the owner from ucPwdUtilisateur.login, so callers must set it first. Country and
    ''' region lists are reloaded before selections are refreshed for the new owner and current
    ''' user, then logos reload and btnAttribuer is re-evaluated.
    ''' </summary>
    Public Sub ChangerProprietaire()
        EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        Dim technicien As Technicien = ucPwdUtilisateur.login
        codeProprietaireChoisi = technicien.Code_technicien
        view.Proprietaire = ucPwdUtilisateur.login
        view.ChargerListePays()
        view.ChargerListeRegion()

        view.RafraichitPaysRegionTechnicien(technicien.Code_technicien, codeUtilisateurChoisi)
        view.ChargerListeLogos()
        ValiderUserProprietaire()
    End Sub

    Private Sub ValiderUserProprietaire()
        EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        ' With no user the button is hidden, and with no owner it is shown. They are compared by
        ' NomPrenom, not by code, so two people with the same name hide the button.
        If Not IsNothing(view.Utilisateur) AndAlso (IsNothing(view.Proprietaire) OrElse view.Proprietaire.NomPrenom <> view.Utilisateur.NomPrenom) Then
            btnAttribuer.Visibility = Windows.Visibility.Visible
        Else
            btnAttribuer.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Makes the current user the owner. login is set first because ChangerProprietaire reads it.
    ''' </summary>
    Private Sub btnAttribuer_Click(sender As Object, e As RoutedEventArgs) Handles btnAttribuer.Click
        EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod())
        ucPwdUtilisateur.login = view.Utilisateur
        view.Proprietaire = view.Utilisateur
        ChangerProprietaire()
    End Sub

    Dim _fileSize As Long
    ''' <summary>
    ''' Download in progress flag; while True, saving and closing ask the user first.
    ''' </summary>
    Dim ChargementEnCours As Boolean

End Class
