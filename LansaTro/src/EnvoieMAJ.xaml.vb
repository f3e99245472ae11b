' Provides the page for sending an update package, either over the internet, to a chosen folder,
' or by email to technicians, for the scope given by a Location value. Init must run after the
' constructor: it stores that scope in destinationMAJ, and every later handler branches on it to
' choose titles, technician lists, location lists and which options are visible. On validation,
' bdc checks the inputs for the chosen option and builds the PreparationMaj subclass that matches
' the scope. It then hands each entry of that object's typesMAJ to one IEnvoieMaj sender. After a
' national or regional send it can run an automatic product refresh on a BackgroundWorker, whose
' progress drives pbMAJ.
Imports System.Data.Linq.SqlClient
Imports System.Windows.Controls.Primitives
Imports System.ComponentModel
Imports itextsharp.text
Imports itextsharp.text.pdf
Imports LansaTro.Model.Application


Partial Public Class EnvoieMAJ

#Region "Declarations"

    ''' <summary>
    ''' Replaced by a fresh instance each time the automatic refresh starts, and WorkerDoWorkMAJ
    ''' reads this field. So MajProduitsAtomatique always receives the worker whose ProgressChanged
    ''' and RunWorkerCompleted events are wired to this page.
    ''' </summary>
    Private worker As New BackgroundWorker

    ''' <summary>
    ''' Assigned only in Init; until then it holds the enum's default value. The radio-button
    ''' handlers, ChargerListeLocation, bdc and EnvoiNotes all select their behaviour from it.
    ''' </summary>
    Private destinationMAJ As Location

#End Region

#Region "Public"

    ''' <summary>
    ''' Runs before any scope is known, so it sets only defaults that depend on the global
    ''' connection and FTP write flags. Init then adjusts them for the scope.
    ''' </summary>
    Public Sub New()
        ' Cet appel est requis par le concepteur.
        InitializeComponent()
        GestionApplication.TraduireForm(Me)
        ucBandeauButtons.InitValiderFermer()

        ' When both flags are set, internet sending is preselected in silent mode with no message
        ' and no category overwrite. Otherwise the internet option is hidden altogether, and
        ' support is left unchecked.
        If CONNEXION_ADSL_OUVERTE And ECRITURE_FTP Then
            optInternet.IsChecked = True
            chkSilencieux.IsChecked = True
            chkMessage.IsChecked = False
            chkCategories.IsChecked = False
            ' The internet detail grid starts hidden; AfficheEcran, called from Init, reveals it
            ' again only for regional or national scope.
            grdInternet.Visibility = Visibility.Collapsed
        Else
            optInternet.Visibility = Visibility.Collapsed
            optSupport.IsChecked = False
        End If
        ChargerListeCategories()
        txtPath.IsReadOnly = True
        chkPwd.Visibility = Visibility.Collapsed
        LayoutRecuperation.Visibility = Windows.Visibility.Collapsed

    End Sub

    ''' <summary>
    ''' AfficheEcran runs before the per-scope Select, so it sees the new scope together with the
    ''' option states left by the constructor. The Select then sets the title, the technician tree
    ''' source and which message and category checkboxes appear. ChargerListeLocation fills the
    ''' location list last.
    ''' </summary>
    Public Sub Init(ByVal newLocation As Location)
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        destinationMAJ = newLocation
        AfficheEcran()
        Select Case destinationMAJ
            Case Location.MONDIAL
                txtbTitre.Text = "Envoi MAJ fichiers référence"
                treeTechnicien.ItemsSource = TechniciensViewModel.ChargeResponsablesNationaux()
                stkChoixTechniciens.Visibility = Visibility.Collapsed
                chkMessage.Visibility = System.Windows.Visibility.Collapsed
                lvCategories.Visibility = Visibility.Collapsed
                chkCategories.Visibility = System.Windows.Visibility.Collapsed
            Case Location.PRODUITS_MONDIAUX
                txtbTitre.Text = "Envoi MAJ produits mondiaux"
                treeTechnicien.ItemsSource = TechniciensViewModel.ChargeResponsablesNationaux()
                stkChoixTechniciens.Visibility = Visibility.Collapsed
                chkMessage.Visibility = System.Windows.Visibility.Collapsed
                lvCategories.Visibility = Visibility.Collapsed
                chkCategories.Visibility = System.Windows.Visibility.Collapsed
            ' This is the only case that does not collapse stkChoixTechniciens. It preselects
            ' optResponsablesRegionaux, and it is the only scope whose tree loaders receive True.
            Case Location.NATIONAL
                txtbTitre.Text = "Envoi MAJ produits et modèles nationaux - " & RenvoieNom(CODE_PAYS_BASE, "PAYS")
                treeTechnicien.ItemsSource = TechniciensViewModel.ChargeResponsablesRegionaux(True)
                optResponsablesRegionaux.IsChecked = True
                chkMessage.Visibility = System.Windows.Visibility.Visible
                lvCategories.Visibility = Visibility.Collapsed
                chkCategories.Visibility = System.Windows.Visibility.Collapsed
            Case Location.REGIONAL
                txtbTitre.Text = "Envoi MAJ produits et modèles clients - " & RenvoieNom(CODE_REGION_BASE, "REGION")
                treeTechnicien.ItemsSource = TechniciensViewModel.ChargeTechinciensRegion()
                stkChoixTechniciens.Visibility = System.Windows.Visibility.Collapsed
                chkMessage.Visibility = System.Windows.Visibility.Visible
                lvCategories.Visibility = Visibility.Collapsed
                chkCategories.Visibility = System.Windows.Visibility.Visible
            ' ChargerListeLocation has no branch for this scope, so lvLocation gets no items here.
            Case Location.TECHNICIENS_REGIONAUX
                txtbTitre.Text = "Envoi MAJ des droits d'accès des techniciens - " & RenvoieNom(CODE_REGION_BASE, "REGION")
                treeTechnicien.ItemsSource = TechniciensViewModel.ChargeTechinciensRegion()
                stkChoixTechniciens.Visibility = System.Windows.Visibility.Collapsed
                chkMessage.Visibility = System.Windows.Visibility.Visible
                lvCategories.Visibility = Visibility.Collapsed
                chkCategories.Visibility = System.Windows.Visibility.Visible
            Case Location.TECHNICIEN
                txtbTitre.Text = "Envoi MAJ fichiers des techniciens"
                treeTechnicien.ItemsSource = TechniciensViewModel.ChargeResponsablesRegionaux(False)
                stkChoixTechniciens.Visibility = Visibility.Collapsed
                chkMessage.Visibility = System.Windows.Visibility.Collapsed
                lvCategories.Visibility = Visibility.Collapsed
                chkCategories.Visibility = System.Windows.Visibility.Collapsed
        End Select
        ChargerListeLocation()

        ' The production-version checkbox appears only in test builds, and never for TECHNICIEN
        ' scope. bdc also requires VERSION_TEST before it copies the flag to the preparer.
        If VERSION_TEST And destinationMAJ <> Location.TECHNICIEN Then
            chkVersionProduction.Visibility = Windows.Visibility.Visible
        Else
            chkVersionProduction.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

#End Region

#Region "Private"
    
    ''' <summary>
    ''' Collapses all three detail grids so that AfficheEcran can then reveal only the one that
    ''' matches the checked option.
    ''' </summary>
    Private Sub CacherDetails()
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        grdInternet.Visibility = Visibility.Collapsed
        grdSupport.Visibility = Visibility.Collapsed
        grdNotes.Visibility = Visibility.Collapsed
    End Sub

    Private Sub AfficheEcran()
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        CacherDetails()
        ' IsChecked is a nullable Boolean; an unset value makes the whole condition Nothing, which
        ' If treats as false. The internet grid is shown only for regional or national scope, and
        ' grdLocation follows chkMessage inside it.
        If optInternet.IsChecked And (destinationMAJ = Location.REGIONAL Or destinationMAJ = Location.NATIONAL) Then
            grdInternet.Visibility = Visibility.Visible
            If chkMessage.IsChecked Then
                grdLocation.Visibility = Visibility.Visible
            Else
                grdLocation.Visibility = Visibility.Collapsed
            End If
        End If
        If optSupport.IsChecked Then grdSupport.Visibility = Visibility.Visible
        If optNotes.IsChecked Then grdNotes.Visibility = Visibility.Visible
    End Sub

    ''' <summary>
    ''' ItemsSource is cleared before being reassigned, so the list rebinds even if GetListeElements
    ''' returns the same collection. A failure is only logged, and the list is left empty.
    ''' </summary>
    Private Sub ChargerListeCategories()
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        Try
            lvCategories.ItemsSource = Nothing
            lvCategories.ItemsSource = CategorieViewModel.GetListeElements(True)
        Catch ex As Exception
            Logger.ErrorMessage(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' One handler serves all three send-mode radio buttons, because each of them only needs the
    ''' detail grids recomputed.
    ''' </summary>
    Private Sub OptModeEnvoieClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles optInternet.Click, optSupport.Click, optNotes.Click
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        AfficheEcran()
    End Sub

    Private Sub OptResponsablesRegionauxClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles optResponsablesRegionaux.Click
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        ' Only NATIONAL passes True. TECHNICIENS_REGIONAUX has no case, so the tree keeps its
        ' current source when that scope is active.
        Select Case destinationMAJ
            Case Location.NATIONAL
                treeTechnicien.ItemsSource = TechniciensViewModel.ChargeResponsablesRegionaux(True)
            Case Location.REGIONAL
                treeTechnicien.ItemsSource = TechniciensViewModel.ChargeResponsablesRegionaux(False)
            Case Location.MONDIAL, Location.PRODUITS_MONDIAUX
                treeTechnicien.ItemsSource = TechniciensViewModel.ChargeResponsablesRegionaux(False)
            Case Location.TECHNICIEN
                treeTechnicien.ItemsSource = TechniciensViewModel.ChargeResponsablesRegionaux(False)
        End Select
    End Sub

    Private Sub OptTousTechniciensClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles optTousTechniciens.Click
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        ' Mirrors OptResponsablesRegionauxClick but loads every technician instead of only the
        ' regional leads, with the same True/False split by scope.
        Select Case destinationMAJ
            Case Location.NATIONAL
                treeTechnicien.ItemsSource = TechniciensViewModel.ChargeTousTechniciens(True)
            Case Location.REGIONAL
                treeTechnicien.ItemsSource = TechniciensViewModel.ChargeTousTechniciens(False)
            Case Location.MONDIAL, Location.PRODUITS_MONDIAUX
                treeTechnicien.ItemsSource = TechniciensViewModel.ChargeTousTechniciens(False)
            Case Location.TECHNICIEN
                treeTechnicien.ItemsSource = TechniciensViewModel.ChargeTousTechniciens(False)
        End Select
    End Sub

    ''' <summary>
    ''' Loads lvLocation according to scope. It uses every country for the world scopes, the base
    ''' country's regions sorted by name for TECHNICIEN and NATIONAL, or the base region's
    ''' technicians sorted by last then first name for REGIONAL. Each item is marked selected and
    ''' active, so all are included until the user toggles some with the space key. bdc later passes
    ''' this same ItemsSource to the preparer.
    ''' </summary>
    Private Sub ChargerListeLocation()
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        Dim Resultat As Object
        Try
            Select Case destinationMAJ
                Case Location.MONDIAL, Location.PRODUITS_MONDIAUX
                    Resultat = PaysViewModel.GetListeElements
                    For Each unPays As Pays In Resultat
                        unPays.Etat.EstSelectionne = True
                        unPays.Etat.EstActive = True
                    Next
                    lvLocation.ItemsSource = Resultat
                Case Location.TECHNICIEN
                    ' TECHNICIEN and NATIONAL run the same region query against the shared db
                    ' context.
                    Dim temp As List(Of Region) = (From pr In db.PaysRegion Where pr.Code_pays = CODE_PAYS_BASE Order By pr.RegionX.Nom Select pr.RegionX).ToList
                    For Each uneRegion In temp
                        uneRegion.Etat.EstSelectionne = True
                        uneRegion.Etat.EstActive = True
                    Next
                    lvLocation.ItemsSource = temp
                Case Location.NATIONAL
                    Dim temp As List(Of Region) = (From pr In db.PaysRegion Where pr.Code_pays = CODE_PAYS_BASE Order By pr.RegionX.Nom Select pr.RegionX).ToList
                    For Each uneRegion In temp
                        uneRegion.Etat.EstSelectionne = True
                        uneRegion.Etat.EstActive = True
                    Next
                    lvLocation.ItemsSource = temp
                Case Location.REGIONAL 'Techniciens
                    ' Goes through RegionTechnicien to reach the technician entities of the base
                    ' region, sorted by last name and then first name.
                    Dim temp As List(Of Technicien) = (From pr In db.RegionTechnicien Where pr.Code_region = CODE_REGION_BASE Order By pr.TechnicienX.Nom, pr.TechnicienX.Prenom Select pr.TechnicienX).ToList
                    For Each tech In temp
                        tech.Etat.EstSelectionne = True
                        tech.Etat.EstActive = True
                    Next
                    lvLocation.ItemsSource = temp
            End Select
        Catch ex As Exception
            Logger.ErrorMessage(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' The dialog opens at the current path when one exists. Cancel also passes the test below and
    ''' copies SelectedPath back, but since that was seeded from txtPath the text normally stays the
    ''' same.
    ''' </summary>
    Private Sub BtnParcoursirClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnParcoursir.Click
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        Using fd As New Windows.Forms.FolderBrowserDialog
            fd.Description = Traduire("Selectionner le répertoire temporaire")
            If txtPath.Text <> "" Then fd.SelectedPath = txtPath.Text
            If fd.ShowDialog <> Windows.Forms.DialogResult.None Then txtPath.Text = fd.SelectedPath
        End Using
    End Sub

    ''' <summary>
    ''' The code manager is initialised, and its send module is activated only for developers or
    ''' administrators. The send is refused when a newer application version exists. If bdc throws,
    ''' the cursor is restored, the error is logged and the module is deactivated and applied. A
    ''' normal return leaves the module as it was set.
    ''' </summary>
    Private Sub BtnValiderClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        Dim gestionnaireCode As New GestionCode()
        gestionnaireCode.InitialiserGestionCode()
        If DEVELOPPEUR Or ADMINISTRATEUR Then gestionnaireCode.ActiverModuleEnvoieMaj()
        If Not ValiderVersionApplication() Then
            Exit Sub
        End If
        Try
            bdc()
        Catch ex As Exception
            System.Windows.Input.Mouse.OverrideCursor = Cursors.Arrow
            Logger.ErrorMessage(ex, Reflection.MethodBase.GetCurrentMethod)
            gestionnaireCode.DesactiverModuleEnvoieMaj()
            gestionnaireCode.AppliquerModifications()
        End Try
    End Sub

    ''' <summary>
    ''' Runs the whole send. It picks the preparer for the scope, validates the inputs of the
    ''' checked option, and lets PrepareMaj build the data. Each update type then goes out through
    ''' the chosen sender, the send state is saved, and the user may be offered an automatic product
    ''' refresh. Each early exit restores the arrow cursor wherever the wait cursor has already been
    ''' set.
    ''' </summary>
    Private Sub bdc()

        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        Dim repSupport As String = ""
        Dim listeTechniciens As New List(Of Technicien)
        Dim recupeDonnees As Boolean
        Dim prepareMAJ As PreparationMaj

        'Renvoyer l'instance
        Select Case destinationMAJ
            Case Location.TECHNICIEN
                prepareMAJ = New PrepareMajTechnicien()
            Case Location.REGIONAL
                prepareMAJ = New PrepareMajRegional()
            Case Location.TECHNICIENS_REGIONAUX
                prepareMAJ = New PrepareMajTechniciensRegionaux()
            Case Location.NATIONAL
                prepareMAJ = New PrepareMajNational()
            Case Location.MONDIAL
                prepareMAJ = New PrepareMajMondial()
            Case Location.PRODUITS_MONDIAUX
                prepareMAJ = New PrepareMAJProduitsMondiaux()
            Case Else
                prepareMAJ = Nothing
        End Select


        If optInternet.IsChecked Then
            If ((destinationMAJ = Location.REGIONAL) Or destinationMAJ = Location.NATIONAL) Then
                ' The first and third clauses cannot both hold when IsChecked is Nothing, so in
                ' practice this fires only when the box is checked and the comment is empty. For
                ' example, checked with text "" gives the prompt, while an undetermined box passes
                ' through.
                If (chkMessage.IsChecked = True Or chkMessage.IsChecked Is Nothing) AndAlso txtCommentaire.Text = "" AndAlso chkMessage.IsChecked IsNot Nothing Then
                    MsgBox(Traduire("Saisissez le message"))
                    Exit Sub
                End If
                Select Case destinationMAJ
                    Case Location.REGIONAL, Location.NATIONAL
                        ' Only regional and national internet sends take their target list from
                        ' lvLocation, including the per-item EstSelectionne flags the user
                        ' toggled.
                        prepareMAJ.ListeLocations = lvLocation.ItemsSource
                End Select
            End If
            'Surcharge du curseur
            System.Windows.Input.Mouse.OverrideCursor = Cursors.Wait
            ' An empty result from the write-access check is treated as an unreachable FTP site,
            ' and the send stops before anything is prepared.
            If ControleURLAccessibleEcriture(URLEcriture.SolviviaNouveau) = "" Then
                System.Windows.Input.Mouse.OverrideCursor = Cursors.Arrow
                MsgBox(Traduire("Le site FTP n'est pas accessible, impossible de continuer !"))
                Exit Sub
            End If
        End If
        If optNotes.IsChecked Then
            ' For email sending, the technicians picked in the tree become the preparer's target
            ' list; a Nothing result stops the send.
            listeTechniciens = TechniciensViewModel.RenvoieListeTechniciens(treeTechnicien.ItemsSource)
            If IsNothing(listeTechniciens) Then
                System.Windows.Input.Mouse.OverrideCursor = Cursors.Arrow
                MsgBox(Traduire("Choisissez des techniciens !"))
                Exit Sub
            End If
            prepareMAJ.ListeLocations = listeTechniciens

        End If

        If optSupport.IsChecked Then
            repSupport = txtPath.Text
            ' A trailing backslash is removed before confirmation and before the folder is stored
            ' as RepDestination; for example "D:\Maj\" becomes "D:\Maj".
            If Right(repSupport, 1) = "\" Then repSupport = Left(repSupport, Len(repSupport) - 1)
            If MsgBox(Traduire("Voulez-vous déposer cette mise à jour sous ") & repSupport & " ?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then Exit Sub
        End If
        System.Windows.Input.Mouse.OverrideCursor = Cursors.Wait
        Me.UpdateLayout()


        If Not IsNothing(prepareMAJ) Then
            ' The flag is only ever set here, never cleared, which works because a new preparer is
            ' created on every click.
            If chkVersionProduction.IsChecked And VERSION_TEST Then prepareMAJ.MajVersionProduction = True
            ' A False result from preparation ends the send without any message from this page,
            ' restoring the cursor first.
            If prepareMAJ.PrepareMaj() = False Then
                System.Windows.Input.Mouse.OverrideCursor = Cursors.Arrow
                Exit Sub
            End If
            Dim envoiMaj As IEnvoieMaj
            ' The sender is chosen from the checked option, with folder sending as the fallback.
            ' The options that sender relies on are copied onto the preparer before any update
            ' type is sent.
            If optNotes.IsChecked Then
                envoiMaj = New EnvoieMajNotes()
                prepareMAJ.Pwd = chkPwd.IsChecked
            ElseIf optInternet.IsChecked Then
                envoiMaj = New EnvoieMajInternet()
                prepareMAJ.Silencieux = chkSilencieux.IsChecked
                If destinationMAJ = Location.NATIONAL Then prepareMAJ.ListeCategories = lvCategories.ItemsSource
                ' Overwrite is requested only for REGIONAL scope with the categories box checked;
                ' other scopes never set it.
                If chkCategories.IsChecked And destinationMAJ = Location.REGIONAL Then prepareMAJ.Ecrase = True
                If chkMessage.IsChecked Then
                    prepareMAJ.MessageInformatif = True
                    prepareMAJ.Commentaire = txtCommentaire.Text
                End If
            Else
                envoiMaj = New EnvoieMajFile()
                prepareMAJ.RepDestination = repSupport
            End If


            ' Every update type produced by the preparer goes through the same sender and the same
            ' preparer, one after another, with the scope passed along.
            For Each ma As ITypeMAJ In prepareMAJ.typesMAJ
                envoiMaj.EnvoieMaj(prepareMAJ, destinationMAJ, ma)
            Next

            System.Windows.Input.Mouse.OverrideCursor = Cursors.Arrow
            ' State is saved only after every update type has been sent; an exception in the loop
            ' skips it and reaches the handler in BtnValiderClick.
            prepareMAJ.SauvegarderEtatMaj()
            ' Decides whether to offer the product refresh and loads the product lists it works
            ' on. NATIONAL loads the national product lists only if the base region updates
            ' automatically or the user is a region lead. REGIONAL always loads the regional
            ' products. If no preparer exists, recupeDonnees keeps its default of False.
            Select Case destinationMAJ
                Case Location.NATIONAL
                    Dim r = RegionModel.GetElementByCode(CODE_REGION_BASE)
                    If r.MAJ_automatique Then
                        recupeDonnees = True
                        ListeProduitsNationauxAModifier = (From source In db.ProduitNational Where source.Code_pays = CODE_PAYS_BASE).ToList
                    End If
                    If EST_RESPONSABLE_REGION Then
                        recupeDonnees = True
                        ListeProduitsNationauxVersRegonauxAModifier = (From source In db.ProduitNational Where source.Code_pays = CODE_PAYS_BASE).ToList
                    End If
                Case Location.REGIONAL
                    recupeDonnees = True
                    ListeProduitsRegionauxAModifier = ProduitRegionalRepository.GetListeProduitsRegionaux(-1)
                Case Else
                    recupeDonnees = False
            End Select
        End If
        If recupeDonnees Then
            ' Declining leaves the product lists loaded but starts nothing.
            If MsgBox(Traduire("Il est conseillé de mettre à jour les produits éleveurs, ") & Traduire("voulez-vous que ce soit fait maintenant automatiquement ?"), _
            MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                LayoutRecuperation.Visibility = Windows.Visibility.Visible
                lblProgress.Text = ""
                lblTable.Text = ""
                pbMAJ.Value = 0
                ' The progress total is the sum of the loaded lists, and the national list counts
                ' only when the base region updates automatically. Example: 80 national products
                ' with automatic update and a region lead give 80 + 80 = 160 as the maximum.
                Dim NombreLignes As Integer = 0
                If Not IsNothing(ListeProduitsRegionauxAModifier) Then NombreLignes += ListeProduitsRegionauxAModifier.Count
                If Not IsNothing(ListeProduitsNationauxAModifier) Then
                    Dim rcl = RegionModel.GetElementByCode(CODE_REGION_BASE)
                    If Not IsNothing(rcl) Then
                        If rcl.MAJ_automatique Then NombreLignes += ListeProduitsNationauxAModifier.Count
                    End If
                End If
                If Not IsNothing(ListeProduitsNationauxVersRegonauxAModifier) Then NombreLignes += ListeProduitsNationauxVersRegonauxAModifier.Count
                pbMAJ.Maximum = NombreLignes

                With pbMAJ
                    .Minimum = 0
                    .Maximum = NombreLignes
                    .Value = 0
                End With
                ' A new worker is built for each run so that its handlers are attached exactly
                ' once. WorkerReportsProgress must be True before ReportProgress is called, or
                ' BackgroundWorker throws InvalidOperationException.
                worker = Nothing
                worker = New BackgroundWorker()
                AddHandler worker.DoWork, AddressOf WorkerDoWorkMAJ
                AddHandler worker.ProgressChanged, AddressOf WorkerProgressChanged
                AddHandler worker.RunWorkerCompleted, AddressOf WorkerRunWorkerCompleted
                worker.WorkerReportsProgress = True
                worker.RunWorkerAsync()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs on the worker thread, so the application culture is applied to that thread first.
    ''' Progress 0 is reported before MajProduitsAtomatique receives the worker, which it can use to
    ''' report its own progress.
    ''' </summary>
    Private Sub WorkerDoWorkMAJ(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        GestionApplication.ChangerCultureInfo()
        worker.ReportProgress(0)
        Dim majautomatique As New MajProduitsAtomatique(worker)
        majautomatique.LancerMajProduit()
    End Sub

    ''' <summary>
    ''' ProgressPercentage is used as an absolute row count against the row total set in bdc, so the
    ''' label reads like "35/160" rather than a percentage. Any UserState text is shown in lblTable.
    ''' </summary>
    Private Sub WorkerProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        pbMAJ.Value = e.ProgressPercentage
        lblProgress.Text = pbMAJ.Value & "/" & pbMAJ.Maximum
        GestionApplication.EcritLog(lblProgress.Text)
        If Not IsNothing(e.UserState) Then lblTable.Text = e.UserState.ToString
    End Sub

    ''' <summary>
    ''' Hides the progress panel whether the run succeeded or failed; a worker error is only logged,
    ''' and the user is shown no message.
    ''' </summary>
    Private Sub WorkerRunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        LayoutRecuperation.Visibility = Windows.Visibility.Collapsed
        If e.Error IsNot Nothing Then
            Logger.ErrorMessage(e.Error, Reflection.MethodBase.GetCurrentMethod)
        End If
    End Sub

    ''' <summary>
    ''' The space key flips EstSelectionne on the selected item through late binding. That works for
    ''' the Pays, Region or Technicien items that ChargerListeLocation may have loaded.
    ''' </summary>
    Private Sub LvLocationKeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles lvLocation.KeyUp
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        If e.Key = Windows.Input.Key.Space And Not IsNothing(lvLocation.SelectedItem) Then
            lvLocation.SelectedItem.Etat.EstSelectionne = Not lvLocation.SelectedItem.Etat.EstSelectionne
        End If
    End Sub

    ''' <summary>
    ''' Restores the internet-only controls. The message and category boxes appear only for the
    ''' scopes that use them, and grdInternet is shown only when a message is already requested.
    ''' </summary>
    Private Sub OptInternetChecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles optInternet.Checked
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        chkSilencieux.Visibility = Windows.Visibility.Visible
        chkPwd.Visibility = Windows.Visibility.Collapsed
        If destinationMAJ = Location.REGIONAL Or destinationMAJ = Location.NATIONAL Then
            chkMessage.Visibility = System.Windows.Visibility.Visible
            If chkMessage.IsChecked Then grdInternet.Visibility = Windows.Visibility.Visible
            If destinationMAJ = Location.REGIONAL Then chkCategories.Visibility = Windows.Visibility.Visible
        End If
    End Sub


    ''' <summary>
    ''' Email mode shows the password checkbox and hides the controls that apply only to internet
    ''' sending.
    ''' </summary>
    Private Sub OptNotesChecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles optNotes.Checked
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        chkSilencieux.Visibility = Windows.Visibility.Collapsed
        chkPwd.Visibility = Windows.Visibility.Visible
        chkMessage.Visibility = System.Windows.Visibility.Collapsed
        chkCategories.Visibility = System.Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Every time folder mode is checked, the target path is reset to the application folder,
    ''' replacing any path chosen earlier.
    ''' </summary>
    Private Sub OptSupportChecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles optSupport.Checked
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        chkSilencieux.Visibility = Windows.Visibility.Collapsed
        chkPwd.Visibility = Windows.Visibility.Collapsed
        txtPath.Text = REP_APPLI
        chkMessage.Visibility = System.Windows.Visibility.Collapsed
        chkCategories.Visibility = System.Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Closing leaves this page by navigating to the application's empty page.
    ''' </summary>
    Private Sub BtnFermerClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        Me.NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
    End Sub

    ''' <summary>
    ''' The path box is read-only, so any key pressed in it opens the folder dialog instead of
    ''' editing.
    ''' </summary>
    Private Sub TxtPathKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtPath.KeyDown
        BtnParcoursirClick(btnParcoursir, New Windows.RoutedEventArgs)
    End Sub

    ''' <summary>
    ''' Handles both Checked and Unchecked, so grdLocation always follows the message checkbox.
    ''' </summary>
    Private Sub ChkMessageChecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkMessage.Checked, chkMessage.Unchecked
        If chkMessage.IsChecked Then
            grdLocation.Visibility = Visibility.Visible
        Else
            grdLocation.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Emails each listed technician either the update archive with an explanatory body or, in
    ''' password mode, that technician's own password. The archive is chosen by scope; for NATIONAL
    ''' and REGIONAL, maj_donnees.zip in repInter is first copied to a scope-specific name.
    ''' </summary>
    Private Sub EnvoiNotes(ByVal listeTechniciens As List(Of Technicien), ByVal repInter As String)
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        Dim LeMsg As String = ""
        Dim Message As String = ""
        Dim fichier As String
        Dim eMail As String
        Dim PourCeTechnicien As String
        Dim NbEnvoyes, i As Integer
        Dim IntituleVendeur As String

        Message = ""
        Dim Commentaire As String = ""

        Windows.Input.Mouse.OverrideCursor = Cursors.Wait

        ' In password mode neither a comment nor the shared body is built, because every
        ' technician gets a personal password text instead.
        If chkPwd.IsChecked = False Then Commentaire = InputBox(Traduire("Commentaire à ajouter à votre message (<Entrée> si rien) :"))
        If chkPwd.IsChecked = False Then
            LeMsg = "Le " & Format(Date.Now, "dd/MM/yyyy") & vbCr & vbCr
            If destinationMAJ = Location.TECHNICIEN Then
                LeMsg = LeMsg & Traduire("Voici une mise à jour des fichiers techniciens") & NOM_APPLI & vbCr
            Else
                LeMsg = LeMsg & Traduire("Voici une mise à jour des fichiers ") & NOM_APPLI & vbCr
            End If

            LeMsg = LeMsg & Traduire("Le fichier joint doit être détaché sur le bureau ou dans le répertoire de l'application") & vbCr & vbCr
            LeMsg = LeMsg & Traduire("Vous pourrez alors récupérer ces données simplement en lançant ") & NOM_APPLI & vbCr & vbCr
            LeMsg = LeMsg & Traduire("S'il est déjà lancé, refermez-le et relancez-le")
            If Commentaire <> "" Then LeMsg = LeMsg & vbCr & vbCr & Commentaire
            LeMsg = LeMsg & vbCr & vbCr & vbCr & "         Cordialement" & vbCr & vbCr
            Dim intitule As String = ""
            Dim nom As String = RenvoieNom(CODE_TECHNICIEN_BASE, "TECHNICIEN", intitule)
            LeMsg = LeMsg & "               " & intitule & " " & nom
        End If
        Select Case destinationMAJ
            Case Location.MONDIAL
                Message = repInter & "\maj_donnees.zip"
            Case Location.PRODUITS_MONDIAUX
                If GestionInterfaces.ApplicationJalveLio.Icownic Then
                    Message = repInter & "\maj_donnees_icownic.zip"
                Else
                    Message = repInter & "\maj_donnees_caltalin.zip"
                End If
            Case Location.NATIONAL
                ' The country label is appended to the archive name; REGIONAL uses the region code
                ' instead, for example a code of 12 gives "maj_donnees12.zip".
                IntituleVendeur = RenvoieNom(CODE_PAYS_BASE, "PAYS", , , , , , True)
                Message = repInter & "\maj_donnees" & IntituleVendeur & ".zip"
                FileCopy(repInter & "\maj_donnees.zip", Message)
            Case Location.REGIONAL
                Message = repInter & "\maj_donnees" & CODE_REGION_BASE & ".zip"
                FileCopy(repInter & "\maj_donnees.zip", Message)
            Case Location.TECHNICIEN
                Message = repInter & "\maj_techniciens.zip"
            Case Else
                Message = repInter & "\maj_donnees.zip"

        End Select
        NbEnvoyes = 0
        ' Technicians without an email are logged and reported in a message box and get no mail.
        ' NbEnvoyes counts only those mailed, and the last argument is True once it equals the
        ' list count.
        For i = 0 To listeTechniciens.Count - 1
            eMail = TechnicienModel.GetElementByCode(listeTechniciens(i).Code_technicien).Email
            If eMail = "" Then
                GestionApplication.EcritLog("L'email de " & listeTechniciens(i).Prenom & " " & listeTechniciens(i).Nom & " est vide !")
            Else
                GestionApplication.EcritLog("L'email de " & listeTechniciens(i).Prenom & " " & listeTechniciens(i).Nom & " est " & eMail)
            End If
            If eMail = "" Then
                MsgBox(listeTechniciens(i).Prenom & " " & listeTechniciens(i).Nom & Traduire(" : pas d'Email saisi !"))
            Else
                NbEnvoyes = NbEnvoyes + 1
                If chkPwd.IsChecked = False Then
                    PourCeTechnicien = LeMsg
                    EnvoieMessageParMail(eMail, "Email " & NOM_APPLI & " - " & Date.Now.ToShortDateString, PourCeTechnicien, _
                                            Message, listeTechniciens.Count = NbEnvoyes)
                Else
                    ' The password is read again from TechnicienModel by code rather than from the
                    ' listed entity.
                    PourCeTechnicien = Traduire("Voici votre mot de passe technicien ") & NOM_APPLI & Date.Now.Year & " : " & TechnicienModel.GetElementByCode(listeTechniciens(i).Code_technicien).Pwd
                    PourCeTechnicien = PourCeTechnicien & vbCr & vbCr & vbCr & Traduire("         Cordialement") & vbCr & vbCr
                    PourCeTechnicien = PourCeTechnicien & Traduire("               Le métier Ruminants")
                    EnvoieMessageParMail(eMail, Traduire("Mot de passe " & NOM_APPLI), PourCeTechnicien, "", listeTechniciens.Count = NbEnvoyes)
                End If
            End If
        Next
        System.Windows.Input.Mouse.OverrideCursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Returns False and explains why when the server reports a newer version than the user's,
    ''' which blocks sending in BtnValiderClick. Any exception during the check returns True, so the
    ''' send goes ahead. A line break is added before the closing sentence unless the message
    ''' already ends with one.
    ''' </summary>
    Public Function ValiderVersionApplication() As Boolean
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        Try

            Dim controleurVersion = New VersionController(Services.ApplicationType.Caltalin)
            Dim isUpdateAvailable As Boolean = controleurVersion.IsUpdateAvailable()
            If isUpdateAvailable Then
                Dim message As String = Traduire("Attention ! Vous avez la version ") & controleurVersion.PrintUserVersion()
                message += Traduire(" alors que le version actuelle est la ") & controleurVersion.PrintServerVersion()
                If Right(message, 1) <> vbLf Then message = message & vbCrLf
                message += Traduire("Il ne vous sera pas possible d'envoyer des mises à jour tant que votre version de programme ne sera pas la dernière")
                MsgBox(message)
                Return False
            End If
            Return True
        Catch ex As Exception
            Return True
        End Try
    End Function


#End Region
End Class
