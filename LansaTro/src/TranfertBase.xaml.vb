' Copies selected eleveurs of one source technician and region, with their calculations, products,
' models, road books, epuisettes and Evremex recipes, from the transfer database into the main
' base under CODE_TECHNICIEN_BASE and CODE_REGION_BASE. Ticking eleveurs or category boxes calls
' ChargerListeTransfert, which fills one grid per record kind. The Suivant button copies those
' grids' lists into fields and starts a BackgroundWorker. WorkerDoWork walks the lists in a fixed
' order and calls TransfererTablesLiees, which copies the master row and each linked table through
' TransfertTable with SQL text read via myTransfertConnector and written via myBaseConnector. Each
' copied eleveur, product and calculation gets a new code, and its old-to-new pair is kept so
' later rows can rewrite their foreign codes, while listeCodesEleveursTransferes keeps copied
' eleveurs out of the source grid afterwards.
Imports LansaTro.BandeauButtons
Imports System.Windows.Controls.Primitives
Imports System.Data.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Input
Imports System.Windows.Threading
Imports System.Data.SqlServerCe
Imports System.ComponentModel
Imports System.Text.RegularExpressions

Public Class TranfertBase
    ''' <summary>
    ''' Every dbTransfert query in ChargerListeEleveur and ChargerListeTransfert filters on these
    ''' two codes; the parameterless constructor leaves both at 0.
    ''' </summary>
    Private codeUserTransfert As Integer
    Private codeRegionTransfert As Integer
    ''' <summary>
    ''' Old-to-new pairs matched on initial code, initial user and initial region; this one is
    ''' rebuilt at the start of each run.
    ''' </summary>
    Private correspondanceEleveurs As List(Of Correspondance)
    ''' <summary>
    ''' Created on the first run only and kept afterwards, so a product copied earlier in the same
    ''' window is found by the duplicate check in WorkerDoWork and not copied again.
    ''' </summary>
    Private correspondanceProduits As List(Of Correspondance)
    ''' <summary>
    ''' Also created once and kept; EstCalculDejaCorrespondu searches it so a calculation is never
    ''' given two new codes, even across runs.
    ''' </summary>
    Private correspondanceCalculs As List(Of Correspondance)
    ''' <summary>
    ''' Snapshots of the grids' ItemsSource taken on the UI thread by BtnTransfertClick;
    ''' WorkerDoWork reads these instead of the controls, and Nothing means that category's loop is
    ''' skipped.
    ''' </summary>
    Private listeProduitsATransferes As List(Of Produit)
    Private listeCalculsATransferes As List(Of Calcul)
    Private listeModelesATransferes As List(Of Modele)
    Private listeRoadBooksATransferes As List(Of ITK)
    Private listeEpuisettesATransferes As List(Of Epuisette)
    Private listeEvremexesATransferes As List(Of EvremexRecette)
    ''' <summary>
    ''' Source eleveur codes already copied, COMMUN included; created on the first run and never
    ''' cleared, so ChargerListeEleveur keeps them out of the source grid for the rest of the
    ''' window's life.
    ''' </summary>
    Private listeCodesEleveursTransferes As List(Of Integer)
    ''' <summary>
    ''' The parameterless constructor leaves this empty, so there only the fin and prec calculation
    ''' codes count as codes to rewrite.
    ''' </summary>
    Private listeTablesMaitresATransferer As New List(Of String)
    ''' <summary>
    ''' Links the source COMMUN eleveur to the destination one; COMMUN is never copied, and
    ''' WorkerDoWork and TransfertTable reuse its CodeTransfert instead.
    ''' </summary>
    Private correspondanceEleveurCommun As Correspondance
    ''' <summary>
    ''' Ticked source eleveurs, rebuilt by each BtnTransfertClick and read by WorkerDoWork on the
    ''' worker thread.
    ''' </summary>
    Private listeEleveursSelectionnes As New List(Of Eleveur)
    Private worker As BackgroundWorker
    ''' <summary>
    ''' Set once cancellation is asked, so leaving the close button no longer restores the wait
    ''' cursor.
    ''' </summary>
    Dim fermeture As Boolean = False

    'Contructeur
    Sub New()
        ' Cet appel est requis par le concepteur.
        InitializeComponent()
        ' Only translation, button setup and the mode layout happen here; the grids are not
        ' loaded, and the source codes and master table list stay at their defaults.
        GestionApplication.TraduireForm(Me)
        ucBandeauButtons.InitValiderTransfertEleveur()
        InitView()

    End Sub
    ''' <summary>
    ''' codeUser and codeRegion choose which rows of the transfer database are offered and copied.
    ''' </summary>
    Sub New(ByVal codeUser As Integer, ByVal codeRegion As Integer)
        ' Cet appel est requis par le concepteur.
        InitializeComponent()
        GestionApplication.TraduireForm(Me)
        ucBandeauButtons.InitValiderTransfertEleveur()
        codeUserTransfert = codeUser
        codeRegionTransfert = codeRegion

        'Initialiser la barre de patience
        grdPatience.Visibility = Windows.Visibility.Collapsed
        If ADMINISTRATEUR Then
            stkRadioButtonsAdministrateur.Visibility = Windows.Visibility.Visible
        Else
            stkRadioButtonsAdministrateur.Visibility = Windows.Visibility.Collapsed
        End If
        ' Default selection: calculations, epuisettes and road books on; models, products and
        ' Evremex off. Non-administrators cannot change it, because the panel is hidden.
        For Each c In {chkCalculs, chkEpuisettes, chkITKs}
            c.IsChecked = True
        Next
        For Each c In {chkModeles, chkProduits, chkEvremexes}
            c.IsChecked = False
        Next

        ' Must run before the two COMMUN loops below, which scan the ItemsSource of both eleveur
        ' grids.
        ChargerListeEleveur()
        tabcrtlTransfert.Visibility = Windows.Visibility.Collapsed
        ' Only codes of these tables, and the fin and prec calculation codes, are rewritten in
        ' copied rows (EstChampARemplacer); any other code column is copied as is.
        listeTablesMaitresATransferer.Add("ELEVEUR")
        listeTablesMaitresATransferer.Add("PRODUIT")
        listeTablesMaitresATransferer.Add("CALCUL")
        correspondanceEleveurCommun = New Correspondance()
        ' Takes the first source eleveur whose Nom_exploitation is exactly COMMUN; if there is
        ' none, the initial codes of the correspondence are left unset.
        For Each direc In dgEleveursBase.ItemsSource
            If DirectCast(direc, Eleveur).Nom_exploitation = "COMMUN" Then
                correspondanceEleveurCommun.CodeInitial = DirectCast(direc, Eleveur).Code_eleveur
                correspondanceEleveurCommun.CodeUserInitial = DirectCast(direc, Eleveur).Code_user
                correspondanceEleveurCommun.CodeRegionUserInitial = DirectCast(direc, Eleveur).Code_region_user
                Exit For
            End If
        Next
        ' The destination COMMUN code becomes CodeTransfert; if the main base has no COMMUN
        ' eleveur it stays unset.
        For Each direc As Eleveur In dgEleveursExistant.ItemsSource
            If direc.Nom_exploitation = "COMMUN" Then
                correspondanceEleveurCommun.CodeTransfert = direc.Code_eleveur
                Exit For
            End If
        Next
        ' InitView only changes tab and check box visibility and labels, so the default check
        ' states set above stay in force.
        InitView()

    End Sub
    Private Sub InitView()
        ' Icownic mode shows Programmes alimentaires instead of Road books and hides epuisettes
        ' and Evremex. chkITKs then stands for the feeding programmes.
        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            tabRoadBooks.Visibility = Windows.Visibility.Collapsed
            tabProgrammesAlimentaires.Visibility = Windows.Visibility.Visible
            tabEpuisettes.Visibility = Windows.Visibility.Collapsed
            tabEvremexes.Visibility = Windows.Visibility.Collapsed
            chkEpuisettes.Visibility = Windows.Visibility.Collapsed
            ' The hidden chkITKs keeps the True set by the constructor, so feeding programmes are
            ' still listed and copied in this mode.
            chkITKs.Visibility = Windows.Visibility.Collapsed
            chkEvremexes.Visibility = Windows.Visibility.Collapsed
            chkITKs.Content = TraitementChaines.Traduire("Programmes alimentaires")
        Else
            tabProgrammesAlimentaires.Visibility = Windows.Visibility.Collapsed
            chkITKs.Content = TraitementChaines.Traduire("Road books")
        End If
    End Sub
    ''' <summary>
    ''' sender is late-bound and only its IsChecked is read; the state is copied into Ok of the
    ''' grid's selected row, if any, and the transfer grids are rebuilt either way.
    ''' </summary>
    Private Sub ClickChkProduit(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim myChk As Boolean = CBool(sender.IsChecked)
        If Not IsNothing(dgEleveursBase.SelectedItem) Then
            If myChk Then
                dgEleveursBase.SelectedItem.Ok = True
            Else
                dgEleveursBase.SelectedItem.Ok = False
            End If
        End If
        ChargerListeTransfert()
    End Sub
    Private Sub ClickCheckedAll(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim listeBase As List(Of Eleveur) = dgEleveursBase.ItemsSource
        Dim myChk As Boolean = CBool(sender.IsChecked)
        ' With no source list there is nothing to tick, and the transfer grids are not rebuilt.
        If IsNothing(listeBase) Then
            Exit Sub
        End If
        For Each eleveur In listeBase
            eleveur.Ok = myChk
        Next
        ' Resetting ItemsSource to Nothing and back makes the grid regenerate its rows so the
        ' changed Ok values show.
        dgEleveursBase.ItemsSource = Nothing
        dgEleveursBase.ItemsSource = listeBase
        ChargerListeTransfert()

    End Sub
    Private Sub DgEleveursBaseMouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles dgEleveursBase.MouseDoubleClick

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If IsNothing(dgEleveursBase.SelectedItem) Then Exit Sub
        Dim parent As [DependencyObject] = VisualTreeHelper.GetParent(DirectCast(e.OriginalSource, DependencyObject))
        'Réalisable que si on clique directement sur un cell ou une row (contentPresenter)
        If TypeOf parent Is ContentPresenter Then
            Dim eleveur = dgEleveursBase.SelectedItem
            If IsNothing(eleveur) Then
                Exit Sub
            End If
            'BD de transfert pour le param éleveur
            Dim sauvDb As Basesandeasy = db
            db = dbTransfert
            Dim sauvCodeTechnicienBase As Integer = CODE_TECHNICIEN_BASE
            CODE_TECHNICIEN_BASE = codeUserTransfert
            Dim skinParamEleveur As New Param_Eleveur()
            skinParamEleveur.Init(Me, eleveur, True)
            Dim paramEleveurWindow As New WindowVide()
            paramEleveurWindow.Owner = MyMainWindow
            paramEleveurWindow.Content = skinParamEleveur
            paramEleveurWindow.ShowDialog()
            db = sauvDb
            CODE_TECHNICIEN_BASE = sauvCodeTechnicienBase
        End If
    End Sub
    ''' <summary>
    ''' Opens the same settings screen for an eleveur already in the main base, with db and the
    ''' technician code left as they are.
    ''' </summary>
    Private Sub DgEleveursExistantMouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles dgEleveursExistant.MouseDoubleClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If IsNothing(dgEleveursExistant.SelectedItem) Then Exit Sub
        Dim parent As [DependencyObject] = VisualTreeHelper.GetParent(DirectCast(e.OriginalSource, DependencyObject))
        'Réalisable que si on clique directment sur un cell ou une row (contentPresenter)
        If TypeOf parent Is ContentPresenter Then
            Dim eleveur = dgEleveursExistant.SelectedItem
            If IsNothing(eleveur) Then
                Exit Sub
            End If
            Dim skinParamEleveur As New Param_Eleveur()
            skinParamEleveur.Init(Me, eleveur, False)
            Dim paramEleveurWindow As New WindowVide()
            paramEleveurWindow.Owner = MyMainWindow
            paramEleveurWindow.Content = skinParamEleveur
            paramEleveurWindow.ShowDialog()
        End If
    End Sub
    ''' <summary>
    ''' Public; called by the constructor and after each run. Existing eleveurs come from
    ''' EleveurViewModel, source eleveurs from dbTransfert for the source technician and region,
    ''' sorted by Nom_exploitation.
    ''' </summary>
    Public Sub ChargerListeEleveur()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        dgEleveursExistant.ItemsSource = EleveurViewModel.GetListeElements(False)
        ' Once a run has created the list, codes already copied are filtered out, so those
        ' eleveurs vanish from the source grid.
        If Not IsNothing(listeCodesEleveursTransferes) Then
            dgEleveursBase.ItemsSource = ( _
            From source In dbTransfert.Eleveur _
            Where source.Code_user = codeUserTransfert And _
            source.Code_region_user = codeRegionTransfert And _
            Not listeCodesEleveursTransferes.Contains(source.Code_eleveur) _
            Order By source.Nom_exploitation _
            Select source).ToList()
        Else
            dgEleveursBase.ItemsSource = ( _
            From source In dbTransfert.Eleveur _
            Where source.Code_user = codeUserTransfert And _
            source.Code_region_user = codeRegionTransfert _
            Order By source.Nom_exploitation _
            Select source).ToList()
        End If
    End Sub
    ''' <summary>
    ''' With calculations on, it takes the ticked eleveurs' non-archived calculations (a null
    ''' Archive counts as not archived), the products those calculations use, and road books and
    ''' epuisettes if ticked. With calculations off, it takes only the eleveurs' own products, if
    ''' ticked. Models and Evremex recipes are decided after that, partly from the same boxes.
    ''' </summary>
    Private Sub ChargerListeTransfert()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Mouse.OverrideCursor = Cursors.Wait

        Try
            ' This local list hides the field of the same name; the field is filled only by
            ' BtnTransfertClick.
            Dim listeEleveursSelectionnes = New List(Of Eleveur)
            Dim listeCodesEleveursConcernes As List(Of Integer)
            listeCodesEleveursConcernes = New List(Of Integer)
            For Each el As Eleveur In dgEleveursBase.ItemsSource
                If el.Ok Then
                    listeEleveursSelectionnes.Add(el)
                    listeCodesEleveursConcernes.Add(el.Code_eleveur)
                End If
            Next
            listeCodesEleveursConcernes = listeCodesEleveursConcernes.Distinct().ToList
            If listeEleveursSelectionnes.Count > 0 Then
                ' The tab control is shown only while at least one eleveur is ticked; otherwise
                ' the grids keep their last sources but stay hidden.
                tabcrtlTransfert.Visibility = Windows.Visibility.Visible
                'Ajout dans la liste des calculs à transférer de ceux concernés par l'éleveur
                If chkCalculs.IsChecked Then
                    dgCalculs.ItemsSource = (From source In dbTransfert.Calcul
                                             Where listeCodesEleveursConcernes.Contains(source.Code_eleveur) And source.Code_user = codeUserTransfert And _
                                                  source.Code_region_user = codeRegionTransfert And source.Archive.GetValueOrDefault() <> True
                                             Select source).ToList
                    'on charge les calculs
                    Dim listeCodesCalcul = (From source In dbTransfert.Calcul
                             Where listeCodesEleveursConcernes.Contains(source.Code_eleveur) And source.Code_user = codeUserTransfert And _
                                  source.Code_region_user = codeRegionTransfert And source.Archive.GetValueOrDefault() <> True
                             Select source.Code_calcul).Distinct().ToList
                    ' Product codes used by the chosen calculations through ProduitCalcul,
                    ' whichever eleveur the product rows belong to; these products are taken with
                    ' the calculations even when chkProduits is off.
                    Dim listeCodesProduitsCalcul = (From source In dbTransfert.ProduitCalcul
                                                    Where listeCodesCalcul.Contains(source.Code_calcul) And source.Code_user = codeUserTransfert And _
                                                     source.Code_region_user = codeRegionTransfert
                                                    Select source.Code_produit).Distinct().ToList
                    'puis les produits de calcul
                    If chkProduits.IsChecked Then
                        ' With chkProduits on, the eleveurs' own products are added to those used
                        ' by the calculations, and a product in both sets appears once.
                        dgProduits.ItemsSource = (From source In dbTransfert.Produit
                 Where (listeCodesEleveursConcernes.Contains(source.Code_eleveur) _
                        Or listeCodesProduitsCalcul.Contains(source.Code_produit)) And source.Code_user = codeUserTransfert And _
             source.Code_region_user = codeRegionTransfert
                 Select source).Distinct().ToList
                    Else
                        dgProduits.ItemsSource = (From source In dbTransfert.Produit
                 Where listeCodesProduitsCalcul.Contains(source.Code_produit) And source.Code_user = codeUserTransfert And _
             source.Code_region_user = codeRegionTransfert
                 Select source).ToList
                    End If
                    ' Without the models box, only the models the chosen calculations reference
                    ' are listed. For example, calculations using models 3, 3 and 5 give models 3
                    ' and 5. With the box on, this is skipped and every model is loaded further
                    ' down.
                    If Not chkModeles.IsChecked Then
                        'enfin les modèles concernés par l'éleveur
                        Dim listeCodesModele = (From source In dbTransfert.Calcul
                             Where listeCodesEleveursConcernes.Contains(source.Code_eleveur) And source.Code_user = codeUserTransfert And _
                                  source.Code_region_user = codeRegionTransfert And source.Archive.GetValueOrDefault() <> True
                             Select source.Code_modele).Distinct().ToList
                        dgModeles.ItemsSource = (From source In dbTransfert.Modele
                                                     Where listeCodesModele.Contains(source.Code_modele) And source.Code_user = codeUserTransfert And _
        source.Code_region_user = codeRegionTransfert
                                                     Select source).ToList
                    End If
                    If chkITKs.IsChecked Then
                        'enfin les itk concernés par l'éleveur
                        Dim listeItk As List(Of ITK) = ((From source In dbTransfert.ITK
                                                          Where listeCodesEleveursConcernes.Contains(source.Code_eleveur) And source.Code_user = codeUserTransfert And _
        source.Code_region_user = codeRegionTransfert
                                                          Select source).ToList)
                        ' Both grids share one list, and only one of their tabs is visible per
                        ' mode; BtnTransfertClick snapshots dgRoadBooks, so the feeding-programme
                        ' grid is only for display.
                        dgRoadBooks.ItemsSource = listeItk
                        dgProgrammesAlimentaires.ItemsSource = listeItk
                    Else
                        dgRoadBooks.ItemsSource = Nothing
                        dgProgrammesAlimentaires.ItemsSource = Nothing
                    End If
                    If chkEpuisettes.IsChecked Then
                        'enfin les epuisettes concernés par l'éleveur
                        dgEpuisettes.ItemsSource = ((From source In dbTransfert.Epuisette
                                                                                Where listeCodesEleveursConcernes.Contains(source.Code_eleveur) And source.Code_user = codeUserTransfert And _
        source.Code_region_user = codeRegionTransfert
                                                                                Select source).ToList)
                    Else
                        dgEpuisettes.ItemsSource = Nothing
                    End If
                Else
                    ' Road books and epuisettes are loaded only inside the calculations branch;
                    ' the check box handlers below keep those boxes tied to chkCalculs.
                    dgCalculs.ItemsSource = Nothing
                    dgRoadBooks.ItemsSource = Nothing
                    dgProgrammesAlimentaires.ItemsSource = Nothing
                    dgEpuisettes.ItemsSource = Nothing
                    'Si on ne transfert pas les calculs on ajout seulement les produits concernés
                    If chkProduits.IsChecked Then
                        Dim listeProduits = (From source In dbTransfert.Produit
                                                Where listeCodesEleveursConcernes.Contains(source.Code_eleveur) And source.Code_user = codeUserTransfert And _
                                                      source.Code_region_user = codeRegionTransfert
                                                Select source).Distinct().ToList
                        dgProduits.ItemsSource = listeProduits
                    Else
                        dgProduits.ItemsSource = Nothing
                    End If
                End If
                'Si on ne prends pas les calculs pas de modeles
                'Si on ne prends pas les calculs, les epuisettes et les ITK ... on laisse les produits ci dessus
                If chkModeles.IsChecked Then
                    ' With the box on, every model of the source technician and region is taken,
                    ' not only those of the chosen calculations.
                    Dim listeModeles = (From source In dbTransfert.Modele
                                                                    Where source.Code_user = codeUserTransfert And _
 source.Code_region_user = codeRegionTransfert
                                                                    Select source).ToList
                    dgModeles.ItemsSource = listeModeles
                ElseIf Not chkCalculs.IsChecked Then
                    dgModeles.ItemsSource = Nothing
                End If
                ' When checked, every Evremex recipe of the source technician and region is
                ' taken, whichever eleveurs are selected.
                If chkEvremexes.IsChecked Then
                    Dim listeEvremexes = (From source In dbTransfert.EvremexRecette
                                                                    Where source.Code_user = codeUserTransfert And _
 source.Code_region_user = codeRegionTransfert
                                                                    Select source).ToList
                    dgEvremexes.ItemsSource = listeEvremexes
                Else
                    ' An empty list rather than Nothing, so the Evremex loop in WorkerDoWork runs
                    ' zero times instead of being skipped.
                    dgEvremexes.ItemsSource = New List(Of EvremexRecette)
                End If
            Else
                tabcrtlTransfert.Visibility = Windows.Visibility.Collapsed
            End If
            Mouse.OverrideCursor = Cursors.Arrow
        Catch ex As Exception
            ' On any error the cursor is restored, grdTablesATransferer is hidden, and the error
            ' goes to Logger.ErrorMessage instead of reaching the click handler.
            Mouse.OverrideCursor = Cursors.Arrow
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            grdTablesATransferer.Visibility = Windows.Visibility.Collapsed
        End Try
    End Sub

    Private Sub chkCalculsClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles chkCalculs.Click
        ' Unticking calculations also unticks road books and epuisettes, which are loaded only
        ' with calculations.
        If Not chkCalculs.IsChecked Then
            chkITKs.IsChecked = False
            chkEpuisettes.IsChecked = False
        End If
    End Sub
    Private Sub chkITKsEpuisettesChecked(ByVal sender As Object, e As System.Windows.RoutedEventArgs) Handles chkITKs.Checked, chkEpuisettes.Checked
        ' Ticking road books or epuisettes ticks calculations back on. Setting IsChecked in code
        ' raises Checked but not Click, so the reload still comes from ChkProduitsClick.
        chkCalculs.IsChecked = True
    End Sub
    Private Sub ChkProduitsClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles chkEvremexes.Click, chkEpuisettes.Click,
        chkITKs.Click, chkModeles.Click, chkProduits.Click, chkCalculs.Click
        ' All six boxes share this handler; nothing is reloaded before the source grid has a list.
        If Not IsNothing(dgEleveursBase.ItemsSource) Then
            ChargerListeTransfert()
        End If
    End Sub
    ''' <summary>
    ''' Collects the ticked eleveurs into the field, sizes the progress bar and snapshots the grids
    ''' before the worker starts, so WorkerDoWork never touches controls.
    ''' </summary>
    Private Sub BtnTransfertClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnSuivantClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        listeEleveursSelectionnes = New List(Of Eleveur)
        If Not IsNothing(dgEleveursBase.ItemsSource) Then
            For Each el As Eleveur In dgEleveursBase.ItemsSource
                If el.Ok Then
                    listeEleveursSelectionnes.Add(el)
                End If
            Next
        End If
        If listeEleveursSelectionnes.Count() = 0 Then
            MsgBox(TraitementChaines.Traduire("Choisissez d'abord un éleveur !"), MsgBoxStyle.OkOnly, Nothing)
            Exit Sub
        End If
        'Mettre la barre de progression à jour
        grdPatience.Visibility = Windows.Visibility.Visible
        lblProgress.Text = ""
        lblTable.Text = ""
        Dim total As Integer
        pbMAJ.Value = 0
        ' The bar counts items: one per eleveur plus one per grid row. For example, 2 eleveurs, 5
        ' products, 3 calculations and 4 road books give a maximum of 14. Fin and prec
        ' calculations copied as extras add no step.
        total = listeEleveursSelectionnes.Count + dgProduits.Items.Count + dgCalculs.Items.Count + dgModeles.Items.Count + dgRoadBooks.Items.Count + dgEpuisettes.Items.Count + dgEvremexes.Items.Count
        With pbMAJ
            .Minimum = 0
            .Maximum = total
            .Value = 0
        End With

        'Sauvegarde des listes qui seront traitées et sauvegardées dans les threads
        listeProduitsATransferes = dgProduits.ItemsSource
        listeCalculsATransferes = dgCalculs.ItemsSource
        listeModelesATransferes = dgModeles.ItemsSource
        listeRoadBooksATransferes = dgRoadBooks.ItemsSource
        listeEpuisettesATransferes = dgEpuisettes.ItemsSource
        listeEvremexesATransferes = dgEvremexes.ItemsSource

        ' A new worker is made for each run, with cancellation enabled for the close button of the
        ' progress panel.
        worker = New BackgroundWorker()
        worker.WorkerReportsProgress = True
        worker.WorkerSupportsCancellation = True

        AddHandler worker.DoWork, AddressOf WorkerDoWork
        AddHandler worker.ProgressChanged, AddressOf WorkerProgressChanged
        AddHandler worker.RunWorkerCompleted, AddressOf WorkerRunWorkerCompleted
        worker.RunWorkerAsync()
    End Sub
    ''' <summary>
    ''' Records are copied in a fixed order: eleveurs, products, calculations, then models, road
    ''' books, epuisettes and Evremex recipes. TransfertTable rewrites eleveur, product and
    ''' calculation codes from the correspondence lists filled by the earlier loops. Progress is
    ''' reported as a running item count, not a percentage.
    ''' </summary>
    Private Sub WorkerDoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim cpt As Integer = 0
        ' This is called on the worker thread, because culture is held per thread and
        ' TransfertTable turns values into SQL text here.
        GestionApplication.ChangerCultureInfo()

        ' Progress 0 with no state resets the bar and leaves the labels untouched.
        sender.ReportProgress(0)
        ' Created on the first run only, so codes from earlier runs stay in it.
        If IsNothing(listeCodesEleveursTransferes) Then
            listeCodesEleveursTransferes = New List(Of Integer)()
        End If
        correspondanceEleveurs = New List(Of Correspondance)
        For Each el In listeEleveursSelectionnes
            cpt += 1
            sender.ReportProgress(cpt, TraitementChaines.Traduire("ELEVEUR") & vbTab & TraitementChaines.Traduire("Transfert ") & el.Nom)
            Dim code As New Correspondance
            code.CodeInitial = el.Code_eleveur
            code.CodeUserInitial = el.Code_user
            code.CodeRegionUserInitial = el.Code_region_user
            ' COMMUN is not copied; it is mapped to the destination COMMUN code found by the
            ' constructor.
            If el.Nom_exploitation <> "COMMUN" Then
                code.CodeTransfert = GestionDonnees.NewCode("ELEVEUR")
                ' The pair is added before the copy and is used when later product, calculation
                ' and other rows carry this CODE_ELEVEUR.
                correspondanceEleveurs.Add(code)
                TransfererTablesLiees(code, "ELEVEUR")
            Else
                code.CodeTransfert = correspondanceEleveurCommun.CodeTransfert
                correspondanceEleveurs.Add(code)
            End If
            ' Recorded even for COMMUN, so after the run COMMUN also leaves the source grid.
            listeCodesEleveursTransferes.Add(el.Code_eleveur)
            ' Cancellation is checked only after each item, so the current record and its linked
            ' tables finish first; e.Cancel marks the run as cancelled for RunWorkerCompleted.
            If worker.CancellationPending Then
                e.Cancel = True
                Exit Sub
            End If
        Next
        If IsNothing(correspondanceProduits) Then
            correspondanceProduits = New List(Of Correspondance)
        End If
        If Not IsNothing(listeProduitsATransferes) Then
            For Each produit In listeProduitsATransferes
                cpt += 1
                sender.ReportProgress(cpt, TraitementChaines.Traduire("PRODUIT") & vbTab & TraitementChaines.Traduire("Transfert ") & produit.Nom)
                'verifie si il existe un produit avec le meme code et le meme code user et code region user
                Dim existe As Boolean = False
                ' Finds a product already mapped, with the same initial code, user and region, in
                ' this run or an earlier one in the same window.
                For Each cle In correspondanceProduits
                    If cle.CodeInitial = produit.Code_produit And cle.CodeUserInitial = produit.Code_user And cle.CodeRegionUserInitial = produit.Code_region_user Then
                        existe = True
                        Exit For
                    End If
                Next

                ' Products of origin R or N are looked up in the main base by original product
                ' code, original entity code and name under the destination technician and region.
                ' On a match, the existing code is reused and nothing is copied. For example,
                ' source product 17 matching main product 230 is mapped 17 to 230.
                If produit.Origine = "R" Or produit.Origine = "N" Then
                    Dim codeProduitOrig As Integer = produit.Code_produit_orig
                    Dim codeEntiteOrig As Integer = produit.Code_entite_orig
                    Dim nomProduit As String = produit.Nom
                    Dim existeProduitDbPrincipale = (From source In db.Produit
                                                            Where source.Code_produit_orig = codeProduitOrig And source.Code_entite_orig = codeEntiteOrig And _
                            source.Nom = nomProduit And source.Code_user = CODE_TECHNICIEN_BASE And source.Code_region_user = CODE_REGION_BASE
                                                            Select source).FirstOrDefault()
                    If Not IsNothing(existeProduitDbPrincipale) Then
                        Dim code As New Correspondance
                        code.CodeInitial = produit.Code_produit
                        code.CodeTransfert = existeProduitDbPrincipale.Code_produit
                        code.CodeUserInitial = produit.Code_user
                        code.CodeRegionUserInitial = produit.Code_region_user
                        correspondanceProduits.Add(code)
                        existe = True
                    End If
                End If
                ' Otherwise a new PRODUIT code is taken and the product is copied with its linked
                ' tables.
                If Not existe Then
                    Dim code As New Correspondance
                    code.CodeInitial = produit.Code_produit
                    code.CodeTransfert = GestionDonnees.NewCode("PRODUIT")
                    code.CodeUserInitial = produit.Code_user
                    code.CodeRegionUserInitial = produit.Code_region_user
                    correspondanceProduits.Add(code)
                    TransfererTablesLiees(code, "PRODUIT")
                End If

                If worker.CancellationPending Then
                    e.Cancel = True
                    Exit Sub
                End If
            Next
        End If

        If IsNothing(correspondanceCalculs) Then
            correspondanceCalculs = New List(Of Correspondance)
        End If
        If Not IsNothing(listeCalculsATransferes) Then
            For Each calcul In listeCalculsATransferes
                cpt += 1
                sender.ReportProgress(cpt, TraitementChaines.Traduire("CALCUL") & vbTab & TraitementChaines.Traduire("Transfert ") & calcul.Nom)
                ' The fin and prec calculations are copied under new codes of their own, each as a
                ' full record with its linked tables, before the calculation that points to them,
                ' unless they already have a correspondence.
                If Not IsNothing(calcul.Code_calcul_fin) Or Not IsNothing(calcul.Code_calcul_prec) Then
                    ' A fin or prec code of 0 counts as none.
                    If Not IsNothing(calcul.Code_calcul_fin) AndAlso calcul.Code_calcul_fin <> 0 AndAlso Not EstCalculDejaCorrespondu(calcul.Code_calcul_fin, calcul.Code_user, calcul.Code_region_user) Then
                        Dim codeCalFin As New Correspondance
                        codeCalFin.CodeInitial = calcul.Code_calcul_fin
                        codeCalFin.CodeTransfert = GestionDonnees.NewCode("CALCUL")
                        codeCalFin.CodeUserInitial = calcul.Code_user
                        codeCalFin.CodeRegionUserInitial = calcul.Code_region_user
                        correspondanceCalculs.Add(codeCalFin)
                        TransfererTablesLiees(codeCalFin, "CALCUL")
                    End If
                    If Not IsNothing(calcul.Code_calcul_prec) AndAlso calcul.Code_calcul_prec <> 0 AndAlso Not EstCalculDejaCorrespondu(calcul.Code_calcul_prec, calcul.Code_user, calcul.Code_region_user) Then
                        Dim codeCalPrec As New Correspondance
                        codeCalPrec.CodeInitial = calcul.Code_calcul_prec
                        codeCalPrec.CodeTransfert = GestionDonnees.NewCode("CALCUL")
                        codeCalPrec.CodeUserInitial = calcul.Code_user
                        codeCalPrec.CodeRegionUserInitial = calcul.Code_region_user
                        correspondanceCalculs.Add(codeCalPrec)
                        TransfererTablesLiees(codeCalPrec, "CALCUL")
                    End If

                End If
                ' Skipped when the calculation is already mapped, for example as the fin or prec
                ' of an earlier one. For example, for calculation 40 with fin 41, 41 gets a new
                ' code and is copied, then 40 is copied. Because 41's pair exists by then, 40's
                ' CODE_CALCUL_FIN is rewritten to it. When 41 comes up later in the list, it is
                ' skipped.
                If Not EstCalculDejaCorrespondu(calcul.Code_calcul, calcul.Code_user, calcul.Code_region_user) Then
                    Dim code As New Correspondance
                    code.CodeInitial = calcul.Code_calcul
                    code.CodeTransfert = GestionDonnees.NewCode("CALCUL")
                    code.CodeUserInitial = calcul.Code_user
                    code.CodeRegionUserInitial = calcul.Code_region_user
                    correspondanceCalculs.Add(code)
                    TransfererTablesLiees(code, "CALCUL")
                End If
                If worker.CancellationPending Then
                    e.Cancel = True
                    Exit Sub
                End If
            Next
        End If

        If Not IsNothing(listeModelesATransferes) Then
            For Each modele In listeModelesATransferes
                cpt += 1
                sender.ReportProgress(cpt, TraitementChaines.Traduire("MODELE") & vbTab & TraitementChaines.Traduire("Transfert ") & modele.Nom)

                ' Models, road books, epuisettes and Evremex recipes get new codes, but no pair is
                ' kept, so no later row has these codes rewritten.
                Dim code As New Correspondance
                code.CodeInitial = modele.Code_modele
                code.CodeTransfert = GestionDonnees.NewCode("MODELE")
                code.CodeUserInitial = modele.Code_user
                code.CodeRegionUserInitial = modele.Code_region_user
                TransfererTablesLiees(code, "MODELE")
                If worker.CancellationPending Then
                    e.Cancel = True
                    Exit Sub
                End If
            Next
        End If
        If Not IsNothing(listeRoadBooksATransferes) Then
            For Each RB In listeRoadBooksATransferes
                cpt += 1
                If GestionInterfaces.ApplicationJalveLio.Icownic Then
                    sender.ReportProgress(cpt, TraitementChaines.Traduire("Programme alimentaire") & vbTab & TraitementChaines.Traduire("Transfert ") & RB.Nom)
                Else
                    sender.ReportProgress(cpt, TraitementChaines.Traduire("ROAD BOOK") & vbTab & TraitementChaines.Traduire("Transfert ") & RB.Nom)
                End If
                Dim code As New Correspondance
                code.CodeInitial = RB.Code_itk
                code.CodeTransfert = GestionDonnees.NewCode("ITK")
                code.CodeUserInitial = RB.Code_user
                code.CodeRegionUserInitial = RB.Code_region_user
                TransfererTablesLiees(code, "ITK")
                If worker.CancellationPending Then
                    e.Cancel = True
                    Exit Sub
                End If
            Next
        End If
        If Not IsNothing(listeEpuisettesATransferes) Then
            For Each EP In listeEpuisettesATransferes
                cpt += 1
                ' Date_releve must hold a value; Value on an empty Nullable throws
                ' InvalidOperationException, which ends DoWork and reaches
                ' WorkerRunWorkerCompleted as e.Error.
                sender.ReportProgress(cpt, TraitementChaines.Traduire("EPUISETTE") & vbTab & TraitementChaines.Traduire("Transfert ") & EP.Date_releve.Value.ToShortDateString)
                Dim code As New Correspondance
                code.CodeInitial = EP.Code_epuisette
                code.CodeTransfert = GestionDonnees.NewCode("EPUISETTE")
                code.CodeUserInitial = EP.Code_user
                code.CodeRegionUserInitial = EP.Code_region_user
                TransfererTablesLiees(code, "EPUISETTE")
                If worker.CancellationPending Then
                    e.Cancel = True
                    Exit Sub
                End If
            Next
        End If
        If Not IsNothing(listeEvremexesATransferes) Then
            For Each CR In listeEvremexesATransferes
                cpt += 1
                sender.ReportProgress(cpt, TraitementChaines.Traduire("Evremex_recette") & vbTab & TraitementChaines.Traduire("Transfert ") & CR.Nom)
                Dim code As New Correspondance
                code.CodeInitial = CR.Code_evremex_recette
                code.CodeTransfert = GestionDonnees.NewCode("Evremex_recette")
                code.CodeUserInitial = CR.Code_user
                code.CodeRegionUserInitial = CR.Code_region_user
                TransfererTablesLiees(code, "Evremex_recette")
                If worker.CancellationPending Then
                    e.Cancel = True
                    Exit Sub
                End If
            Next
        End If
    End Sub
    Private Sub WorkerProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
        ' Runs on the UI thread; ProgressPercentage carries the running item count set by
        ' WorkerDoWork.
        pbMAJ.Value = e.ProgressPercentage
        lblProgress.Text = pbMAJ.Value & "/" & pbMAJ.Maximum
        If Not IsNothing(e.UserState) Then
            Dim mystr As String = e.UserState.ToString()
            Dim tab As String()
            ' The state is the table label, a tab, then the text. For example, "PRODUIT" followed
            ' by a tab and "Transfert X" puts PRODUIT in lblTable and "Transfert X" in lblNom; any
            ' further tab in a name drops the rest.
            tab = mystr.Split(CType(vbTab, Char))
            lblTable.Text = tab(0)
            lblNom.Text = tab(1)
        End If
    End Sub
    Private Sub WorkerRunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' Reloading removes the copied eleveurs from the source grid; ChargerListeTransfert then
        ' rebuilds from the eleveurs still ticked and hides the tab control if none remain.
        grdPatience.Visibility = Windows.Visibility.Collapsed
        ChargerListeEleveur()
        ChargerListeTransfert()
        ' A cancelled run carries no Error, so it also ends with the completion message.
        If Not IsNothing(e.Error) Then
            Logger.ErrorMessage(e.Error, System.Reflection.MethodInfo.GetCurrentMethod)
        Else
            MsgBox(TraitementChaines.Traduire("Transfert effectué"), MsgBoxStyle.OkOnly, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Copies one master record and then, only if that succeeded, each table listed for it in
    ''' TableLiee of the main database, all under the same correspondence. Errors are logged without
    ''' a message, so WorkerDoWork carries on with the next item.
    ''' </summary>
    Private Sub TransfererTablesLiees(ByVal codes As Correspondance, ByVal nomTableMaitre As String)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            If TransfertTable(nomTableMaitre, codes) Then
                'lire toutes les lignes de la table ELEVEUR ou elevage et les transferers aussi
                Dim listeTableLiee = (From source In db.TableLiee
                                  Where source.Nom_table_maitre = nomTableMaitre
                                  Select source.Nom_table_liee).ToList()
                For Each nomTable In listeTableLiee
                    TransfertTable(nomTableMaitre, codes, nomTable)
                Next
            End If
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub
    ''' <summary>
    ''' Without nomTableLiee it copies the master row itself; with it, every row of that table whose
    ''' Code_&lt;master&gt; matches. The master code, user and region columns get the new code and
    ''' the destination technician and region, Statut gets 1, and each other column is rewritten as
    ''' SQL literal text. Returns False when an INSERT fails and True otherwise, including when no
    ''' row matched.
    ''' </summary>
    Private Function TransfertTable(ByVal nomTableMaitre As String, ByVal codes As Correspondance, Optional ByVal nomTableLiee As String = "") As Boolean
        If nomTableLiee = "COMPOSITION_PRODUIT" Then 'car il y a un pb de creation des données
            Return True
        End If
        Dim estTableMaitre As Boolean = False
        If nomTableLiee = "" Then
            nomTableLiee = nomTableMaitre
            estTableMaitre = True
        End If
        ' Column names come from the transfer base schema; EstChampValide drops the four columns
        ' that the INSERT writes itself.
        Dim requeteColonnes As String = "Select COLUMN_NAME as Name From INFORMATION_SCHEMA.Columns where Table_Name = '" & nomTableLiee & "'"
        Dim listeColonnesBase As New List(Of String)
        Dim listeColonnes As IList = myTransfertConnector.GetAllLignes(requeteColonnes)
        For Each line In listeColonnes
            If EstChampValide(UCase(line(0)), nomTableMaitre) Then
                listeColonnesBase.Add(UCase(line(0)))
            End If
        Next
        Dim listeTypeColonnes As New List(Of String)
        For cpt As Integer = 0 To listeColonnesBase.Count - 1
            listeTypeColonnes.Add(RenvoieTypeTable(nomTableLiee, listeColonnesBase(cpt)))
        Next
        Dim requete As String = "SELECT "
        For cpt As Integer = 0 To listeColonnesBase.Count - 1
            requete &= " " & listeColonnesBase(cpt)
            If cpt <> listeColonnesBase.Count - 1 Then
                requete &= ","
            End If
        Next
        ' For example, for master ELEVEUR with code 12 of user 3 and region 1 this ends with
        ' "where Code_ELEVEUR = 12 and Code_user = 3 and Code_region_user = 1", which finds the
        ' master row or all linked rows of that eleveur.
        requete &= " from " & nomTableLiee & " where Code_" & nomTableMaitre & " = " & codes.CodeInitial & " and Code_user = " & codes.CodeUserInitial & " and Code_region_user = " & codes.CodeRegionUserInitial
        Dim listeData As IList = myTransfertConnector.GetAllLignes(requete)
        Dim requeteInsert As String = "INSERT INTO " & nomTableLiee & "("
        requeteInsert &= " CODE_" & nomTableMaitre & ", CODE_USER, CODE_REGION_USER, "
        For cpt As Integer = 0 To listeColonnesBase.Count - 1
            requeteInsert &= " " & listeColonnesBase(cpt) & ","
        Next
        ' Prefix shared by every row; each value below adds its own trailing comma, and the
        ' closing "1)" fills Statut.
        requeteInsert &= " Statut) values (" & codes.CodeTransfert & "," & CODE_TECHNICIEN_BASE & "," & CODE_REGION_BASE & ","
        For Each data As Object In listeData
            Dim listeChamps As New List(Of String)
            For cpt As Integer = 0 To listeColonnesBase.Count - 1
                ' Values become strings by implicit conversion in the current culture; DBNull
                ' becomes "", which the branches below read as null, false or empty.
                If Not IsDBNull(data(cpt)) Then
                    listeChamps.Add(data(cpt))
                Else
                    listeChamps.Add("")
                End If

            Next
            Dim requeteT As String = requeteInsert
            For cpt As Integer = 0 To listeColonnesBase.Count - 1
                ' And binds tighter than Or, so NOM is renamed only in the master row, while
                ' NOM_EXPLOITATION is renamed in any table.
                If estTableMaitre And listeColonnesBase(cpt) = "NOM" Or listeColonnesBase(cpt) = "NOM_EXPLOITATION" Then
                    'remet le nom en ligne une deuxieme fois si c'est une ligne venant du demarrage (si le nom existe déjà verifier)
                    'cas du calcul avec nouveau preconfig !!! avec la condition sur Nom, le même nom de preconfig est intégré deux fois ... erreur sur nom
                    Dim nomARemettre = ""
                    If nomTableLiee = "CALCUL" Then
                        ' Calculation names ending in ~PREC or ~FIN are written unchanged, without
                        ' the search for a free name.
                        If UCase(Right(listeChamps(cpt), 5)) = "~PREC" Or UCase(Right(listeChamps(cpt), 4)) = "~FIN" Then
                            nomARemettre = listeChamps(cpt)
                        End If
                    End If
                    ' Searches the main base for the name and appends 1, 2 and so on until it is
                    ' free. For example, if "Ferme A" and "Ferme A1" exist, "Ferme A2" is used.
                    ' Names of 49 or more characters are cut to 49 before the counter is added.
                    If nomARemettre = "" Then
                        Dim nomCandidat As String = listeChamps(cpt)
                        Dim i As Integer = 1
                        While nomARemettre = ""
                            Dim requeteRecherche As String = "SELECT * from " & nomTableLiee & " where " & listeColonnesBase(cpt) & " = '" & Replace(nomCandidat, "'", "''") & "'"
                            Dim nomExiste As Boolean = myBaseConnector.IsLigneExists(requeteRecherche)
                            If nomExiste Then
                                If listeChamps(cpt).Length < 49 Then
                                    nomCandidat = listeChamps(cpt) & i
                                Else
                                    nomCandidat = Left(listeChamps(cpt), 49) & i
                                End If

                                i = i + 1
                            Else
                                nomARemettre = nomCandidat
                            End If

                        End While
                    End If

                    requeteT &= " '" & Replace(nomARemettre, "'", "''") & "',"
                ElseIf EstChampARemplacer(listeColonnesBase(cpt)) And listeChamps(cpt) <> "" Then
                    Dim code As Integer = -1
                    Dim listeCorrespondanceUtilisee As List(Of Correspondance)
                    Select Case UCase(listeColonnesBase(cpt))
                        Case "CODE_ELEVEUR"
                            listeCorrespondanceUtilisee = correspondanceEleveurs
                        Case "CODE_PRODUIT"
                            listeCorrespondanceUtilisee = correspondanceProduits
                        Case "CODE_CALCUL"
                            listeCorrespondanceUtilisee = correspondanceCalculs
                        Case "CODE_CALCUL_FIN"
                            listeCorrespondanceUtilisee = correspondanceCalculs
                        Case "CODE_CALCUL_PREC"
                            listeCorrespondanceUtilisee = correspondanceCalculs
                        Case Else
                            listeCorrespondanceUtilisee = New List(Of Correspondance)
                    End Select

                    For Each cle In listeCorrespondanceUtilisee
                        If cle.CodeInitial = CInt(listeChamps(cpt)) And cle.CodeUserInitial = codes.CodeUserInitial And cle.CodeRegionUserInitial = codes.CodeRegionUserInitial Then
                            code = cle.CodeTransfert
                            Exit For
                        End If
                    Next
                    'Cas du quotidien non medical ou il n'y a qu'un eleveur Commun qui n'est pas repris dans le fichier de correspondance des eleveurs
                    If code < 0 And UCase(listeColonnesBase(cpt)) = "CODE_ELEVEUR" Then
                        If Not IsNothing(correspondanceEleveurCommun) Then
                            If CDbl(listeChamps(cpt)) = correspondanceEleveurCommun.CodeInitial And codes.CodeUserInitial = correspondanceEleveurCommun.CodeUserInitial And correspondanceEleveurCommun.CodeRegionUserInitial = codes.CodeRegionUserInitial Then
                                code = correspondanceEleveurCommun.CodeTransfert
                            End If
                        End If
                    End If
                    ' A product, fin or prec calculation code without a correspondence (0 for none)
                    ' keeps its source code unchanged.
                    If code < 0 And (UCase(listeColonnesBase(cpt)) = "CODE_PRODUIT" Or UCase(listeColonnesBase(cpt)) = "CODE_CALCUL_FIN" Or UCase(listeColonnesBase(cpt)) = "CODE_CALCUL_PREC") Then
                        code = CInt(listeChamps(cpt))
                    End If
                    ' An unmapped eleveur or calculation code is logged with the statement built
                    ' so far, and no value is appended for this column.
                    If code < 0 Then
                        'impossible de mettre un code_ eleveur incorrect ou un code produit incorrecte sinon erreur de clef etrangere
                        GestionApplication.EcritLog("Erreur dans la base : " & requeteT & " " & listeChamps(cpt))
                        GestionApplication.EnvoieLog(True, False)
                    Else
                        requeteT &= " " & code & ","
                    End If


                Else
                    ' Types come from RenvoieTypeTable; when the base is not an SDF file every
                    ' type is "", so all columns take the last branch.
                    If listeTypeColonnes(cpt) = "nvarchar" Then
                        requeteT &= " '" & Replace(listeChamps(cpt), "'", "''") & "',"
                        'Traitement s'il s'agit d'un bit
                    ElseIf listeTypeColonnes(cpt) = "bit" Then
                        ' "faux" or "false" in any case, or empty, give 0; any other text gives 1.
                        If LCase(listeChamps(cpt)) = "faux" Or LCase(listeChamps(cpt)) = "false" Or listeChamps(cpt) = "" Then
                            requeteT &= " 0,"
                        Else
                            requeteT &= " 1,"
                        End If
                    ElseIf listeTypeColonnes(cpt) = "datetime" Then
                        'Traitement s'il s'agit d'une date 
                        If IsDate(listeChamps(cpt)) Then
                            ' Dates are written as yyyy-MM-dd HH:mm:ss text. A value that is not a
                            ' date is written NULL when the column allows it, else 0.
                            requeteT &= "'" & Replace(Date.Parse(listeChamps(cpt)).ToString("yyyy-MM-dd HH:mm:ss"), "'", "''") & "',"
                        Else
                            'Traitement d'un champ date qui est NULL et qui indique donc une valeur inconnue
                            If RenvoiePropertyCurrentTable(nomTableLiee, listeColonnesBase(cpt), "AllowsNull") = 1 Then
                                requeteT &= "NULL,"
                            Else
                                requeteT &= "0,"
                            End If
                        End If
                    Else
                        If listeChamps(cpt) <> "" Then
                            ' Text that looks like a number is written unquoted, and other text is
                            ' quoted with doubled apostrophes. For example, "12.5" and "1e5" match
                            ' and go in as is, while "12,5" fails and is quoted. Empty gives Null.
                            If Regex.IsMatch(listeChamps(cpt), "^[+-]?([0-9]+\.?[0-9]*|\.[0-9]+)([eE][+-]?[0-9]+)?\z") Then
                                requeteT &= " " & listeChamps(cpt) & ","
                            Else
                                requeteT &= " '" & Replace(listeChamps(cpt), "'", "''") & "',"
                            End If
                        Else
                            requeteT &= " Null, "
                        End If
                    End If
                End If

            Next
            requeteT &= "1)"
            Try
                ' Each row has its own statement. On failure, the message is shown and the
                ' function returns; earlier rows of this table stay inserted and the remaining
                ' rows are skipped.
                myBaseConnector.LanceRequete(requeteT)
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
                Return False
            End Try

        Next
        Return True
    End Function

    ''' <summary>
    ''' Linear search on the source code together with its user and region; the same code under
    ''' another technician counts as a different calculation.
    ''' </summary>
    Private Function EstCalculDejaCorrespondu(ByVal codeInitial As Integer, ByVal codeUser As Integer, ByVal codeRegion As Integer) As Boolean
        For Each cle In correspondanceCalculs
            If cle.CodeInitial = codeInitial And cle.CodeUserInitial = codeUser And cle.CodeRegionUserInitial = codeRegion Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Case-insensitive. CODE_CALCUL_FIN and CODE_CALCUL_PREC always count; otherwise the column
    ''' must be CODE_ plus a master table name. The copied table's own master code column never gets
    ''' here, because EstChampValide removes it.
    ''' </summary>
    Private Function EstChampARemplacer(ByVal nomChamp As String) As Boolean
        If UCase(nomChamp) = "CODE_CALCUL_FIN" Or UCase(nomChamp) = "CODE_CALCUL_PREC" Then
            Return True
        End If
        For Each nomTable In listeTablesMaitresATransferer
            If UCase(nomChamp) = "CODE_" & UCase(nomTable) Then
                Return True
            End If
        Next
        Return False

    End Function
    ''' <summary>
    ''' The caller passes names already uppercased. These four columns are left out because the
    ''' INSERT in TransfertTable writes them itself.
    ''' </summary>
    Private Function EstChampValide(ByVal nomChamp As String, ByVal nomTableMaitre As String) As Boolean
        If nomChamp = "CODE_USER" Then
            Return False
        ElseIf nomChamp = "CODE_REGION_USER" Then
            Return False
        ElseIf nomChamp = "CODE_" & UCase(nomTableMaitre) Then
            Return False
        ElseIf nomChamp = "STATUT" Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Reads the column's DATA_TYPE from the transfer base schema, lowercased; if several rows come
    ''' back the last wins, and when NOM_BASE does not end in SDF it returns "" without a query.
    ''' </summary>
    Public Function RenvoieTypeTable(ByVal nomTable As String, ByVal nomChamp As String) As String
        Dim typeChamp As String = ""
        If UCase(Right(NOM_BASE, 3)) = "SDF" Then
            Dim requete As String = "Select DATA_TYPE as type_name From INFORMATION_SCHEMA.Columns where Table_Name = '" & nomTable & "' and Column_name = '" & nomChamp & "'"
            Dim listeDataTypes As IList = myTransfertConnector.GetAllLignes(requete)

            For Each Line In listeDataTypes
                typeChamp = Line.Item(0)
            Next
        End If
        Return LCase(typeChamp)
    End Function
    ''' <summary>
    ''' Only "AllowsNull" is handled: it gives "0" when IS_NULLABLE is NO and "1" otherwise, as text
    ''' because requete is a String. Any other property name, or a column that is not found, gives
    ''' "".
    ''' </summary>
    Public Function RenvoiePropertyCurrentTable(ByVal nomTable As String, ByVal nomChamp As String, ByVal nomPropriete As String)
        Dim requete As String = ""
        Dim sRequete As String
        Select Case nomPropriete
            Case "AllowsNull"
                Try
                    sRequete = "Select IS_NULLABLE as Result From INFORMATION_SCHEMA.Columns where Table_Name = '" & nomTable & "' and Column_name = '" & nomChamp & "'"
                Catch ex As Exception
                    sRequete = ""
                End Try
            Case Else
                sRequete = ""
        End Select
        If sRequete <> "" Then
            Dim listeColumn As IList = myTransfertConnector.GetAllLignes(sRequete)
            For Each Line In listeColumn
                If nomPropriete = "AllowsNull" Then
                    If Line.Item(0) = "NO" Then
                        requete = 0
                    Else
                        requete = 1
                    End If
                Else
                    requete = Line.Item(0)
                End If
            Next
            Return requete

        Else
            Return ""
        End If

    End Function
    Private Sub BtnFermerChargementClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnFermerChargement.Click
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Only asks for cancellation; WorkerDoWork stops after the current item and its linked
        ' tables.
        fermeture = True
        worker.CancelAsync()
    End Sub
    Private Sub BtnFermerChargementMouseEnter(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles btnFermerChargement.MouseEnter
        ' Shows the arrow over the close button while the wait cursor is set elsewhere; leaving
        ' the button restores the wait cursor until fermeture is set.
        Mouse.OverrideCursor = Cursors.Arrow
    End Sub
    Private Sub BtnFermerChargementMouseLeave(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles btnFermerChargement.MouseLeave
        If Not fermeture Then
            Mouse.OverrideCursor = Cursors.Wait
        End If
    End Sub
    Private Sub BtnFermerClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Parent is cast to Window and closed, so this control must be the direct content of its
        ' hosting window.
        Dim maFenetre As Window = Parent
        maFenetre.Close()
    End Sub

End Class
