Imports System.ComponentModel
Imports System.IO
Imports System.Data.SqlServerCe
Imports System.Windows.Navigation

Partial Public Class ParamApplication
    Inherits Page

    ''' <summary>
    ''' Guards against re-entry. ChkOligoChecked sets it to True while it assigns chkOligo.IsChecked
    ''' itself, so the Checked or Unchecked event raised by that assignment returns at once instead
    ''' of opening the dialog or the confirmation again.
    ''' </summary>
    Private _oligoChanged As Boolean = False 'a cause du param automatique
    ''' <summary>
    ''' Reset to False just before the modal dialog opens in ChkOligoChecked, and read after the
    ''' dialog closes to decide whether chkOligo ends up checked.
    ''' </summary>
    Private _pwdBon As Boolean
    Private _fileSize As Long
    ''' <summary>
    ''' When True, saving and closing first ask whether to go on. The constructor leaves it False.
    ''' </summary>
    Private ChargementEnCours As Boolean
    ''' <summary>
    ''' Set by Init. When it is not Nothing, saving or closing closes the hosting Window instead of
    ''' navigating the frame to the empty page.
    ''' </summary>
    Private ParentPage As Object
#Region "Attributes"
    ''' <summary>
    ''' Hooked in the Loaded handler so that NavigationServiceNavigating can cancel a navigation
    ''' away from unsaved changes. It is set to Nothing once leaving is accepted, which detaches the
    ''' handler.
    ''' </summary>
    Private WithEvents Navigation As NavigationService
    ''' <summary>
    ''' Owner captured once in the constructor. Both values are later passed to ChangeCodeUserBase
    ''' when the data of the base is reassigned, and no save in this instance refreshes them.
    ''' </summary>
    Private technicienAvant, regionAvant As Integer
    ''' <summary>
    ''' The selection handler compares a new choice with this code to skip the password prompt, and
    ''' reverts the combo to it when the password is refused.
    ''' </summary>
    Private codeUtilisateurChoisi As Integer = CODE_TECHNICIEN_INI 'Sauvegarde du code de l'utilisateur choisi
    ''' <summary>
    ''' Plays the same role for cboProprietaire as codeUtilisateurChoisi plays for cboUtilisateur.
    ''' </summary>
    Private codeProprietaireChoisi As Integer = CODE_TECHNICIEN_BASE 'Sauvegarde du code du proprietaire choisi
    ''' <summary>
    ''' The Window that hosts this page, set in the Loaded handler, so that its Closing event goes
    ''' through FormeClosing.
    ''' </summary>
    Private WithEvents Win As Window
    ''' <summary>
    ''' Once True, BtnFermerClick returns True without asking and FormeClosing lets the window
    ''' close. It is set just before this page closes its own window or navigates away, so the
    ''' Closing or Navigating event that follows does not ask again.
    ''' </summary>
    Private Abandonner As Boolean = False
#End Region
    ''' <summary>
    ''' Fills every combo before ChargerParametres runs. The selections made there assign objects or
    ''' names that must already be present in Items or ItemsSource, otherwise the combo stays empty.
    ''' </summary>
    Public Sub New()

        ' Cette procédure est requise par le Concepteur.
        InitializeComponent()
        ucBandeauButtons.InitValiderFermer()
        TraduireForm(Me)


        MiseAJourAffichageBoutonAction()

        ChargerListeLogo()
        ChargerListeLangue()
        ChargerListeTechnicien()
        ChargerListePays()
        ChargerListeRegion()
        ChargerListeUsine()
        ChargerListeImprimante()
        ChargerListeURL()

        ' Runs after all the lists are filled. ChargerBackup then sets the sync check boxes, whose
        ' Checked events show or hide the path panels.
        ChargerParametres()
        ChargerBackup()

        ChargementEnCours = False
        fraGestionCarte.Visibility = Windows.Visibility.Hidden
        fraURL.Visibility = Windows.Visibility.Hidden
        grdAjouterLogo.Visibility = Windows.Visibility.Hidden

        If ADMINISTRATEUR = False Then btnAjouterTechnicien.Visibility = Windows.Visibility.Hidden


        ' The owner selected by ChargerParametres becomes the reference owner for a later data
        ' reassignment. If no technician matched CODE_TECHNICIEN_BASE, the stored code is used as
        ' it is.
        If IsNothing(cboProprietaire.SelectedItem) = False Then
            technicienAvant = cboProprietaire.SelectedItem.Code_technicien
        Else
            technicienAvant = CODE_TECHNICIEN_BASE
        End If

        regionAvant = CODE_REGION_BASE

        chkArchivageCalcul.Visibility = Windows.Visibility.Visible


        ' The backup section is shown only in developer mode, but ChargerBackup still loads its
        ' values and EnregistrerModifications still compares them on every save.
        If DEVELOPPEUR = True Then
            grdBackup.Visibility = Windows.Visibility.Visible
        Else
            grdBackup.Visibility = Windows.Visibility.Hidden
        End If
    End Sub
    ''' <summary>
    ''' Called by a host that shows this page inside its own window. The stored reference switches
    ''' the save and close paths to closing that window.
    ''' </summary>
    Public Sub Init(ByVal page As Object)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ParentPage = page
    End Sub
#Region "Initialisation"
    ''' <summary>
    ''' Builds the logo list in three steps: the fixed built-in names, then every .ico file in the
    ''' application icon folder, then every bmp, jpg and png file in REP_INI. The Contains test
    ''' keeps each name once. resultat records whether any extra name was added, and that decides
    ''' the first visibility of btnAjouterLogo.
    ''' </summary>
    Public Sub ChargerListeLogo()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim resultat As Boolean = False
        Try
            cboLogo.Items.Clear()
            cboLogo.Items.Add("CYNOBEX")
            cboLogo.Items.Add("SYVATRO")
            cboLogo.Items.Add("LORNENIA")

            Dim nomFichier As String


            ' Only the top folder is searched. Each file becomes one upper-case entry named after
            ' the file without its extension.
            Dim listeImages As String() = Directory.GetFiles(REP_APPLI & "/Images/AppIcons", "*.ico", System.IO.SearchOption.TopDirectoryOnly)

            For Each nomImage As String In listeImages
                Dim fi As New FileInfo(nomImage)
                ' Drops the four-character ".ico" extension and upper-cases the rest so it
                ' compares with the fixed upper-case entries. For example "Acme.ico" gives "ACME".
                Dim image As String = UCase(Left(fi.Name, fi.Name.Length - 4))
                If cboLogo.Items.Contains(image) = False Then
                    cboLogo.Items.Add(image)
                    If resultat = False Then resultat = True
                End If

            Next

            ' The image extensions are searched one after the other, so a name present as both jpg
            ' and png is listed once, from whichever pattern finds it first.
            Dim logos As String() = {"*.bmp", "*.jpg", "*.png"}

            For Each logo As String In logos
                listeImages = Directory.GetFiles(REP_INI, logo, System.IO.SearchOption.TopDirectoryOnly)

                For Each nomImage As String In listeImages

                    ' nomImage is a full path. The first line drops the four-character extension.
                    ' The second keeps only the part after REP_INI and one separator character.
                    ' For example, with REP_INI "C:\Ini" (6 characters), "C:\Ini\acme.png" becomes
                    ' "C:\Ini\acme" (11 characters), then Right(..., 11 - 6 - 1 = 4) gives "ACME".
                    nomFichier = UCase(Left(nomImage, nomImage.Length - 4))
                    nomFichier = UCase(Right(nomFichier, nomFichier.Length - REP_INI.Length - 1))

                    ' Files named like two of the built-in entries are skipped outright. The
                    ' Contains test below also stops any name already listed, including the third
                    ' built-in one, from being added twice.
                    If nomFichier <> "CYNOBEX" And nomFichier <> "SYVATRO" Then
                        If cboLogo.Items.Contains(nomFichier) = False Then
                            cboLogo.Items.Add(nomFichier)
                            If resultat = False Then resultat = True
                        End If
                    End If

                Next
            Next


            ' This is only the first value. Assigning SelectedItem just below raises
            ' CboLogoSelectionChanged, which sets the visibility again from the selected name.
            If resultat = False Then
                btnAjouterLogo.Visibility = Windows.Visibility.Hidden
            Else
                btnAjouterLogo.Visibility = Windows.Visibility.Visible
            End If

            ' Selects the stored logo by its name. If that name is not in the list, the selection
            ' stays Nothing and the first entry is taken instead.
            cboLogo.SelectedItem = LOGO_SOCIETE
            If IsNothing(cboLogo.SelectedItem) Then cboLogo.SelectedIndex = 0
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub
    Private Sub ChargerListeLangue()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            cboLangue.ItemsSource = LangueViewModel.GetListeElements
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub
    ''' <summary>
    ''' Called whenever the region changes. It lists the regional modules that the selected region's
    ''' data marks as selected, then re-marks each one as selected only if its code is in
    ''' LISTE_MODULES, so the check boxes show the saved choice. For example, if the region offers
    ''' modules 2 and 5 and LISTE_MODULES holds {5}, both are listed and only 5 is checked.
    ''' </summary>
    Public Sub ChargerModules()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If PUBLICATION_CDC_EVREMEX = False Then
            grdModulesRegionaux.Visibility = Windows.Visibility.Hidden
        Else
            grdModulesRegionaux.Visibility = Windows.Visibility.Visible
            Try
                grdModulesRegionaux.Visibility = Windows.Visibility.Visible
                ' With no region selected the grid is hidden. lvChoixModules keeps its previous
                ' ItemsSource, and EnregistrerModifications still reads that source.
                If IsNothing(cboRegion.SelectedItem) = False Then
                    Dim liste As List(Of ModuleRegionalRegion) = ModuleRegionalViewModel.GetListeElementsByCodeRegion(cboRegion.SelectedItem.Code_region)
                    Dim listeChoix As New List(Of ModuleRegionalRegion)
                    For Each ligne In liste
                        ' Lines the region does not mark as selected are left out of the list
                        ' entirely, so they can never be chosen here.
                        If ligne.Etat.EstSelectionne Then
                            ligne.Etat.EstSelectionne = False
                            For Each idModule As Integer In LISTE_MODULES
                                If idModule = ligne.Code_module_regional Then ligne.Etat.EstSelectionne = True
                            Next
                            listeChoix.Add(ligne)
                        End If
                    Next
                    lvChoixModules.ItemsSource = listeChoix
                Else
                    grdModulesRegionaux.Visibility = Windows.Visibility.Hidden
                End If
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            End Try


        End If

    End Sub
    Private Sub LigneModuleCheckedChanged(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim ligne As ModuleRegionalRegion = CType(sender, ModuleRegionalRegion)

    End Sub
    ''' <summary>
    ''' The same list instance feeds both the software-user combo and the base-owner combo, so both
    ''' offer exactly the same technicians.
    ''' </summary>
    Public Sub ChargerListeTechnicien()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)


        Try
            Dim liste As List(Of Technicien) = TechnicienModel.GetListeElements(False, Nothing)

            cboUtilisateur.ItemsSource = liste
            cboProprietaire.ItemsSource = liste

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub
    Private Sub ChargerListePays()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            cboPays.ItemsSource = PaysViewModel.GetListeElements
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub
    ''' <summary>
    ''' Loads every region. RafraichitPaysRegionTechnicien may later replace this source with only
    ''' the owner's regions, and it calls this method again to restore the full list.
    ''' </summary>
    Private Sub ChargerListeRegion()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            Dim liste As List(Of Region) = RegionModel.GetListeElements(False)

            cboRegion.ItemsSource = liste
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the plants straight from the data context, sorted by name. USINE_PAR_DEFAUT is later
    ''' matched against the Nom of these rows.
    ''' </summary>
    Private Sub ChargerListeUsine()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            Dim liste As List(Of Usine) = _
                (From table In db.Usine Select table Order By table.Nom).ToList

            cboUsine.ItemsSource = liste
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the installed printer names as plain strings, then selects the stored name. If that
    ''' printer is no longer installed, nothing is selected, and EnregistrerModifications then
    ''' leaves the printer setting unchanged.
    ''' </summary>
    Private Sub ChargerListeImprimante()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            Dim settings = New System.Drawing.Printing.PrinterSettings()

            For Each printer In System.Drawing.Printing.PrinterSettings.InstalledPrinters
                cboImprimante.Items.Add(printer)
            Next

            cboImprimante.SelectedItem = IMPRIMANTE_GENERIQUE
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try

    End Sub

    Private Sub ChargerListeURL()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub
    ''' <summary>
    ''' Copies the global settings into the controls. The owner's regions are loaded before the
    ''' region is selected, so that the stored region is looked up in the narrowed list.
    ''' </summary>
    Private Sub ChargerParametres()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            txtSociete.Text = SOCIETE
            cboUtilisateur.SelectedItem = TechnicienModel.GetElementByCode(CODE_TECHNICIEN_INI)

            cboProprietaire.SelectedItem = TechnicienModel.GetElementByCode(CODE_TECHNICIEN_BASE)
            ' This refresh may also set cboPays to the owner's country. The country lines just
            ' below then overwrite that choice with CODE_PAYS_BASE, so the stored country wins.
            RafraichitPaysRegionTechnicien(CODE_TECHNICIEN_BASE)
            ' A region code of -1 or less counts as unset and selects region code 0. A country
            ' code of 0 or less counts as unset and selects country code 1.
            If CODE_REGION_BASE > -1 Then
                cboRegion.SelectedItem = RegionModel.GetElementByCode(CODE_REGION_BASE)
            Else : cboRegion.SelectedItem = RegionModel.GetElementByCode(0)
            End If
            If CODE_PAYS_BASE > 0 Then
                cboPays.SelectedItem = PaysViewModel.GetElementByCode(CODE_PAYS_BASE)
            Else
                cboPays.SelectedItem = PaysViewModel.GetElementByCode(1)
            End If
            cboImprimante.SelectedItem = IMPRIMANTE_GENERIQUE
            cboLangue.SelectedItem = LangueViewModel.GetElementByNom(LANGUE_TXT)
            chkOligo.IsChecked = CRISTAL_SYSTEM
            chkMyriade.IsChecked = GESTION_MELANGE_CARTE
            txtNomGenerique.Text = NOM_MYRIADE
            chkOptimisation.IsChecked = OPTIMISATION_PRIX_REVIENT

            ' SingleOrDefault gives Nothing when no plant has the stored name, which leaves the
            ' combo empty. It throws, and ends in the Catch, when two plants share that name.
            cboUsine.SelectedItem = (From us In db.Usine _
                                       Where us.Nom = USINE_PAR_DEFAUT Select us).SingleOrDefault
            chkRationMB.IsChecked = RATION_MELANGE_BRUT

            txtLotMini.Text = LOT_MINI_MELANGE

            chkCalculAutomatique.IsChecked = CALCUL_AUTOMATIQUE

            chkConnection.IsChecked = CONNEXION_ADSL
            chkCentralisation.IsChecked = CENTRALISATION
            ' This box shows the negation of ECRITURE_FTP. Checked means ECRITURE_FTP is False,
            ' and the save side negates the value again.
            chkEcritureFTP.IsChecked = Not ECRITURE_FTP
            chkArchivageCalcul.IsChecked = ARCHIVAGE_CALCUL

            ' The connection box is hidden, but its value is still loaded here and compared on
            ' save.
            If GESTION_ADSL = False Then chkConnection.Visibility = Windows.Visibility.Hidden

            If VERSION_TEST = True Then chkRationMAT.Visibility = Windows.Visibility.Visible Else chkRationMAT.Visibility = Windows.Visibility.Hidden
            chkRationMAT.IsChecked = RATION_MAT

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' The path panels are hidden when sync is off. After this, ChkDropboxChecked and
    ''' ChkOneDriveChecked show and hide them as the boxes change.
    ''' </summary>
    Private Sub ChargerBackup()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            chkOneDrive.IsChecked = SYNC_ONEDRIVE
            txtCheminOnedrive.Text = CHEMIN_ONEDRIVE
            chkDropbox.IsChecked = SYNC_DROPBOX
            txtCheminDropbox.Text = CHEMIN_DROPBOX
            If SYNC_ONEDRIVE = False Then stpOneDrive.Visibility = Windows.Visibility.Hidden
            If SYNC_DROPBOX = False Then stpDropbox.Visibility = Windows.Visibility.Hidden
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub
    ''' <summary>
    ''' Narrows the region combo to the regions linked to the given technician through
    ''' RegionTechnicien. With no link, it warns and restores the full list, unlocked. With exactly
    ''' one link, that region is selected and the combo is locked. With several links, the user
    ''' chooses. Finally, the country follows the owner currently selected in cboProprietaire, not
    ''' the code passed in.
    ''' </summary>
    Private Sub RafraichitPaysRegionTechnicien(ByVal codeTechnicien As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            ' The query is deferred, so Count and ToList each run it against the database.
            Dim liste As IQueryable(Of Region) =
            (From regtech In db.RegionTechnicien Where regtech.Code_technicien = codeTechnicien Select regtech.RegionX)
            If liste.Count = 0 Then
                MsgBox(Traduire("Attention le client de ce technicien n'a pas été validée par l'administrateur !"), vbOKOnly)
                ChargerListeRegion()
                cboRegion.IsEnabled = True
            Else
                cboRegion.ItemsSource = liste.ToList
                If cboRegion.Items.Count = 1 Then
                    cboRegion.SelectedItem = cboRegion.Items(0)
                    cboRegion.IsEnabled = False
                Else
                    cboRegion.IsEnabled = True
                End If
            End If

            If IsNothing(cboProprietaire.SelectedItem) = False Then
                If IsNothing(CType(cboProprietaire.SelectedItem, Technicien).PaysX) = False Then cboPays.SelectedItem = CType(cboProprietaire.SelectedItem, Technicien).PaysX
            End If

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try

    End Sub
#End Region

#Region "Membres privés"
    ''' <summary>
    ''' Applies the form. It validates first, then compares each control with its global setting,
    ''' and only on a difference updates the global and writes it to the ini file or through
    ''' SauvegarderValeurRegistre, while setting reinitialiseEcran. A change of owner, region or
    ''' country also rewrites the Param rows. It returns False only when Valider refuses. sender is
    ''' the button that triggered the save, or Nothing when it is called from BtnFermerClick.
    ''' </summary>
    Private Function EnregistrerModifications(ByVal Optional sender As Object = Nothing) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim changeClient As Boolean = False
        Dim changeLangue As Boolean = False
        Dim changeMonnaie As Boolean = False

        Dim nouvelUnique As Boolean = False
        ' These previous values are captured before any global is overwritten, because the owner,
        ' region and country branches below compare them with the new globals.
        Dim proprietaireAvant As Integer = CODE_TECHNICIEN_BASE
        Dim regionPrecedenteLocale As Integer = CODE_REGION_BASE
        Dim paysPrecedenLocal As Integer = CODE_PAYS_BASE

        If Valider() = False Then Return False

        Dim proprietaire As Technicien = CType(cboProprietaire.SelectedItem, Technicien)
        Dim pays As Pays = CType(cboPays.SelectedItem, Pays)
        Dim region As Region = CType(cboRegion.SelectedItem, Region)
        Dim reinitialiseEcran As Boolean = False

        'Affectation des changements de parametres
        CALCUL_AUTOMATIQUE = SauvegarderValeurRegistre("ASPECT", "CALCUL_AUTOMATIQUE", chkCalculAutomatique.IsChecked)
        ARCHIVAGE_CALCUL = SauvegarderValeurRegistre("ASPECT", "ARCHIVAGE_CALCUL", chkArchivageCalcul.IsChecked)
        RATION_MAT = SauvegarderValeurRegistre("ASPECT", "RATION_MAT", chkRationMAT.IsChecked)

        'Affectation imprimante
        If IsNothing(cboImprimante.SelectedItem) = False Then
            If cboImprimante.SelectedItem <> IMPRIMANTE_GENERIQUE Then
                EcritLog("Imprimante change")
                reinitialiseEcran = True
                IMPRIMANTE_GENERIQUE = cboImprimante.SelectedItem
                If IMPRIMANTE_GENERIQUE = "" Then IMPRIMANTE_GENERIQUE = DefaultPrinterName()
                Dim nomSection = "IMPRESSION"
                Dim nomSettings = "IMPRIMANTE_GENERIQUE"
                WritePrivateProfileString(nomSection, nomSettings, IMPRIMANTE_GENERIQUE, NOM_FICHIER_INI)
            End If
        End If

        'Affectation utilisateur
        If IsNothing(cboUtilisateur.SelectedItem) = False Then
            Dim nouvelUtilisateur As Technicien = cboUtilisateur.SelectedItem
            If nouvelUtilisateur.NomPrenom <> NOM_TECHNICIEN_INI Then
                EcritLog("Utilisateur change")
                reinitialiseEcran = True
                NOM_TECHNICIEN_INI = nouvelUtilisateur.NomPrenom
                WritePrivateProfileString("SOCIETE", "TECHNICIEN", NOM_TECHNICIEN_INI, NOM_FICHIER_INI)

                CODE_TECHNICIEN_INI = nouvelUtilisateur.Code_technicien
                WritePrivateProfileString("SOCIETE", "CODE_TECHNICIEN", CType(CODE_TECHNICIEN_INI, String), NOM_FICHIER_INI)

                Dim technicien As Technicien = (From source In db.Technicien Where source.Code_technicien = CODE_TECHNICIEN_INI Select source).SingleOrDefault
                If IsNothing(technicien) = True OrElse technicien.Version_premium = False Then
                    VERSION_PREMIUM = False
                Else
                    VERSION_PREMIUM = True
                End If
                VERSION_PREMIUM = True

            End If
        End If

        ' A country change reloads the currency symbol and sets changeMonnaie. That flag forces
        ' the owner and region block below to run even when owner and region are unchanged.
        ' CODE_PAYS_BASE is updated here, before the Param lookup, so that lookup already uses the
        ' new country.
        If IsNothing(pays) = False Then
            If CODE_PAYS_BASE <> pays.Code_pays Then
                EcritLog("Pays change")
                reinitialiseEcran = True
                SYMBOLE_MONETAIRE = RenvoieMonnaiePays(pays.Code_pays).Symbole
                changeMonnaie = True
            End If

            CODE_PAYS_BASE = pays.Code_pays

        End If

        Dim ecritureIcone As Boolean = True

        ' On a logo change, the default brand is the brand whose code RenvoieCode returns for the
        ' logo name. A value of 0, meaning not found or not numeric, falls back to brand code 1
        ' with the translated generic name.
        If IsNothing(cboLogo.SelectedItem) = False Then
            If cboLogo.SelectedItem <> LOGO_SOCIETE Then
                EcritLog("Logo change")
                reinitialiseEcran = True

                LOGO_SOCIETE = UCase(cboLogo.SelectedItem)
                CODE_MARQUE_DEFAUT = Val(RenvoieCode(LOGO_SOCIETE, "MARQUE", "", ""))
                If CODE_MARQUE_DEFAUT <> 0 Then

                    MARQUE_DEFAUT = LOGO_SOCIETE
                Else
                    CODE_MARQUE_DEFAUT = 1 ' *** AUTRES ***
                    MARQUE_DEFAUT = Traduire("GENERIQUE")
                End If

                WritePrivateProfileString("SOCIETE", "LOGO", LOGO_SOCIETE, NOM_FICHIER_INI)

                ecritureIcone = True

                ' Each built-in logo sets NOM_APPLI and may overwrite the company text. That text
                ' change is then caught by the company block further down and written to the ini
                ' file, so this block must run first.
                If cboLogo.SelectedItem = "SYVATRO" Then
                    NOM_APPLI = "SYVATRO"
                    txtSociete.Text = "SYVATRO"
                    EnregistreNomAppliSandifeed()
                    ModifieIcone()

                ElseIf cboLogo.SelectedItem = "CYNOBEX" Then
                    NOM_APPLI = "SANDIFEED"

                    ' The company text is replaced only while it still holds one of the other
                    ' built-in names, so a company name the user typed is kept.
                    If txtSociete.Text = "SYVATRO" Or txtSociete.Text = "LORNENIA" Then
                        txtSociete.Text = "CYNOBEX"
                    End If

                    EnregistreNomAppliSandifeed()
                    ModifieIcone()

                ElseIf cboLogo.SelectedItem = "LORNENIA" Then
                    NOM_APPLI = "LORNENIA"
                    txtSociete.Text = "LORNENIA"
                    EnregistreNomAppliSandifeed()
                    ModifieIcone()

                Else
                    NOM_APPLI = "SANDIFEED"
                    EnregistreNomAppliSandifeed()
                    ModifieIcone()
                End If

                ' Builds the display name with its first letter in upper case and the rest in
                ' lower case, for example "ABCDEF" gives "Abcdef". Every branch above sets a
                ' non-empty NOM_APPLI, which Right needs because Length - 1 must not be negative.
                NOM_APPLI_AFFICHAGE = UCase(Left(NOM_APPLI, 1)) & LCase(Right(NOM_APPLI, NOM_APPLI.Length - 1))
                ChangerIconeApplication(MyMainWindow)
                EcritLog("icon changed")

                ' GestionInterfaces is created on demand so that InitLogoParIni can reload the
                ' logos from the ini file.
                If IsNothing(GestionInterfaces) = True Then
                    GestionInterfaces = New GestionInterface()
                End If
                GestionInterfaces.InitLogoParIni()

                EleveurViewModel.VerifierEleveurCommun()
            End If
        End If
        ' For a custom logo, the files picked in ucAjouterLogo are copied under the logo name,
        ' overwriting any existing ones: the icon to the app icons folder as NAME.ico, the image
        ' to REP_INI as NAME.ext, and the banner to REP_INI as NAME_bandeau.ext. This runs on
        ' every save, not only when the logo changed.
        If LOGO_SOCIETE <> "CYNOBEX" And LOGO_SOCIETE <> "SYVATRO" And LOGO_SOCIETE <> "LORNENIA" Then
            If ucAjouterLogo.CheminIcone <> "" Then

                ' Both paths are normalised and upper-cased before comparing, so a file that
                ' already sits at its target, for example a picked file that was copied on an
                ' earlier save, is not copied onto itself. File.Copy would throw on that.
                If UCase(System.IO.Path.GetFullPath(ucAjouterLogo.CheminIcone)) <> UCase(System.IO.Path.GetFullPath(REP_APPLI & "/images/appicons/" & LOGO_SOCIETE & ".ico")) Then
                    File.Copy(ucAjouterLogo.CheminIcone, REP_APPLI & "/images/appicons/" & LOGO_SOCIETE & ".ico", True)
                    ChangerIconeApplication(MyMainWindow)
                End If

            End If

            If ucAjouterLogo.CheminLogo <> "" Then
                If UCase(System.IO.Path.GetFullPath(ucAjouterLogo.CheminLogo)) <> UCase(System.IO.Path.GetFullPath(REP_INI & "/" & LOGO_SOCIETE & Path.GetExtension(ucAjouterLogo.CheminLogo))) Then
                    File.Copy(ucAjouterLogo.CheminLogo, REP_INI & "/" & LOGO_SOCIETE & Path.GetExtension(ucAjouterLogo.CheminLogo), True)
                End If
            End If

            If ucAjouterLogo.CheminBandeau <> "" Then
                If UCase(System.IO.Path.GetFullPath(ucAjouterLogo.CheminBandeau)) <> UCase(System.IO.Path.GetFullPath(REP_INI & "/" & LOGO_SOCIETE & "_bandeau" & Path.GetExtension(ucAjouterLogo.CheminBandeau))) Then
                    File.Copy(ucAjouterLogo.CheminBandeau, REP_INI & "/" & LOGO_SOCIETE & "_bandeau" & Path.GetExtension(ucAjouterLogo.CheminBandeau), True)
                End If
            End If

        End If


        'Affectation société
        If txtSociete.Text <> SOCIETE Then
            reinitialiseEcran = True
            SOCIETE = txtSociete.Text
            WritePrivateProfileString("SOCIETE", "NOM", SOCIETE, NOM_FICHIER_INI)


        End If

        ' Refreshes the owner's name from the database. If the lookup fails, for example because
        ' GetElementByCode returns nothing, a fixed placeholder name is used and the error is
        ' logged without a message box.
        Try
            NOM_TECHNICIEN_BASE = TechnicienModel.GetElementByCode(CODE_TECHNICIEN_BASE).NomPrenom
        Catch ex As Exception
            NOM_TECHNICIEN_BASE = "HELPDESK~HELPDESK"
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try

        ' Looks up the Param row keyed by owner, region and country. At this point the country is
        ' already the new one, but owner and region are still the previous ones. First throws when
        ' no row exists, and the Catch then inserts a freshly initialised Param and queries the
        ' same key again.
        Try
            PARAM_APPLI = (From par In db.Param Where _
                           (par.Code_technicien = CODE_TECHNICIEN_BASE And par.Code_region = CODE_REGION_BASE) And par.Code_pays = CODE_PAYS_BASE Select par).First
            PARAM_APPLI.Logo = LOGO_SOCIETE
            PARAM_APPLI.Nom_societe = SOCIETE
            PARAM_APPLI.Nom_application = NOM_APPLI
            db.SubmitChanges()
        Catch ex As Exception
            EcritLog("Le propriétaire n'existe pas dans la base")
            Try
                PARAM_APPLI = Nothing
                Dim param As New Param()
                param.Initialiser()
                db.Param.InsertOnSubmit(param)
                db.SubmitChanges()

                PARAM_APPLI = (From par In db.Param Where (par.Code_technicien = CODE_TECHNICIEN_BASE And par.Code_region = CODE_REGION_BASE) And par.Code_pays = CODE_PAYS_BASE Select par).First
                PARAM_APPLI.Logo = LOGO_SOCIETE
                PARAM_APPLI.Nom_societe = SOCIETE
                PARAM_APPLI.Nom_application = NOM_APPLI
                db.SubmitChanges()
            Catch exc As Exception
                Logger.ErrorMessage(exc, System.Reflection.MethodInfo.GetCurrentMethod)
            End Try
        End Try
        ' The owner block runs when the owner or region changed, the owner's name is empty, or the
        ' currency changed. Valider has already checked that an owner is selected, so proprietaire
        ' is not Nothing here.
        If IsNothing(region) = False Then
            If proprietaire.Code_technicien <> CODE_TECHNICIEN_BASE Or CODE_REGION_BASE <> region.Code_region Or NOM_TECHNICIEN_BASE = "" Or changeMonnaie = True Then
                EcritLog("Propriétaire ou client changé")
                reinitialiseEcran = True
                CODE_REGION_BASE = region.Code_region

                NOM_TECHNICIEN_BASE = proprietaire.NomPrenom
                CODE_TECHNICIEN_BASE = proprietaire.Code_technicien

                Dim parametreCourant As New Param()
                parametreCourant.Initialiser()

                ' Picks one of three cases from the values saved at the start. Same owner and same
                ' country means a client change. Same owner with another country means a country
                ' change. Anything else is an owner change. For example, owner 12 staying 12 while
                ' the country goes from 1 to 3 takes the second branch.
                If proprietaireAvant = CODE_TECHNICIEN_BASE And paysPrecedenLocal = CODE_PAYS_BASE Then
                    'Si l'on change de client (technicien et pays identiques)
                    EcritLog("client changée")
                    changeClient = True

                    ' For a client change, the first Param row of the owner serves as the
                    ' template. Each of the owner's rows whose region is no longer linked to the
                    ' owner in RegionTechnicien is deleted and submitted on its own.
                    Dim res As List(Of Param) = (From par In db.Param Where par.Code_technicien = CODE_TECHNICIEN_BASE Select par).ToList
                    If IsNothing(res) = False AndAlso res.Count > 0 Then
                        parametreCourant.CopyFrom(res.First)
                        For Each ligne In res
                            Dim region1 = (From reg In db.RegionTechnicien Where reg.Code_technicien = CODE_TECHNICIEN_BASE AndAlso reg.Code_region = ligne.Code_region Select reg).SingleOrDefault
                            If IsNothing(region1) = True Then
                                db.Param.DeleteOnSubmit(ligne)
                                db.SubmitChanges()
                            End If
                        Next
                    Else
                        parametreCourant = New Param()
                        parametreCourant.Initialiser()
                    End If

                ElseIf proprietaireAvant = CODE_TECHNICIEN_BASE Then
                    'Si seul le pays a changé
                    EcritLog("Pays changé")
                    ' For a country change, the template is the first row of the owner under the
                    ' old country, and every row for that owner and old country is deleted.
                    Dim res As List(Of Param) = (From par In db.Param Where (par.Code_technicien = CODE_TECHNICIEN_BASE And par.Code_pays = paysPrecedenLocal) Select par).ToList
                    If IsNothing(res) = False AndAlso res.Count > 0 Then
                        parametreCourant.CopyFrom(res.First)
                        For Each ligne In res
                            db.Param.DeleteOnSubmit(ligne)
                            db.SubmitChanges()
                        Next

                    Else
                        parametreCourant = New Param()
                        parametreCourant.Initialiser()
                    End If


                Else
                    EcritLog("Proprietaire changé")
                    ' For an owner change, the template comes from the previous owner's rows, and
                    ' all of those rows are deleted in one submit.
                    Dim res As List(Of Param) = (From par In db.Param Where par.Code_technicien = proprietaireAvant Select par).ToList
                    If IsNothing(res) = False AndAlso res.Count > 0 Then
                        parametreCourant.CopyFrom(res.First)
                        db.Param.DeleteAllOnSubmit(res)
                        db.SubmitChanges()
                    Else
                        parametreCourant = New Param()
                        parametreCourant.Initialiser()
                    End If

                End If

                'At end of operation, update the PARAM_APPLI table
                parametreCourant.Code_technicien = proprietaire.Code_technicien
                parametreCourant.Nom = NOM_TECHNICIEN_BASE
                ' Valider has already checked that a country and a region are selected, so pays
                ' and region are not Nothing here.
                parametreCourant.Code_pays = pays.Code_pays
                parametreCourant.Code_region = region.Code_region
                parametreCourant.RegionX = RegionModel.GetElementByCode(region.Code_region)
                parametreCourant.PaysX = PaysViewModel.GetElementByCode(pays.Code_pays)
                parametreCourant.Date_envoi_centralisation = Nothing
                parametreCourant.Centralisation = chkCentralisation.IsChecked.GetValueOrDefault
                ' The template is inserted only when no row exists yet for the new key, otherwise
                ' the existing row is kept. SingleOrDefault throws if two rows share that key.
                Dim paramExistant As Param = (From par In db.Param Where (par.Code_technicien = parametreCourant.Code_technicien AndAlso par.Code_region = parametreCourant.Code_region) And par.Code_pays = parametreCourant.Code_pays).SingleOrDefault
                If IsNothing(paramExistant) = True Then
                    db.Param.InsertOnSubmit(parametreCourant)
                    db.SubmitChanges()
                End If

                ' Clears the unique-user flag on every Param row in the base, submitting after
                ' each row. parDefaut below may set it again on the current row.
                Dim listeDefaut As List(Of Param) = (From par In db.Param Select par).ToList

                For Each param In listeDefaut
                    param.Utilisateur_unique = False
                    db.SubmitChanges()
                Next

                ' Defaults to True. It becomes False in only two cases, both needing a client
                ' change where the owner is linked to more than one region including both the old
                ' and new ones: when a row already existed for the new key, or when the user
                ' answers No to the first question and Yes to the second.
                nouvelUnique = True  'Possibilité qu'un technicien change de client entre 2 movement

                If changeClient = True Then
                    'L'utilisateur change de client alors que c'est le même technicien

                    Dim lesregions As List(Of Integer) = (From source In db.RegionTechnicien Where source.Code_technicien = CODE_TECHNICIEN_BASE
                                                          Select source.Code_region).ToList

                    If lesregions.Count > 1 Then
                        If lesregions.Contains(regionPrecedenteLocale) = True And lesregions.Contains(CODE_REGION_BASE) = True Then
                            If IsNothing(paramExistant) = True Then
                                If MsgBox(Traduire("Vous faites partie de plusieurs clients, cette base contient-elle les produits d'un seul client (OUI) ou de plusieurs (NON) ?"), vbYesNo) = vbNo Then
                                    If MsgBox(Traduire("Tous les produits visibles seront maintenant uniquement ceux du nouveau client, est-ce correct ?"), vbYesNo) = vbYes Then
                                        nouvelUnique = False
                                    End If
                                End If
                            Else
                                nouvelUnique = False
                            End If
                        End If
                    End If

                End If

                If changeMonnaie = True Then
                    'Si l'on change de pays, alors il faut obligatoirement distinguer les bases 
                    nouvelUnique = True

                End If

                ' This row exists at this point, either inserted just above or found as
                ' paramExistant. Its centralisation send date is cleared on every pass through
                ' this block.
                Dim parDefaut As Param = (From par In db.Param Where (par.Code_technicien = CODE_TECHNICIEN_BASE And par.Code_region = CODE_REGION_BASE) And par.Code_pays = CODE_PAYS_BASE Select par).SingleOrDefault
                parDefaut.Date_envoi_centralisation = Nothing

                If nouvelUnique = True Then parDefaut.Utilisateur_unique = True
                db.SubmitChanges()


                ' Reassigning the data uses the owner and region captured when the page was built,
                ' and the country captured at the start of this save. The data of the previous
                ' region is deleted whenever the region changed, whatever the answer to the
                ' reassign question.
                If nouvelUnique = True Then
                    If MsgBox(Traduire("Voulez-vous attribuer à ce technicien toutes les données enregistrées dans la base ? (<Oui> recommandé)"), vbYesNo) = vbYes Then
                        ChangeCodeUserBase(technicienAvant, regionAvant, paysPrecedenLocal)
                        MsgBox(Traduire("Toutes les données de cette base ont été attribuées à ce technicien !"))
                    End If

                    'Si l'on a changer de client
                    If regionPrecedenteLocale <> CODE_REGION_BASE Then SupprimerDonneesRegion(regionPrecedenteLocale)
                End If

                ' Reloads PARAM_APPLI under the new key so that the rest of the application reads
                ' the row that was just created or kept.
                PARAM_APPLI = Nothing
                PARAM_APPLI = (From par In db.Param Where _
                                  (par.Code_technicien = CODE_TECHNICIEN_BASE And par.Code_region = CODE_REGION_BASE) And par.Code_pays = CODE_PAYS_BASE Select par).SingleOrDefault

                VerifierBase()

                Mouse.OverrideCursor = Cursors.Arrow
            End If
        End If

        ' Other code appends file names directly to REP_TEMP, so it is kept ending with a
        ' backslash.
        If Right(REP_TEMP, 1) <> "\" Then
            REP_TEMP = REP_TEMP & "\"
        End If

        'Affectation de l'usine par defaut
        If IsNothing(cboUsine.SelectedItem) = True Then
            If USINE_PAR_DEFAUT <> "" Then
                reinitialiseEcran = True

                USINE_PAR_DEFAUT = ""
                WritePrivateProfileString("SOCIETE", "USINE_DEFAUT", USINE_PAR_DEFAUT, NOM_FICHIER_INI)
            End If
        Else
            If cboUsine.SelectedItem.Nom <> USINE_PAR_DEFAUT Then
                reinitialiseEcran = True

                USINE_PAR_DEFAUT = cboUsine.SelectedItem.Nom
                WritePrivateProfileString("SOCIETE", "USINE_DEFAUT", USINE_PAR_DEFAUT, NOM_FICHIER_INI)
            End If
        End If

        'Gestion du melange carte

        If chkMyriade.IsChecked = False And GESTION_MELANGE_CARTE = True OrElse chkMyriade.IsChecked = True And GESTION_MELANGE_CARTE = False Then
            reinitialiseEcran = True
            GESTION_MELANGE_CARTE = SauvegarderValeurRegistre("IDENTIFICATION", "MELANGE_CARTE", chkMyriade.IsChecked)
        End If

        If NOM_MYRIADE <> txtNomGenerique.Text Then
            reinitialiseEcran = True
            NOM_MYRIADE = txtNomGenerique.Text
            WritePrivateProfileString("IDENTIFICATION", "NOM_MELANGE_CARTE", NOM_MYRIADE, NOM_FICHIER_INI)
        End If

        If chkOptimisation.IsChecked = False And OPTIMISATION_PRIX_REVIENT = True OrElse chkOptimisation.IsChecked = True And OPTIMISATION_PRIX_REVIENT = False Then
            reinitialiseEcran = True
            OPTIMISATION_PRIX_REVIENT = SauvegarderValeurRegistre("IDENTIFICATION", "OPTIMISATION_PRIX_REVIENT", chkOptimisation.IsChecked)
        End If

        ' The text is compared with the number, then parsed with Val, which reads the leading
        ' number and always uses '.' as the decimal separator. For example "12.5kg" gives 12.5.
        ' Str returns " 12.5" with a leading space for positive values, which Trim removes before
        ' the value is written.
        If LOT_MINI_MELANGE <> txtLotMini.Text Then
            reinitialiseEcran = True
            LOT_MINI_MELANGE = Val(txtLotMini.Text)
            WritePrivateProfileString("IDENTIFICATION", "LOT_MINI_MELANGE", Trim(Str(LOT_MINI_MELANGE)), NOM_FICHIER_INI)
        End If

        If chkRationMB.IsChecked = True And RATION_MELANGE_BRUT = False OrElse chkRationMB.IsChecked = False And RATION_MELANGE_BRUT = True Then
            reinitialiseEcran = True
            RATION_MELANGE_BRUT = SauvegarderValeurRegistre("IDENTIFICATION", "RATION_MELANGE_BRUT", chkRationMB.IsChecked)
        End If

        ' IsChecked is a nullable Boolean. An unset value makes the comparison Nothing, which If
        ' treats as False, so an indeterminate box changes nothing.
        If chkOneDrive.IsChecked <> SYNC_ONEDRIVE Then
            reinitialiseEcran = True
            SYNC_ONEDRIVE = SauvegarderValeurRegistre("APPLICATIONS", "SYNC_ONEDRIVE", chkOneDrive.IsChecked)
        End If

        If txtCheminOnedrive.Text <> CHEMIN_ONEDRIVE Then
            reinitialiseEcran = True
            WritePrivateProfileString("APPLICATIONS", "CHEMIN_ONEDRIVE", txtCheminOnedrive.Text, NOM_FICHIER_INI)
            CHEMIN_ONEDRIVE = txtCheminOnedrive.Text
        End If

        If chkDropbox.IsChecked <> SYNC_DROPBOX Then
            reinitialiseEcran = True
            SYNC_DROPBOX = SauvegarderValeurRegistre("APPLICATIONS", "SYNC_DROPBOX", chkDropbox.IsChecked)
        End If

        If txtCheminDropbox.Text <> CHEMIN_DROPBOX Then
            reinitialiseEcran = True
            WritePrivateProfileString("APPLICATIONS", "CHEMIN_DROPBOX", txtCheminDropbox.Text, NOM_FICHIER_INI)
            CHEMIN_DROPBOX = txtCheminDropbox.Text
        End If

        ' A new language is written to the PAYS section and sets changeLangue, which ends the
        ' application after the confirmation message. An unchanged language instead refreshes the
        ' currency symbol from the selected country.
        If IsNothing(cboLangue.SelectedItem) = False Then

            Dim langue As Langue = cboLangue.SelectedItem

            If LANGUE_TXT <> CType(cboLangue.SelectedItem, Langue).Nom Then
                EcritLog("Langue change")
                reinitialiseEcran = True
                changeLangue = True
                LANGUE_TXT = langue.Nom
                LANGUE_ABBR = langue.Symbole
                WritePrivateProfileString("PAYS", "LANGUE", LANGUE_TXT, NOM_FICHIER_INI)
            Else
                SYMBOLE_MONETAIRE = RenvoieMonnaiePays(pays.Code_pays).Symbole
            End If
        End If

        If CONNEXION_ADSL <> chkConnection.IsChecked Then
            EcritLog("Connexion change")
            reinitialiseEcran = True
            ' Turning the connection on also sets changeLangue, so it too asks for a restart and
            ' ends the application.
            If chkConnection.IsChecked = True Then changeLangue = True
            CONNEXION_ADSL = SauvegarderValeurRegistre("APPLICATIONS", "CONNEXION_ADSL", chkConnection.IsChecked)
        End If

        ' The box shows the negation of ECRITURE_FTP, so equal values mean the user changed it.
        ' For example, ECRITURE_FTP True is loaded as unchecked. The user checks the box, True =
        ' True, and Not True, that is False, is saved.
        If ECRITURE_FTP = chkEcritureFTP.IsChecked Then
            EcritLog("Ecriture ftp change")
            reinitialiseEcran = True

            ECRITURE_FTP = SauvegarderValeurRegistre("APPLICATIONS", "ECRITURE_FTP", Not chkEcritureFTP.IsChecked)
        End If

        ' Centralisation is also copied onto the current Param row, so the value travels with the
        ' database as well as with the global setting.
        If CENTRALISATION <> chkCentralisation.IsChecked Then
            EcritLog("Centralisation change")
            reinitialiseEcran = True
            CENTRALISATION = chkCentralisation.IsChecked
            If IsNothing(PARAM_APPLI) = False Then PARAM_APPLI.Centralisation = CENTRALISATION
            db.SubmitChanges()
        End If
        If CRISTAL_SYSTEM <> chkOligo.IsChecked Then
            EcritLog("Cristal system change")
            reinitialiseEcran = True
            CRISTAL_SYSTEM = chkOligo.IsChecked
            EnregistreDroitCristalSystem(CRISTAL_SYSTEM)
        End If

        'verifie les changements de modules regionaux
        Dim listeModulesRegionaux As List(Of ModuleRegional) = ModuleRegionalViewModel.GetListeElements
        If IsNothing(lvChoixModules.ItemsSource) = False Then
        Dim listeModulesChoisis As New List(Of Integer)
        For Each [module] In listeModulesRegionaux
            For Each ligneModule As ModuleRegionalRegion In lvChoixModules.ItemsSource
                If ligneModule.Code_module_regional = [module].Code_module_regional Then
                    If ligneModule.Etat.EstSelectionne Then listeModulesChoisis.Add(ligneModule.Code_module_regional)
                End If
            Next
        Next

        If listeModulesChoisis.Count <> LISTE_MODULES.Count Then
            reinitialiseEcran = True
        Else
            For index = 0 To listeModulesChoisis.Count - 1
                If listeModulesChoisis(index) <> LISTE_MODULES(index) Then
                    reinitialiseEcran = True
                End If
            Next
        End If
        LISTE_MODULES = listeModulesChoisis

        ' Every known module gets a key in the MODULE_REGIONAL section, "MODULE" followed by its
        ' code, for example MODULE4, set to OUI when chosen and NON otherwise.
        For Each [module] As ModuleRegional In listeModulesRegionaux
            Dim valeur As String = "NON"
            If LISTE_MODULES.Contains([module].Code_module_regional) = True Then valeur = "OUI"
            WritePrivateProfileString("MODULE_REGIONAL", "MODULE" & [module].Code_module_regional, valeur, NOM_FICHIER_INI)
        Next
        End If

        'change l'icone
        If ecritureIcone = True Then
            EcritLog("icone a modifier")
            ModifieIcone()
            EcritLog("icone modifie")
        End If
        ' After any change, the main window title is refreshed and the central frame is navigated
        ' to the empty page so that other pages are rebuilt with the new settings. Abandonner is
        ' set first, so that if this page is the one leaving, its Navigating handler passes
        ' through BtnFermerClick without asking again.
        If reinitialiseEcran = True Then
            If IsNothing(MyMainWindow) = False Then
                MyMainWindow.ChangerTitle()
                Try
                    Abandonner = True
                    MyMainWindow.fraCadreCentral.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
                    MyMainWindow.pageVide = GestionInterfaces.ApplicationJalveLio.RenvoiePageVide
                Catch
                    Abandonner = False
                End Try
                MsgBox(Traduire("Changements enregistrés !"), vbOKOnly)
                ChangerDroitsDAccess()

                ' End stops the process at once. No later step of this method, and no closing
                ' handler, runs after it.
                If changeLangue = True Then
                    'Temporairement
                    MsgBox(Traduire("Relancez l'application pour valider les modifications !"))
                    End
                End If


            End If

        End If

        'Enregistrement
        ParamAppliValide = True

        ' When the page sits in its own window (Init was called), that window is closed.
        ' Abandonner is set first so that FormeClosing does not ask to save again.
        If IsNothing(ParentPage) = False Then
            'se ferme sur le bouton appliquer
            Abandonner = True
            CType(Parent, Window).Close()
        Else
            ' Only a call from the validate button reloads the navigator. BtnFermerClick calls
            ' this method without a sender, so closing with Yes never reloads it.
            If IsNothing(sender) = False Then
                If sender.Equals(ucBandeauButtons.btnValider) = True Then
                    'Se ferme sur le bouton valider
                    Abandonner = True
                    Try
                        MyMainWindow.RechargerNavigator()
                    Catch
                    End Try
                End If
            End If
            Abandonner = True
        End If
        Return True
    End Function

    ''' <summary>
    ''' Runs the checks in order. The first failure shows its message and returns False. The
    ''' batch-minimum check uses CInt(Val(...)), which rounds to the nearest even integer: "0.4"
    ''' gives 0 and is refused, "0.6" gives 1 and passes.
    ''' </summary>
    Private Function Valider() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        If chkMyriade.IsChecked = True Then
            If CInt(Val(txtLotMini.Text)) = 0 Then
                MsgBox(Traduire("Vous devez indiquer un minimum de livraison en mélange à la carte !"))
                Return False
            End If
        End If

        If IsNothing(cboProprietaire.SelectedItem) = False Then
            If (cboProprietaire.SelectedItem.NomPrenom <> NOM_TECHNICIEN_BASE) Or (NOM_TECHNICIEN_BASE = "") Then
            End If
        Else
            MsgBox(Traduire("Le nom du propriétaire de la base est obligatoire !"))
            Return False
        End If

        If IsNothing(cboUtilisateur.SelectedItem) = True Then
            MsgBox(Traduire("Le nom de l'utilisateur du logiciel est obligatoire !"))
            Return False
        End If

        If IsNothing(cboPays.SelectedItem) = True Then
            MsgBox(Traduire("Vous devez obligatoirement indiquer le pays !"))
            Return False
        End If

        If IsNothing(cboRegion.SelectedItem) = True Then
            MsgBox(Traduire("Vous devez obligatoirement indiquer le client !"))
            Return False
        End If

        ' The PaysRegion table says which countries a client belongs to. If the chosen pair is not
        ' in it, the user must confirm, and answering No cancels the save.
        Dim regionPresente As List(Of PaysRegion) = (From pr In db.PaysRegion Where pr.Code_region = CType(cboRegion.SelectedItem, Region).Code_region And pr.Code_pays = CType(cboPays.SelectedItem, Pays).Code_pays Select pr).ToList

        If regionPresente.Count = 0 Then
            If MsgBox(Traduire("Etes-vous sûr du pays choisi (le client n'en fait pas partie) ?"), vbYesNo) = vbNo Then Return False
        End If

        Return True
    End Function
#End Region

#Region "Evènements"
    Private Sub BtnEnregistrerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' When a download is in progress, the user must confirm before saving. Answering No
        ' cancels the save.
        If ChargementEnCours = True Then
            If MsgBox(Traduire("Un téléchargement est en cours, enregistrer maintenant l'interrompra, on continue  ? ", False, False, ""), vbYesNo, Nothing) = vbNo Then
                Return
            End If
        End If

        EnregistrerModifications(ucBandeauButtons.btnValider)
    End Sub

    ''' <summary>
    ''' Returns True when leaving may go ahead and False to cancel. The button event ignores the
    ''' result, but NavigationServiceNavigating and FormeClosing use it. If Abandonner is already
    ''' True it returns True at once. Otherwise it offers Yes, No or Cancel. Yes saves, and a
    ''' refused save returns False. No leaves without saving. Cancel returns False.
    ''' </summary>
    Private Function BtnFermerClick(ByVal sender As Object, e As RoutedEventArgs) As Boolean Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        If Abandonner = False Then

            Dim rep As Integer


            If ChargementEnCours = True Then
                If MsgBox(Traduire(" Etes-vous sûr de vouloir abandonner le téléchargement en cours ? ", False, False, ""), vbYesNo, Nothing) = vbNo Then
                End If
            End If
            ' The flag is cleared before asking and set back to True only after a successful save.
            ParamAppliValide = False

            rep = MsgBox(Traduire("Voulez-vous enregistrer les modifications apportées ?", False, False, ""), vbYesNoCancel, Nothing)

            If rep = vbYes Then
                If EnregistrerModifications() = True Then
                    ParamAppliValide = True
                    If sender.Equals(ucBandeauButtons.btnFermer) = True Then
                        If IsNothing(ParentPage) = False Then
                            'se ferme sur le bouton appliquer
                            Abandonner = True
                            CType(Parent, Window).Close()
                            Return True
                        End If
                        If sender.Equals(ucBandeauButtons.btnFermer) Then
                            Abandonner = True
                            NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
                        Else
                            Return True
                        End If
                    Else
                        Return True
                    End If
                Else
                    Return False
                End If
            ElseIf rep = vbCancel Then
                Return False
            End If


            ' After a No answer, a page in its own window closes that window. Called from the
            ' Fermer button, the page instead navigates its frame to the empty page. For any other
            ' sender, such as Me passed by NavigationServiceNavigating, it starts no navigation
            ' and returns True so the pending navigation goes ahead.
            If IsNothing(ParentPage) = False Then
                'se ferme sur le bouton appliquer
                Abandonner = True
                CType(Parent, Window).Close()
                Return True
            End If

            If sender.Equals(ucBandeauButtons.btnFermer) Then
                Abandonner = True
                Try
                    NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
                Catch
                End Try

            Else
                Return True
            End If
        End If
        Return True

    End Function

    Private Sub MiseAJourAffichageBoutonAction()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ucBandeauButtons.MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub CboPaysSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboPays.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)




    End Sub

    ''' <summary>
    ''' Ignored until the page is loaded, so the selections made by ChargerParametres never ask for
    ''' a password. Choosing another technician loops on a prompt until the entry matches the value
    ''' GestionPwd.Krypt gives for the stored one (case-insensitive), the entry is empty, or the
    ''' dialog is cancelled. A wrong non-empty entry shows an error and prompts again.
    ''' </summary>
    Private Sub CboUtilisateurSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboUtilisateur.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If Me.IsLoaded = False Then Return
        Dim technicien As Technicien = CType(cboUtilisateur.SelectedItem, Technicien)
        If IsNothing(technicien) = False Then
            If technicien.Code_technicien = codeUtilisateurChoisi Then Return

            Dim pwd As String = TechnicienModel.GetElementByCode(technicien.Code_technicien).Pwd
            pwd = GestionPwd.Krypt(pwd)
            Dim response As String
            Dim annule As Boolean
            Do
                Dim entreePwd As New SandifeedInputBox
                entreePwd.Owner = CType(Parent, Window)
                entreePwd.ShowMessage(Traduire("Entrez le mot de passe de ce technicien : ", False, False, ""), "", "")
                entreePwd.ShowDialog()
                response = entreePwd.ReturnValue
                annule = entreePwd.UserCancellation
                If response <> "" And UCase(response) <> UCase(pwd) Then
                    MsgBox(Traduire("Mot de passe incorrect !", False, False, ""), vbOKOnly, Nothing)
                Else
                    If annule = False And response <> "" Then codeUtilisateurChoisi = technicien.Code_technicien
                End If
            Loop Until UCase(response) = UCase(pwd) Or response = "" Or annule

            ' On a refusal, the combo is set back to the last accepted technician. That assignment
            ' raises this handler again, which returns at once because the code equals
            ' codeUtilisateurChoisi. When the expected value is empty, an empty entry keeps the
            ' new selection without updating codeUtilisateurChoisi.
            If response = "" And pwd <> "" Then
                If annule = False Then MsgBox(Traduire("Vous ne pouvez pas choisir ce technicien !", False, False, ""), vbOKOnly, Nothing)
                cboUtilisateur.SelectedItem = TechnicienModel.GetElementByCode(codeUtilisateurChoisi)
            End If
        End If
    End Sub
    ''' <summary>
    ''' The region list is narrowed to the new owner before the password is asked, so it follows the
    ''' selection even if the selection is then reverted. Reverting raises this handler again, which
    ''' refreshes the regions for the old owner and returns at the codeProprietaireChoisi check.
    ''' </summary>
    Public Sub CboProprietaireSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboProprietaire.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If Me.IsLoaded = False Then Return
        Dim technicien As Technicien = CType(cboProprietaire.SelectedItem, Technicien)
        If IsNothing(technicien) = False Then

            RafraichitPaysRegionTechnicien(technicien.Code_technicien)
            If technicien.Code_technicien = codeProprietaireChoisi Then Return
            Dim pwd As String = TechnicienModel.GetElementByCode(technicien.Code_technicien).Pwd
            pwd = GestionPwd.Krypt(pwd)
            Dim response As String
            Dim annule As Boolean
            Do
                Dim entreePwd As New SandifeedInputBox
                entreePwd.Owner = CType(Parent, Window)
                entreePwd.ShowMessage(Traduire("Entrez le mot de passe de ce technicien : ", False, False, ""), "", "")
                entreePwd.ShowDialog()
                response = entreePwd.ReturnValue
                annule = entreePwd.UserCancellation
                If response <> "" And UCase(response) <> UCase(pwd) Then
                    MsgBox(Traduire("Mot de passe incorrect !", False, False, ""), vbOKOnly, Nothing)
                Else
                    If annule = False And response <> "" Then codeProprietaireChoisi = technicien.Code_technicien
                End If
            Loop Until UCase(response) = UCase(pwd) Or response = "" Or annule

            If response = "" And pwd <> "" Then
                If annule = False Then MsgBox(Traduire("Vous ne pouvez pas choisir ce technicien !", False, False, ""), vbOKOnly, Nothing)
                cboProprietaire.SelectedItem = TechnicienModel.GetElementByCode(codeProprietaireChoisi)
            Else
                ' Once the owner is accepted, the full country and region lists are reloaded, then
                ' narrowed again to the owner's regions with the owner's country.
                ChargerListePays()
                ChargerListeRegion()
                RafraichitPaysRegionTechnicien(technicien.Code_technicien)
            End If


        End If

    End Sub
    ''' <summary>
    ''' Checking the box opens a modal dialog that hosts a CristalSystem page given this page. The
    ''' box stays checked only if _pwdBon is True once the dialog closes. Unchecking asks for
    ''' confirmation, and a No answer checks the box again.
    ''' </summary>
    Private Sub ChkOligoChecked(sender As Object, e As RoutedEventArgs) Handles chkOligo.Checked, chkOligo.Unchecked
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If Me.IsLoaded = False Then Return
        If _oligoChanged = True Then Return
        If e.RoutedEvent.Equals(CheckBox.CheckedEvent) Then
            _pwdBon = False
            Dim winCrypt As New CristalSystem
            winCrypt.init(Me)
            Dim fenetre As New WindowVide
            fenetre.Owner = MyMainWindow
            fenetre.Content = winCrypt
            fenetre.ShowDialog()
            ' The guard is raised before IsChecked is set, so the Checked or Unchecked event that
            ' assignment raises returns early instead of reopening the dialog.
            _oligoChanged = True

            If _pwdBon = True Then
                chkOligo.IsChecked = True
            Else
                chkOligo.IsChecked = False
            End If

            _oligoChanged = False
        Else
            If Me.IsLoaded = False Then Return
            _oligoChanged = True
            If MsgBox(Traduire("ATTENTION, si vous décochez cette option, vous ne pourrez plus la recocher, voulez-vous continuer ?", False, False, ""), vbYesNo, Nothing) = vbNo Then chkOligo.IsChecked = True
            _oligoChanged = False
        End If
    End Sub
    Private Sub ChkMyriadeChecked(sender As Object, e As RoutedEventArgs) Handles chkMyriade.Checked, chkMyriade.Unchecked
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
    End Sub

    ''' <summary>
    ''' Cancels the navigation when BtnFermerClick refuses. Otherwise it drops the hook so that
    ''' later navigations of the same service are not intercepted.
    ''' </summary>
    Private Sub NavigationServiceNavigating(sender As Object, e As NavigatingCancelEventArgs) Handles Navigation.Navigating
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        If BtnFermerClick(Me, New RoutedEventArgs) = False Then
            e.Cancel = True
        Else
            Navigation = Nothing
        End If
    End Sub

    ''' <summary>
    ''' A close that this page started itself (Abandonner True) passes straight through. Any other
    ''' close goes through the save prompt and is cancelled on Cancel or on a refused save.
    ''' </summary>
    Private Sub FormeClosing(sender As Object, e As CancelEventArgs) Handles Win.Closing
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If Abandonner = False Then
            If BtnFermerClick(ucBandeauButtons.btnFermer, New RoutedEventArgs) = False Then e.Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' Parent is the hosting Window only when the page is set directly as window content. When
    ''' Parent is Nothing, Win stays Nothing and no Closing hook is made.
    ''' </summary>
    Private Sub ParamAtelierLoaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Win = CType(Parent, Window)
        Navigation = NavigationService
    End Sub

    Private Sub CboUsineKeyUp(sender As Object, e As KeyEventArgs) Handles cboUsine.KeyUp
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Pressing Delete clears the plant selection. The save then writes an empty default plant.
        If e.Key = Key.Delete Then
            CType(sender, ComboBox).SelectedItem = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Only digits from the main row or the numeric pad and the period key get through. Val in the
    ''' save reads '.' as the decimal separator, so the period is the separator accepted here.
    ''' </summary>
    Private Sub TxtMargeKeyDown(sender As Object, e As KeyEventArgs) Handles txtMarge.KeyDown, txtLotMini.KeyDown
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If (e.Key >= Key.D0 And e.Key <= Key.D9) Or (e.Key >= Key.NumPad0 And e.Key <= Key.NumPad9) Or e.Key = Key.OemPeriod Then
            e.Handled = False
        Else
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Resolves the three paths before opening the overlay. It prefers paths already chosen in
    ''' ucAjouterLogo, and otherwise uses existing files named after the selected logo, with jpg
    ''' tried before png. The icon path is always filled in, whether or not that file exists.
    ''' </summary>
    Private Sub BtnAjouterLogoClick(sender As Object, e As RoutedEventArgs) Handles btnAjouterLogo.Click
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim cheminLogo As String = ""

        If ucAjouterLogo.CheminLogo <> "" Then
            cheminLogo = ucAjouterLogo.CheminLogo
        Else
            If File.Exists(REP_INI & "/" & cboLogo.SelectedItem & ".jpg") Then
                cheminLogo = REP_INI & "/" & cboLogo.SelectedItem & ".jpg"
            ElseIf File.Exists(REP_INI & "/" & cboLogo.SelectedItem & ".png") Then
                cheminLogo = REP_INI & "/" & cboLogo.SelectedItem & ".png"
            End If
        End If

        Dim cheminIcone As String
        If ucAjouterLogo.CheminIcone <> "" Then
            cheminIcone = ucAjouterLogo.CheminIcone
        Else : cheminIcone = REP_APPLI & "/Images/AppIcons/" & cboLogo.SelectedItem & ".ico"
        End If

        Dim cheminBandeau As String = ""
        If ucAjouterLogo.CheminBandeau <> "" Then
            cheminBandeau = ucAjouterLogo.CheminBandeau
        Else
            If File.Exists(REP_INI & "/" & cboLogo.SelectedItem & "_bandeau.jpg") Then
                cheminBandeau = REP_INI & "/" & cboLogo.SelectedItem & "_bandeau.jpg"
            ElseIf File.Exists(REP_INI & "/" & cboLogo.SelectedItem & "_bandeau.png") Then
                cheminBandeau = REP_INI & "/" & cboLogo.SelectedItem & "_bandeau.png"
            End If
        End If


        ' The overlay keeps these paths. EnregistrerModifications reads them back from
        ' ucAjouterLogo to copy the files when saving.
        ucAjouterLogo.SetLogo(cboLogo.SelectedItem, cheminIcone, cheminLogo, cheminBandeau)
        grdAjouterLogo.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub UcAjouterLogoFermer(sender As Object, e As EventArgs) Handles ucAjouterLogo.Fermer
        grdAjouterLogo.Visibility = Windows.Visibility.Hidden
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
    End Sub

    ''' <summary>
    ''' Only hides the overlay. The chosen paths stay in ucAjouterLogo and are applied by the next
    ''' save.
    ''' </summary>
    Private Sub UcAjouterLogoValider(sender As Object, e As EventArgs) Handles ucAjouterLogo.Valider
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        grdAjouterLogo.Visibility = Windows.Visibility.Hidden
    End Sub

    Private Sub CboLogoSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboLogo.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' The add-logo button is hidden for the fixed names tested here and shown for any other
        ' selection, including a custom logo found on disk.
        If cboLogo.SelectedItem = "CYNOBEX" Or cboLogo.SelectedItem = "SYVATRO" Or cboLogo.SelectedItem = "RATION" Or cboLogo.SelectedItem = "LORNENIA" Then
            btnAjouterLogo.Visibility = Windows.Visibility.Hidden
        Else : btnAjouterLogo.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    Private Sub ChkDropboxChecked(sender As Object, e As RoutedEventArgs) Handles chkDropbox.Checked, chkDropbox.Unchecked
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Keeps the Dropbox path panel visible exactly while sync is checked. ChargerBackup relies
        ' on this when it sets the initial value.
        If chkDropbox.IsChecked = True Then
            stpDropbox.Visibility = Windows.Visibility.Visible
        Else
            stpDropbox.Visibility = Windows.Visibility.Hidden
        End If
    End Sub

    Private Sub ChkOneDriveChecked(sender As Object, e As RoutedEventArgs) Handles chkOneDrive.Checked, chkOneDrive.Unchecked
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If chkOneDrive.IsChecked = True Then
            stpOneDrive.Visibility = Windows.Visibility.Visible
        Else
            stpOneDrive.Visibility = Windows.Visibility.Hidden
        End If
    End Sub

    Private Sub BtnChemindropboxClick(sender As Object, e As RoutedEventArgs) Handles btnChemindropbox.Click
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            Using foldersDialog As System.Windows.Forms.FolderBrowserDialog = New System.Windows.Forms.FolderBrowserDialog
                foldersDialog.Description = Traduire("Selectionner le répertoire de Dropbox", False, False, "")
                If txtCheminDropbox.Text <> "" Then foldersDialog.SelectedPath = txtCheminDropbox.Text
                ' The dialog starts from the current path when there is one. Any result other than
                ' None copies SelectedPath back into the box.
                If foldersDialog.ShowDialog <> Windows.Forms.DialogResult.None Then
                    txtCheminDropbox.Text = foldersDialog.SelectedPath
                End If
            End Using
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub

    Private Sub BtnCheminOneDriveClick(sender As Object, e As RoutedEventArgs) Handles btnCheminOneDrive.Click
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            Using foldersDialog As System.Windows.Forms.FolderBrowserDialog = New System.Windows.Forms.FolderBrowserDialog
                foldersDialog.Description = Traduire("Selectionner le répertoire de OneDrive", False, False, "")
                If txtCheminOnedrive.Text <> "" Then foldersDialog.SelectedPath = txtCheminOnedrive.Text
                ' Uses the same rule as the Dropbox picker: the dialog starts from the current
                ' path, and any result other than None copies SelectedPath back.
                If foldersDialog.ShowDialog <> Windows.Forms.DialogResult.None Then
                    txtCheminOnedrive.Text = foldersDialog.SelectedPath
                End If
            End Using
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub

    Private Sub CboRegionSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboRegion.SelectionChanged

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' Each region change rebuilds the regional module list for the newly selected region.
        ChargerModules()

    End Sub

#End Region




End Class
