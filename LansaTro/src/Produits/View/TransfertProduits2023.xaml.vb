Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports LansaTro.Produits.ViewModel

Namespace Produits.View
    ''' <summary>
    ''' Logique d'interaction pour TransfertProduits2023.xaml
    ''' </summary>
    Partial Public Class TransfertProduits2023
        Inherits Page

        ''' <summary>
        ''' Holds the grid's selected items when a transfer starts. WorkerDoWork then replaces it
        ''' with the list of products it actually transferred, and that list is what the progress
        ''' text and WorkerRunWorkerCompleted read.
        ''' </summary>
        Dim listeProduitsATransferer As IList = Nothing
        ''' <summary>
        ''' The whole ItemsSource of dgDestination. TransfertProduitOrigine scans it for
        ''' destinations whose origin codes, or failing that whose name, match a source product.
        ''' </summary>
        Dim listeProduitsDestination As IList = Nothing
        ''' <summary>
        ''' The destination rows the user selected. With exactly one source product and at least one
        ''' row here, WorkerDoWork links directly instead of matching by origin codes.
        ''' </summary>
        Dim listeProduitsDestinationSelectiones As IList = Nothing
        ''' <summary>
        ''' The nutrient list handed to SetNutrimentsDestination during direct linking. It is
        ''' Nothing when the detail values are not in use, and it is passed on as is.
        ''' </summary>
        Dim listeNutrimentsATransferer As IList = Nothing
        ''' <summary>
        ''' Set only when the page unloads. WorkerDoWork checks it once before processing any
        ''' product, and WorkerRunWorkerCompleted skips all UI refresh when it is set.
        ''' </summary>
        Dim cancel As Boolean = False


        ''' <summary>
        ''' The destination row's item under the drop, set in DgProduitsDrop and cleared there once
        ''' the destination selection has been restored.
        ''' </summary>
        Dim _targetItem As Object
        ''' <summary>
        ''' The source item captured when a drag starts in DgFormulesMouseMove. DgProduitsDrop reads
        ''' its codes and nutrients.
        ''' </summary>
        Dim _selectedItem As Object

        ''' <summary>
        ''' Both flags are reset to False each time ChargerCouleurs runs.
        ''' </summary>
        Dim sourceChoisie As Boolean = False
        Dim destinationChoisie As Boolean = False

        ''' <summary>
        ''' Computed by ChargerCouleurs from the Source and Destination pair. It gates the start of
        ''' a drag and decides whether detail edits set CouleurValeur.
        ''' </summary>
        Dim DragAndDropAutorise As Boolean = False

        ''' <summary>
        ''' The copy of the dgDetails nutrients as last loaded. ModificationApportee compares the
        ''' grid against it, so every reload of dgDetails must refresh it, or the reloaded values
        ''' would count as edits.
        ''' </summary>
        Dim ListeCopieDetails As List(Of Nutriment)
        ''' <summary>
        ''' The nutrient's Valeur when a cell edit begins. DgDetailsCellEditEnding compares against
        ''' it to tell a real change from an edit that left the value as it was.
        ''' </summary>
        Dim valeurInitial As Nullable(Of Single)

        ''' <summary>
        ''' The flag received by the constructor, kept alongside the one given to the view model.
        ''' </summary>
        Dim produitSansOrigine As Boolean = False
        Dim listeCodesProduitsSansOrigine As List(Of Integer) = Nothing

        ''' <summary>
        ''' The next three fields carry the answer to the "destination already exists" question from
        ''' one product to the next within one transfer run.
        ''' </summary>
        Dim plusieursProduits As Boolean = False
        Dim questionPosee As Boolean = False
        Dim appliquerTousProduits As Boolean = False
        Dim reponseAssociation As Boolean = False

        Dim transfertManager As New TransfertDirector()

        ''' <summary>
        ''' Recomputed by ValiderMajPrix before every transfer from the current level pair. The
        ''' default True applies only until the first call.
        ''' </summary>
        Dim majPrix As Boolean = True

        ''' <summary>
        ''' Shared by every builder chain on this page and closed in BtnFermerClick when the page is
        ''' left.
        ''' </summary>
        Private _logger As New MajLogger

        ''' <summary>
        ''' Declared WithEvents so that the view model's CouleursChanges event reaches
        ''' viewModel_CouleursChanges, which reruns ChargerCouleurs.
        ''' </summary>
        Private WithEvents modeleVue As TransfertProduitViewModel

        ''' <summary>
        ''' Builds and translates the controls only. Every handler that reads modeleVue depends on
        ''' the other constructor, which chains here first.
        ''' </summary>
        Public Sub New()

            ' Cet appel est requis par le concepteur.
            InitializeComponent()

            ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
            GestionTraduction.TraduireForm(Me)

        End Sub

        ''' <summary>
        ''' The transfer page with its view model; produitsSansOrigine offers the breeder products
        ''' that have no origin product yet.
        ''' </summary>
        Public Sub New(ByVal produitsSansOrigine As Boolean)
            ' Chaining first means the controls exist and are translated before the view model is
            ' created and bound.
            Me.New()
            produitSansOrigine = produitsSansOrigine
            ' DataContext is set only after the view model exists, so the XAML bindings resolve
            ' against a filled object.
            modeleVue = New TransfertProduitViewModel(produitsSansOrigine)
            Me.DataContext = modeleVue
        End Sub

#Region "Méthodes"

        ''' <summary>
        ''' Refreshes the page for the current source selection. One selected source gets its
        ''' nutrients reloaded and shown with forced destination values. Several selected sources
        ''' hide dgDetails. No selection hides it too.
        ''' </summary>
        Public Sub MAJListeProduits()
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            If Not IsNothing(dgSource.SelectedItem) Then
                modeleVue.ChargerCouleurs()
                If dgSource.SelectedItems.Count = 1 Then
                    For Each item In dgSource.SelectedItems
                        ' Unlike DgSourceSelectionChanged, this call passes explicit extra
                        ' arguments. The item it returns replaces the loop variable, and that
                        ' returned item's ListeNutrimentsTransfert feeds the grid.
                        item = modeleVue.ChargerNutrimentsProduitSource(item, "", Nothing, True)
                        dgDetails.ItemsSource = item.ListeNutrimentsTransfert
                        ' Refreshes the comparison copy so that the freshly loaded values are not
                        ' taken as user edits.
                        ListeCopieDetails = CloneListe(Of Nutriment)(item.ListeNutrimentsTransfert)
                    Next
                    dgDetails.Visibility = Visibility.Visible
                    txtChoisir.Visibility = Visibility.Collapsed
                    ' The True flag is passed on to ChargerNutrimentsProduitDestination, so the
                    ' selected destination's nutrients are reloaded here too.
                    MAJNutriments(True)
                    If Not IsNothing(dgDetails.ItemsSource) Then
                        ChangerCouleursDetails()
                    End If
                Else
                    dgDetails.Visibility = Visibility.Collapsed
                End If
                dgDestination.Visibility = Visibility.Visible
            Else
                dgDetails.Visibility = Visibility.Collapsed
            End If

            ' Clearing the detail selection leaves no rows carrying the +4 highlight that
            ' ChangerCouleursDetails adds.
            If Not IsNothing(dgDetails.ItemsSource) Then
                dgDetails.SelectedItem = Nothing
            End If
        End Sub


        ''' <summary>
        ''' Recolours the grids, refreshes nutrients when a source is selected and recomputes
        ''' DragAndDropAutorise. It runs after each parameter dialog and on every CouleursChanges
        ''' event from the view model.
        ''' </summary>
        Private Sub ChargerCouleurs()
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            modeleVue.ChargerCouleurs()

            If Not IsNothing(dgSource.SelectedItem) Then
                MAJNutriments()
            End If

            If Not IsNothing(dgDetails.ItemsSource) Then
                dgDetails.SelectedItem = Nothing
            End If


            ' Drag is allowed only for REGIONAL to ELEVEUR or NATIONAL, NATIONAL to ELEVEUR or
            ' REGIONAL, and MONDIAL to NATIONAL. For example, REGIONAL to REGIONAL gives False,
            ' and an ELEVEUR source never allows it. A Source value outside the four cases leaves
            ' the previous value unchanged.
            Select Case modeleVue.OptionChoisi.Source
                Case EnumsApplication.Location.ELEVEUR
                    DragAndDropAutorise = False
                Case EnumsApplication.Location.REGIONAL
                    If modeleVue.OptionChoisi.Destination = EnumsApplication.Location.ELEVEUR Or modeleVue.OptionChoisi.Destination = EnumsApplication.Location.NATIONAL Then
                        DragAndDropAutorise = True
                    Else
                        DragAndDropAutorise = False
                    End If
                Case EnumsApplication.Location.NATIONAL
                    If modeleVue.OptionChoisi.Destination = EnumsApplication.Location.ELEVEUR Or modeleVue.OptionChoisi.Destination = EnumsApplication.Location.REGIONAL Then
                        DragAndDropAutorise = True
                    Else
                        DragAndDropAutorise = False
                    End If
                Case EnumsApplication.Location.MONDIAL
                    If modeleVue.OptionChoisi.Destination = EnumsApplication.Location.NATIONAL Then
                        DragAndDropAutorise = True
                    Else
                        DragAndDropAutorise = False
                    End If
            End Select

            sourceChoisie = False
            destinationChoisie = False
        End Sub

        ''' <summary>
        ''' The checkbox binding is OneWay, so the state is written here, on the clicked row's
        ''' product.
        ''' </summary>
        Private Sub ClickChkProduit(sender As Object, e As RoutedEventArgs)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            Dim isChecked As Boolean
            ' sender is late bound, so this only works for a control that exposes IsChecked and
            ' DataContext. Any other sender fails at run time.
            isChecked = sender.IsChecked
            If Not IsNothing(sender.DataContext) Then
                If isChecked Then
                    sender.DataContext.Etat.EstSelectionne = True
                Else
                    sender.DataContext.Etat.EstSelectionne = False
                End If
            End If

        End Sub

        Private Sub ClickCheckedAll(sender As Object, e As RoutedEventArgs)

        End Sub

        ''' <summary>
        ''' Starts a transfer. It refuses an empty source selection, shows the grdPatience overlay,
        ''' captures the lists on the UI thread and runs the work on a new BackgroundWorker.
        ''' </summary>
        Private Sub BtnTransfertClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnSuivantClick
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            If dgSource.SelectedItems.Count = 0 Then
                FunctionsApplication.MsgBox(GestionTraduction.Traduire("Sélectionnez d'abord des produits origine !"))
                Exit Sub
            End If

            ' While this overlay is visible, BtnFermerClick will not leave the page.
            grdPatience.Visibility = Windows.Visibility.Visible

            lblProgress.Text = ""
            lblTable.Text = ""

            pbMAJ.Value = 0
            With pbMAJ
                .Minimum = 0
                ' The bar counts products, not percent. WorkerDoWork reports counts such as 3 out
                ' of 7, and WorkerProgressChanged writes them straight into pbMAJ.Value.
                .Maximum = dgSource.SelectedItems.Count

                .Value = 0
            End With

            ' This is the grid's own SelectedItems collection, not a copy. WorkerDoWork only swaps
            ' the field for its own list once it has finished.
            listeProduitsATransferer = dgSource.SelectedItems
            listeProduitsDestination = CType(dgDestination.ItemsSource, IList)

            listeProduitsDestinationSelectiones = dgDestination.SelectedItems

            ' The edited detail values are used only while dgDetails and the destination column
            ' are both visible. MAJNutriments hides that column unless exactly one destination is
            ' selected and it is not a regional ELEVEUR row. Otherwise one source with several
            ' destinations takes the source's own ListeNutrimentsTransfert. For example, one
            ' source and three destinations use the source's list, and two sources use Nothing.
            If dgDetails.Visibility = Windows.Visibility.Collapsed OrElse colValeurDestination.Visibility = Windows.Visibility.Collapsed Then
                If dgSource.SelectedItems.Count = 1 AndAlso dgDestination.SelectedItems.Count > 1 Then
                    listeNutrimentsATransferer = dgSource.SelectedItem.ListeNutrimentsTransfert
                Else
                    listeNutrimentsATransferer = Nothing
                End If
            Else
                listeNutrimentsATransferer = CType(dgDetails.ItemsSource, IList)
            End If

            If listeProduitsATransferer.Count > 0 Then
                plusieursProduits = True
            Else
                plusieursProduits = False
            End If

            ' A new worker is created for each click, and its three handlers are attached before
            ' RunWorkerAsync.
            Dim worker As New BackgroundWorker()

            worker.WorkerReportsProgress = True
            worker.WorkerSupportsCancellation = True


            AddHandler worker.DoWork, AddressOf WorkerDoWork
            AddHandler worker.ProgressChanged, AddressOf WorkerProgressChanged
            AddHandler worker.RunWorkerCompleted, AddressOf WorkerRunWorkerCompleted

            worker.RunWorkerAsync()
        End Sub

        ''' <summary>
        ''' Runs on the worker thread. It transfers each captured product and collects the ones that
        ''' were transferred, plus the names of those refused. At the end it swaps
        ''' listeProduitsATransferer for the transferred list.
        ''' </summary>
        Private Sub WorkerDoWork(sender As Object, e As DoWorkEventArgs)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

            Dim compteur As Integer = 0

            ChangerCultureInfo()

            ' A first report of 0 resets the bar and the counter label before any product is
            ' handled.
            sender.ReportProgress(0)
            If cancel Then
                e.Cancel = True
                db = Nothing
                Exit Sub
            End If

            Dim listeProduitsMiseAJour As IList

            ' The list's element type follows the source level. Adding through IList to a List(Of
            ' T) throws unless the item is a T, so this must match the type of the source grid's
            ' items.
            Select Case modeleVue.OptionChoisi.Source
                Case EnumsApplication.Location.ELEVEUR : listeProduitsMiseAJour = New List(Of Produit)
                Case EnumsApplication.Location.REGIONAL : listeProduitsMiseAJour = New List(Of ProduitRegional)
                Case EnumsApplication.Location.NATIONAL : listeProduitsMiseAJour = New List(Of ProduitNational)
                Case EnumsApplication.Location.MONDIAL : listeProduitsMiseAJour = New List(Of ProduitMondial)
                Case Else : listeProduitsMiseAJour = New List(Of Produit)
            End Select

            ' majPrix is fixed here, before any builder chain reads it.
            ValiderMajPrix()

            If Not IsNothing(listeProduitsATransferer) Then
                Dim codesProduitsDoublons As String = ""
                Dim nombreProduitsPerturbants As Integer = 0
                ' Direct mode applies to exactly one source with at least one selected
                ' destination. Everything else, such as one source with no destination selected or
                ' several sources, goes to automatic matching through TransfertProduitOrigine.
                If listeProduitsATransferer.Count = 1 And Not IsNothing(listeProduitsDestinationSelectiones) AndAlso listeProduitsDestinationSelectiones.Count > 0 Then

                    For Each produitATransferer In listeProduitsATransferer
                        ' Items of any other type are skipped entirely and do not advance the
                        ' progress count.
                        If TypeOf (produitATransferer) Is Produit Or TypeOf (produitATransferer) Is ProduitRegional Or TypeOf (produitATransferer) Is ProduitNational Or TypeOf (produitATransferer) Is ProduitMondial Then
                            If listeProduitsDestinationSelectiones.Count = 1 Then

                                Dim associationClientNationalOuClientClientNational = False
                                ' Only a regional ELEVEUR destination is checked. It accepts the
                                ' link only if its origin codes already point at this regional
                                ' source. For example, a destination with origin 12 and entity 3
                                ' accepts regional product 12 of region 3 and refuses that product
                                ' from region 4. Any other destination is accepted.
                                If modeleVue.OptionChoisi.Destination = EnumsApplication.Location.ELEVEUR AndAlso listeProduitsDestinationSelectiones(0).Regional Then
                                    If TypeOf (listeProduitsDestinationSelectiones(0)) Is Produit AndAlso TypeOf (produitATransferer) Is ProduitRegional Then
                                        Dim produitCaltalinTmp As Produit = CType(listeProduitsDestinationSelectiones(0), Produit)
                                        If produitCaltalinTmp.Code_produit_orig = produitATransferer.Code_produit_regional And produitCaltalinTmp.Code_entite_orig = produitATransferer.code_region Then
                                            associationClientNationalOuClientClientNational = True
                                        End If
                                    End If
                                Else
                                    associationClientNationalOuClientClientNational = True
                                End If

                                If Not associationClientNationalOuClientClientNational Then
                                    codesProduitsDoublons &= produitATransferer.Nom & vbCr
                                    nombreProduitsPerturbants += 1
                                Else
                                    ' The builder chain runs only when NOUVEAU_TRANSFERT is set.
                                    ' The product is still counted as transferred either way.
                                    If NOUVEAU_TRANSFERT Then TransfertDirector.InitBuilder(CType(produitATransferer, ProduitCommun), modeleVue.OptionChoisi.Destination, _logger) _
                                        .SetDestination(CType(listeProduitsDestinationSelectiones(0), ProduitCommun)) _
                                        .SetNutrimentsDestination(CType(listeNutrimentsATransferer, List(Of Nutriment))).SetMajPrix(majPrix).LancerTransfert()
                                    listeProduitsMiseAJour.Add(produitATransferer)
                                End If


                            Else
                                ' Several destinations: each regional ELEVEUR destination is
                                ' refused, and the source name is recorded once. Every other
                                ' destination gets its own transfer, and the source is added only
                                ' once to the transferred list.
                                For Each produitDestinationSelectionne In listeProduitsDestinationSelectiones
                                    If modeleVue.OptionChoisi.Destination = EnumsApplication.Location.ELEVEUR AndAlso produitDestinationSelectionne.Regional Then
                                        If Not codesProduitsDoublons.Contains(produitATransferer.Nom) Then
                                            codesProduitsDoublons &= produitATransferer.Nom & vbCr
                                            nombreProduitsPerturbants += 1
                                        End If
                                    Else
                                        If NOUVEAU_TRANSFERT Then TransfertDirector.InitBuilder(CType(produitATransferer, ProduitCommun),
                                                              modeleVue.OptionChoisi.Destination,
                                                              _logger) _
                                                              .SetDestination(CType(produitDestinationSelectionne, ProduitCommun)) _
                                                              .SetNutrimentsDestination(CType(listeNutrimentsATransferer, List(Of Nutriment))).SetMajPrix(majPrix).LancerTransfert()
                                        If Not listeProduitsMiseAJour.Contains(produitATransferer) Then

                                            listeProduitsMiseAJour.Add(produitATransferer)
                                        End If
                                    End If
                                Next
                            End If

                            ' Progress is reported by count, with the translated label followed by
                            ' the product name as user state for lblTable.
                            sender.ReportProgress(compteur + 1, GestionTraduction.Traduire("Transfert ") & produitATransferer.Nom)
                            compteur += 1
                        End If
                    Next
                Else
                    For Each produitATransferer In listeProduitsATransferer
                        If TypeOf (produitATransferer) Is Produit Or TypeOf (produitATransferer) Is ProduitRegional Or TypeOf (produitATransferer) Is ProduitNational Or TypeOf (produitATransferer) Is ProduitMondial Then
                            ' A False result means TransfertProduitOrigine made no transfer, so
                            ' the name joins the refused list.
                            If Not TransfertProduitOrigine(produitATransferer) Then
                                codesProduitsDoublons &= produitATransferer.Nom & vbCr
                                nombreProduitsPerturbants += 1
                            Else
                                listeProduitsMiseAJour.Add(produitATransferer)
                            End If
                            sender.ReportProgress(compteur + 1, GestionTraduction.Traduire("Transfert ") & produitATransferer.Nom)
                            compteur += 1
                        End If
                    Next
                End If

                ' A single message after the loop lists every refused name, one per line. It uses
                ' the singular wording only when exactly one product was refused.
                If codesProduitsDoublons <> "" Then
                    If nombreProduitsPerturbants = 1 Then
                        FunctionsApplication.MsgBox(GestionTraduction.Traduire("Vous ne pouvez pas associer ce produit :") & vbCr &
                                 codesProduitsDoublons & GestionTraduction.Traduire("avec votre produit éleveur car votre produit éleveur est déjà issu d'un produit client."))
                    Else
                        FunctionsApplication.MsgBox(GestionTraduction.Traduire("Vous ne pouvez pas associer ces produits :") & vbCr &
                                 codesProduitsDoublons & GestionTraduction.Traduire("avec vos produits éleveur car vos produits éleveur sont déjà issus des produits clients."))
                    End If
                End If
            End If
            ' When nothing was transferred this becomes an empty list, so WorkerRunWorkerCompleted
            ' shows no success message and passes an empty list to AddObjetsTransfere.
            listeProduitsATransferer = listeProduitsMiseAJour
        End Sub

        ''' <summary>
        ''' Transfers one source product without a chosen destination and returns whether a transfer
        ''' was made. Some level pairs go straight to the builder. Otherwise destinations are
        ''' matched by origin codes, then by name with a question to the user, and a product with no
        ''' match at all is sent without a destination.
        ''' </summary>
        Private Function TransfertProduitOrigine(produitOrigine) As Boolean
            Dim codeProduitCorrespondant As Integer
            Dim codeEntiteCorrespondante As Nullable(Of Integer)

            Dim trouveProduitDestinataire As Boolean = False

            Dim associationClientNationalOuClientClientNational As Boolean = False
            ' Pairs that need no destination lookup: any ELEVEUR source, REGIONAL to REGIONAL, and
            ' NATIONAL to MONDIAL. Every MONDIAL source, and every other pair, goes on to
            ' matching.
            Select Case modeleVue.OptionChoisi.Source
                Case EnumsApplication.Location.ELEVEUR
                    associationClientNationalOuClientClientNational = True
                Case EnumsApplication.Location.REGIONAL
                    If modeleVue.OptionChoisi.Destination = EnumsApplication.Location.REGIONAL Then
                        associationClientNationalOuClientClientNational = True
                    End If
                Case EnumsApplication.Location.NATIONAL
                    If modeleVue.OptionChoisi.Destination = EnumsApplication.Location.MONDIAL Then
                        associationClientNationalOuClientClientNational = True
                    End If
            End Select

            ValiderMajPrix()
            Dim trouveProduit As Boolean = False

            If associationClientNationalOuClientClientNational Then
                If NOUVEAU_TRANSFERT Then TransfertDirector.InitBuilder(CType(produitOrigine, ProduitCommun), modeleVue.OptionChoisi.Destination, _logger).SetMajPrix(majPrix).LancerTransfert()
                trouveProduit = True
            Else
                ' The key to look for is the source's own code and its entity. For example,
                ' national product 57 of country 2 is looked for as Code_produit_orig 57 with
                ' Code_entite_orig 2. An ELEVEUR source never reaches here.
                Select Case modeleVue.OptionChoisi.Source
                    Case EnumsApplication.Location.REGIONAL
                        codeProduitCorrespondant = produitOrigine.Code_produit_regional
                        codeEntiteCorrespondante = produitOrigine.Code_region
                    Case EnumsApplication.Location.NATIONAL
                        codeProduitCorrespondant = produitOrigine.Code_produit_national
                        codeEntiteCorrespondante = produitOrigine.Code_pays
                    Case EnumsApplication.Location.MONDIAL
                        codeProduitCorrespondant = produitOrigine.Code_produit_mondial
                        codeEntiteCorrespondante = Nothing
                End Select

                For Each produitDestinataire In listeProduitsDestination
                    ' A MONDIAL source sets the entity code to Nothing, so it takes the other branch.
                    If Not IsNothing(codeEntiteCorrespondante) Then
                        ' Val turns the nullable entity code into a number for the comparison. The
                        ' loop does not stop at a match, so every destination carrying the same
                        ' pair of codes is transferred.
                        If produitDestinataire.Code_produit_orig = codeProduitCorrespondant And produitDestinataire.Code_entite_orig = Val(codeEntiteCorrespondante) Then

                            'Produit destinataire trouvé
                            If NOUVEAU_TRANSFERT Then TransfertDirector.InitBuilder(CType(produitOrigine, ProduitCommun), modeleVue.OptionChoisi.Destination, _logger).SetDestination(CType(produitDestinataire, ProduitCommun)).SetMajPrix(majPrix).LancerTransfert()

                            trouveProduitDestinataire = True
                            trouveProduit = True
                        End If
                    Else
                        ' A MONDIAL source matches on the destination's origin code alone. Every
                        ' matching destination is transferred, not only the first.
                        If produitDestinataire.Code_produit_orig = codeProduitCorrespondant Then

                            'Produit destinataire trouvé
                            If modeleVue.OptionChoisi.Destination = EnumsApplication.Location.ELEVEUR AndAlso produitDestinataire.Regional Then
                                trouveProduitDestinataire = True
                                TransfertDirector.InitBuilder(CType(produitOrigine, ProduitCommun), modeleVue.OptionChoisi.Destination, _logger).SetDestination(CType(produitDestinataire, ProduitCommun)).SetMajPrix(majPrix).LancerTransfert()
                                trouveProduit = True
                            Else
                                If NOUVEAU_TRANSFERT Then TransfertDirector.InitBuilder(CType(produitOrigine, ProduitCommun), modeleVue.OptionChoisi.Destination, _logger).SetDestination(CType(produitDestinataire, ProduitCommun)).SetMajPrix(majPrix).LancerTransfert()

                                trouveProduitDestinataire = True
                                trouveProduit = True
                            End If
                        End If
                    End If
                Next

                ' Name fallback. SingleOrDefault throws if two destinations share the name, and
                ' that exception ends the worker, so it arrives as e.Error in
                ' WorkerRunWorkerCompleted.
                If Not trouveProduitDestinataire Then
                    Dim produitDejaAssocie = listeProduitsDestination.Cast(Of Object).Where(Function(sourceDestination) sourceDestination.Nom = produitOrigine.Nom).Select(Function(sourceDestination) sourceDestination).SingleOrDefault
                    If Not IsNothing(produitDejaAssocie) Then
                        ' Each product is asked about until the user answers yes to "apply to
                        ' all". After that yes, later products get the first answer without asking. A no
                        ' keeps the question coming product by product. Both flags are reset in
                        ' WorkerRunWorkerCompleted.
                        If Not questionPosee Or (questionPosee And Not appliquerTousProduits) Then
                            ' The user can refuse the link, in which case this product counts as
                            ' not transferred and is reported as refused.
                            Dim associerProduits As Boolean = FunctionsApplication.MsgBox(produitDejaAssocie.Nom & " : " & GestionTraduction.Traduire("Attention ! Le produit de destination existe déjà ! Voulez-vous l'associer ? "), MsgBoxStyle.YesNo) = MsgBoxResult.Yes
                            If Not questionPosee Then
                                If FunctionsApplication.MsgBox(GestionTraduction.Traduire("Voulez-vous faire cela pour tous les autres produits ?"), MsgBoxStyle.YesNo) = vbYes Then
                                    appliquerTousProduits = True
                                Else
                                    appliquerTousProduits = False
                                End If
                                reponseAssociation = associerProduits
                                questionPosee = True
                            End If
                            ' When the user accepts, the origin product is linked to the
                            ' destination that was found by name.
                            If associerProduits Then
                                If NOUVEAU_TRANSFERT Then TransfertDirector.InitBuilder(produitOrigine, modeleVue.OptionChoisi.Destination, _logger).SetDestination(produitDejaAssocie).SetMajPrix(majPrix).LancerTransfert()
                                trouveProduit = True
                            End If
                        Else
                            ' Reached only after a yes to "apply to all". The first product's
                            ' answer is reused, so a first no leaves every later same-name product
                            ' untransferred without asking.
                            If appliquerTousProduits AndAlso reponseAssociation Then
                                If NOUVEAU_TRANSFERT Then TransfertDirector.InitBuilder(produitOrigine, modeleVue.OptionChoisi.Destination, _logger).SetDestination(produitDejaAssocie).SetMajPrix(majPrix).LancerTransfert()
                                trouveProduit = True
                            End If
                        End If
                    Else

                        ' No destination matched by codes or by name, so the builder runs without
                        ' SetDestination and the product counts as transferred.
                        If NOUVEAU_TRANSFERT Then TransfertDirector.InitBuilder(CType(produitOrigine, ProduitCommun), modeleVue.OptionChoisi.Destination, _logger).SetMajPrix(majPrix).LancerTransfert()
                        trouveProduit = True
                    End If
                End If
            End If

            Return trouveProduit
        End Function

        ''' <summary>
        ''' BackgroundWorker raises this on the UI thread, so it can touch the controls. For
        ''' example, the third report of seven products shows "3/7" and the "Transfert" label with
        ''' that product's name.
        ''' </summary>
        Private Sub WorkerProgressChanged(sender As Object, e As ProgressChangedEventArgs)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            pbMAJ.Value = e.ProgressPercentage
            If Not IsNothing(listeProduitsATransferer) Then
                lblProgress.Text = pbMAJ.Value & "/" & listeProduitsATransferer.Count
                If Not IsNothing(e.UserState) Then
                    lblTable.Text = e.UserState.ToString()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Hides the overlay and, unless the page was unloaded, reports the outcome. It resets the
        ''' ask-once flags, records the transferred products, reopens the base through GestionBase,
        ''' reloads the tables, clears both selections and unlocks the grids.
        ''' </summary>
        Private Sub WorkerRunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

            grdPatience.Visibility = Windows.Visibility.Collapsed

            If Not cancel Then
                ' A worker exception is logged and its message shown. Success is announced only
                ' when at least one product was transferred.
                If Not IsNothing(e.Error) Then
                    Logger.ErrorWithoutMessage(e.Error, System.Reflection.MethodBase.GetCurrentMethod())
                    MsgBox(e.Error.Message)
                ElseIf Not IsNothing(listeProduitsATransferer) AndAlso listeProduitsATransferer.Count > 0 Then
                    MsgBox(GestionTraduction.Traduire("Transfert effectué"))
                End If
                plusieursProduits = False
                questionPosee = False
                appliquerTousProduits = False

                ' The objects are recorded only when the run ended without error. On error the
                ' list still holds whatever DoWork had, since its final swap never ran.
                If IsNothing(e.Error) Then modeleVue.AddObjetsTransfere(listeProduitsATransferer)
                GestionBase.OpenBaseSandifeed(False)
                modeleVue.MettreAJourTableaux()

                dgSource.SelectedItem = Nothing
                dgDestination.SelectedItem = Nothing

                DebloquerGrille()

            End If
        End Sub
#End Region

#Region "Gestion du Drag and Drop"

        ''' <summary>
        ''' Opens the parameter page for the double-clicked source product in a modal window, then
        ''' recolours the grids. The ContentPresenter test keeps clicks on headers or empty grid
        ''' space from opening it.
        ''' </summary>
        Private Sub DgSourceMouseDoubleClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles dgSource.MouseDoubleClick
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            If Not IsNothing(dgSource.SelectedItem) Then
                If TypeOf (VisualTreeHelper.GetParent(e.OriginalSource)) Is ContentPresenter Then
                    Dim prod = dgSource.SelectedItem
                    If Not IsNothing(prod) Then
                        Dim paramProduit As New Param_Produit
                        ' A REGIONAL product is opened together with its region code, and the
                        ' other levels pass the level only.
                        If modeleVue.OptionChoisi.Source = EnumsApplication.Location.REGIONAL Then
                            paramProduit.SetProduit(modeleVue.OptionChoisi.Source, CType(prod, ProduitRegional).Code_region)
                        Else
                            paramProduit.SetProduit(modeleVue.OptionChoisi.Source)
                        End If

                        paramProduit.Init(Me, prod)

                        Dim fenetreVide As New WindowVide()
                        fenetreVide.Content = paramProduit
                        fenetreVide.ShowDialog()
                        ' Runs after the modal dialog closes, so any change made there shows in
                        ' the colours and nutrients.
                        ChargerCouleurs()
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Same as the source double-click, but for the destination level and item.
        ''' </summary>
        Private Sub DgDestinationMouseDoubleClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles dgDestination.MouseDoubleClick
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

            If Not IsNothing(dgDestination.SelectedItem) Then
                If TypeOf (VisualTreeHelper.GetParent(e.OriginalSource)) Is ContentPresenter Then
                    Dim prod = dgDestination.SelectedItem
                    If Not IsNothing(prod) Then
                        Dim paramProduit As New Param_Produit
                        If modeleVue.OptionChoisi.Destination = EnumsApplication.Location.REGIONAL Then
                            paramProduit.SetProduit(modeleVue.OptionChoisi.Destination, CType(prod, ProduitRegional).Code_region)
                        Else
                            paramProduit.SetProduit(modeleVue.OptionChoisi.Destination)
                        End If

                        paramProduit.Init(Me, prod)

                        Dim fenetreVide As New WindowVide()
                        fenetreVide.Content = paramProduit
                        fenetreVide.ShowDialog()
                        ChargerCouleurs()
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Sets the flag that WorkerDoWork and WorkerRunWorkerCompleted read. A worker already past
        ''' its initial check keeps running.
        ''' </summary>
        Private Sub TransfertProduitsUnloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
            cancel = True

        End Sub

#Region "Changement de couleur grille produits"
        ''' <summary>
        ''' Starts a copy drag of the selected source row, but only when the level pair allows it,
        ''' the left button is down and the mouse is over cell content. DoDragDrop blocks until the
        ''' drop ends, so the code after it runs once the drag is over.
        ''' </summary>
        Private Sub DgFormulesMouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles dgSource.MouseMove
            Dim data As DataGridRow
            If (DragAndDropAutorise) Then
                If TypeOf (VisualTreeHelper.GetParent(e.OriginalSource)) Is ContentPresenter Then
                    If (e.LeftButton = MouseButtonState.Pressed) Then
                        Dim selectedItem = dgSource.SelectedItem
                        _selectedItem = selectedItem
                        If Not IsNothing(selectedItem) Then
                            ' The row container can be Nothing when the selected item's row is not
                            ' realised, for instance when it is scrolled out of view. In that case
                            ' no drag starts.
                            data = CType(dgSource.ItemContainerGenerator.ContainerFromItem(selectedItem), DataGridRow)
                            If Not data Is Nothing Then
                                If DragDrop.DoDragDrop(CType(data, DependencyObject), selectedItem, DragDropEffects.Copy) = DragDropEffects.Copy AndAlso Not _targetItem Is Nothing Then
                                    _selectedItem = selectedItem
                                End If
                                ' Cleared whatever the drag's outcome, including a cancelled drag.
                                Mouse.OverrideCursor = Nothing
                            End If
                        End If

                    End If
                End If
            End If

        End Sub

        ''' <summary>
        ''' Drag feedback over dgDestination. No effect is allowed outside a row or over a regional
        ''' ELEVEUR product that already has an origin code. Elsewhere the effects WPF proposed stay
        ''' as they are. Marking the event handled keeps the grid's default handling from overriding
        ''' this.
        ''' </summary>
        Private Sub DgProduitsCaltalinCheckDropTarget(ByVal sender As Object, ByVal e As DragEventArgs) Handles dgDestination.DragEnter, dgDestination.DragLeave, dgDestination.DragOver
            If FindVisualParent(Of DataGridRow)(TryCast(e.OriginalSource, UIElement)) Is Nothing Then
                e.Effects = DragDropEffects.None
            Else
                ' e.OriginalSource is late bound here, and its DataContext is the row's product.
                If modeleVue.OptionChoisi.Destination = EnumsApplication.Location.ELEVEUR AndAlso TypeOf e.OriginalSource.DataContext Is Produit Then
                    Dim produitSelectionne As Produit = e.OriginalSource.DataContext
                    If produitSelectionne.Regional = True AndAlso Not IsNothing(produitSelectionne.Code_produit_orig) Then
                        e.Effects = DragDropEffects.None
                    End If

                End If
            End If
            e.Handled = True
        End Sub

        ''' <summary>
        ''' Remembers the value when an edit begins. If no row is selected, the Nothing item throws,
        ''' and the exception is only logged.
        ''' </summary>
        Private Sub DgDetailsBeginningEdit(sender As Object, e As DataGridBeginningEditEventArgs) Handles dgDetails.BeginningEdit
            Try
                Dim nutrimentSelectionne As Nutriment = dgDetails.SelectedItem
                valeurInitial = nutrimentSelectionne.Valeur
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            End Try
        End Sub

        ''' <summary>
        ''' When an edit really changed the value, it sets CouleurValeur to 3 if drags are allowed.
        ''' It stamps Gere_par with the destination level's letter and locks the grids. Errors, such
        ''' as no selected row, are logged only.
        ''' </summary>
        Private Sub DgDetailsCellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs) Handles dgDetails.CellEditEnding
            Try
                Dim nutrimentSelectionne As Nutriment = dgDetails.SelectedItem
                If Not IsEquals(nutrimentSelectionne.Valeur, valeurInitial) Then
                    If DragAndDropAutorise Then
                        nutrimentSelectionne.CouleurValeur = 3
                    End If
                    Select Case modeleVue.OptionChoisi.Destination
                        Case EnumsApplication.Location.ELEVEUR : nutrimentSelectionne.Gere_par = "T"
                        Case EnumsApplication.Location.REGIONAL : nutrimentSelectionne.Gere_par = "R"
                        Case EnumsApplication.Location.NATIONAL : nutrimentSelectionne.Gere_par = "N"
                        Case EnumsApplication.Location.MONDIAL : nutrimentSelectionne.Gere_par = "M"
                    End Select
                    BloquerGrille()
                End If
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            End Try
        End Sub

        ''' <summary>
        ''' Reports unsaved detail edits. It returns True only while dgDetails is visible and both
        ''' lists exist, and either their item counts differ or EstListesEgales finds them unequal.
        ''' A hidden grid or a missing list counts as no change.
        ''' </summary>
        Private Function ModificationApportee() As Boolean
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            If dgDetails.Visibility = Windows.Visibility.Visible Then
                If Not IsNothing(ListeCopieDetails) AndAlso Not IsNothing(dgDetails.ItemsSource) Then
                    If ListeCopieDetails.Count <> dgDetails.Items.Count Then
                        Return True
                    End If
                    If Not EstListesEgales(ListeCopieDetails, CType(dgDetails.ItemsSource, List(Of Nutriment))) Then
                        Return True
                    End If
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' The details grid never accepts drops.
        ''' </summary>
        Private Sub DgNonProduitsCaltalinCheckDropTarget(ByVal sender As Object, ByVal e As DragEventArgs) Handles dgDetails.DragEnter, dgDetails.DragLeave, dgDetails.DragOver, dgDetails.DragEnter, dgDetails.DragLeave, dgDetails.DragOver
            e.Effects = DragDropEffects.None
            e.Handled = True
        End Sub

        Private Sub DragSourceGiveFeedback(sender As Object, e As GiveFeedbackEventArgs) Handles dgSource.GiveFeedback
            'Apply a different cursor while dragging.
            e.UseDefaultCursors = Not (e.Effects = DragDropEffects.Copy)
            ' The hand cursor stays until the drag ends in DgFormulesMouseMove.
            Mouse.OverrideCursor = Cursors.Hand
        End Sub

        ''' <summary>
        ''' Links the dragged source to the destination row it was dropped on. It writes the origin
        ''' codes and saves them, copies the nutrient values if chkRemplacer is checked, runs a
        ''' single transfer, reloads the tables and shows the new pair in dgDetails.
        ''' </summary>
        Private Sub DgProduitsDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles dgDestination.Drop
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

            ' The drop starts as refused and becomes Copy only when it lands on a row.
            e.Effects = DragDropEffects.None
            e.Handled = True

            ' majPrix must be current before either builder chain below reads it.
            ValiderMajPrix()

            Dim targetRow = FindVisualParent(Of DataGridRow)(TryCast(e.OriginalSource, UIElement))
            If Not targetRow Is Nothing Then

                Mouse.OverrideCursor = Cursors.Arrow
                _targetItem = targetRow.DataContext
                e.Effects = DragDropEffects.Copy
                Dim m_Code_produit_orig, m_Code_entite_orig As Integer
                ' Both items must be present. _selectedItem is set only by a drag started in
                ' dgSource.
                If Not IsNothing(_selectedItem) AndAlso Not IsNothing(_targetItem) Then

                    Dim traitable As Boolean = True
                    ' A regional farm product that already has an origin cannot be relinked.
                    ' DgProduitsCaltalinCheckDropTarget shows the same rule while the user drags.
                    If modeleVue.OptionChoisi.Destination = EnumsApplication.Location.ELEVEUR AndAlso _targetItem.Regional AndAlso Not IsNothing(_targetItem.Code_produit_orig) Then
                        traitable = False
                    End If

                    If traitable Then

                        ' The origin codes are the source's own key and its region or country. A
                        ' world source has no entity code, which stays 0.
                        Select Case modeleVue.OptionChoisi.Source
                            Case EnumsApplication.Location.REGIONAL
                                m_Code_produit_orig = _selectedItem.Code_produit_regional : m_Code_entite_orig = _selectedItem.Code_region
                            Case EnumsApplication.Location.NATIONAL
                                m_Code_produit_orig = _selectedItem.Code_produit_national : m_Code_entite_orig = _selectedItem.Code_pays
                            Case EnumsApplication.Location.MONDIAL
                                m_Code_produit_orig = _selectedItem.Code_produit_mondial
                        End Select

                        ' Couleur 4 is the mark that DgSourceSelectionChanged uses later to
                        ' auto-select this destination when the source is selected again. A
                        ' MONDIAL source writes entity code 0.
                        _targetItem.Code_produit_orig = m_Code_produit_orig
                        _targetItem.Code_entite_orig = m_Code_entite_orig
                        _targetItem.Couleur = 4
                        _targetItem.Statut = CByte(2)

                        ' The origin link is saved through db before any nutrient work, so it
                        ' stays even if the steps below fail.
                        db.SubmitChanges()
                        ' Checked: the destination's nutrients are reloaded with a letter chosen
                        ' by the source level, and an ELEVEUR source uses the same "R" as
                        ' REGIONAL. Each destination nutrient with the same Code_nutriment then
                        ' takes the source's ValeurSource, and the result is sent as the
                        ' destination nutrients.
                        If chkRemplacer.IsChecked Then
                            Select Case modeleVue.OptionChoisi.Source
                                Case EnumsApplication.Location.REGIONAL : modeleVue.ChargerNutrimentsProduitDestination(_targetItem, "R", CType(dgDetails.ItemsSource, IList))
                                Case EnumsApplication.Location.NATIONAL : modeleVue.ChargerNutrimentsProduitDestination(_targetItem, "N", CType(dgDetails.ItemsSource, IList))
                                Case EnumsApplication.Location.ELEVEUR : modeleVue.ChargerNutrimentsProduitDestination(_targetItem, "R", CType(dgDetails.ItemsSource, IList))
                                Case EnumsApplication.Location.MONDIAL : modeleVue.ChargerNutrimentsProduitDestination(_targetItem, "M", CType(dgDetails.ItemsSource, IList))
                            End Select

                            For Each nutrimentSource As Nutriment In _selectedItem.ListeNutrimentsTransfert
                                Dim nutrimentDestination As Nutriment = Nothing
                                ' The first destination nutrient with the same code wins, and the
                                ' inner loop stops there.
                                For Each nutrimentDestinataire As Nutriment In _targetItem.ListeNutrimentsTransfert
                                    If nutrimentDestinataire.Code_nutriment = nutrimentSource.Code_nutriment Then
                                        nutrimentDestination = nutrimentDestinataire
                                        Exit For
                                    End If
                                Next
                                nutrimentDestination.Valeur = nutrimentSource.ValeurSource
                            Next

                            If NOUVEAU_TRANSFERT Then TransfertDirector.InitBuilder(CType(_selectedItem, ProduitCommun), modeleVue.OptionChoisi.Destination, _logger).SetDestination(CType(_targetItem, ProduitCommun)).SetNutrimentsDestination(_targetItem.ListeNutrimentsTransfert).SetMajPrix(majPrix).LancerTransfert()

                            ' The item's nutrient list is dropped after the transfer, so it is not
                            ' reused as is on the next load.
                            _targetItem.ListeNutrimentsTransfert = Nothing
                        Else
                            ' Unchecked: no nutrient list is sent, and the chain is flagged with
                            ' SetProduitFetiche(True) instead.
                            If NOUVEAU_TRANSFERT Then TransfertDirector.InitBuilder(CType(_selectedItem, ProduitCommun), modeleVue.OptionChoisi.Destination, _logger).SetDestination(CType(_targetItem, ProduitCommun)).SetProduitFetiche(True).SetMajPrix(majPrix).LancerTransfert()

                            _targetItem.ListeNutrimentsTransfert = Nothing
                        End If

                        GestionBase.OpenBaseSandifeed(False)
                        modeleVue.MettreAJourTableaux()

                        ' After the reload, the row is found again by its level's key and
                        ' reselected, so the selection follows the same product. For example, an
                        ' ELEVEUR destination is matched on Code_produit.
                        Select Case modeleVue.OptionChoisi.Destination
                            Case EnumsApplication.Location.ELEVEUR : dgDestination.SelectedItem = dgDestination.ItemsSource. _
                                                Cast(Of Object). _
                                                Where(Function(sourceProduits) sourceProduits.Code_produit = _targetItem.Code_produit). _
                                                SingleOrDefault
                            Case EnumsApplication.Location.REGIONAL : dgDestination.SelectedItem = dgDestination.ItemsSource.Cast(Of Object).Where(Function(sourceProduits) sourceProduits.Code_produit_regional = _targetItem.Code_produit_regional).SingleOrDefault
                            Case EnumsApplication.Location.NATIONAL : dgDestination.SelectedItem = dgDestination.ItemsSource.Cast(Of Object). _
                                                Where(Function(sourceProduits) sourceProduits.Code_produit_national = _targetItem.Code_produit_national).SingleOrDefault
                            Case EnumsApplication.Location.MONDIAL : dgDestination.SelectedItem = dgDestination.ItemsSource.Cast(Of Object). _
                                                Where(Function(sourceProduits) sourceProduits.Code_produit_mondial = _targetItem.Code_produit_mondial).SingleOrDefault
                        End Select

                        ' Cleared only now, because the lambdas above read this field when
                        ' SingleOrDefault runs.
                        _targetItem = Nothing

                        ' dgDetails now pairs the dragged source with the reselected destination.
                        ' The comparison copy is refreshed so the drop does not count as an
                        ' unsaved edit.
                        dgDetails.ItemsSource = modeleVue.CopierValeursNutriments(_selectedItem, dgDestination.SelectedItem)
                        ListeCopieDetails = CloneListe(Of Nutriment)(CType(dgDetails.ItemsSource, List(Of Nutriment)))

                        ' Couleur is set to 1 on the source, and then the view model recomputes
                        ' the colours.
                        _selectedItem.Couleur = 1
                        modeleVue.ChargerCouleurs()
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Walks up the visual tree from element, starting with element itself, and returns the
        ''' first ancestor of type T. It returns Nothing for a null start or when the walk reaches a
        ''' parent that is not a UIElement.
        ''' </summary>
        Private Shared Function FindVisualParent(Of T As UIElement)(element As UIElement) As T
            While Not element Is Nothing
                Dim correctlyTyped = TryCast(element, T)

                If correctlyTyped IsNot Nothing Then
                    Return correctlyTyped
                End If
                element = TryCast(VisualTreeHelper.GetParent(element), UIElement)
            End While
            Return Nothing
        End Function
#End Region

        ''' <summary>
        ''' Pushes the selection to the view model. With exactly one source selected, it loads that
        ''' source's nutrients and picks a destination: the single destination marked Couleur 4 if
        ''' there is exactly one, otherwise none. Several sources hide dgDetails and clear the
        ''' destination.
        ''' </summary>
        Private Sub DgSourceSelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles dgSource.SelectionChanged
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            modeleVue.SetElementsSelectionneSource(dgSource.SelectedItems)
            If Not IsNothing(dgSource.SelectedItem) Then
                modeleVue.ChargerCouleurs()
                If dgSource.SelectedItems.Count = 1 Then
                    For Each item In dgSource.SelectedItems
                        item = modeleVue.ChargerNutrimentsProduitSource(item)
                        dgDetails.ItemsSource = item.ListeNutrimentsTransfert
                        ListeCopieDetails = CloneListe(Of Nutriment)(item.ListeNutrimentsTransfert)
                    Next
                    dgDetails.Visibility = Visibility.Visible
                    txtChoisir.Visibility = Visibility.Collapsed

                    If Not IsNothing(dgDestination.ItemsSource) Then
                        ' Collects the destination rows marked 4, the mark DgProduitsDrop sets on
                        ' a linked destination.
                        Dim listeProduitsCouleur4 = dgDestination.ItemsSource.Cast(Of Object).Where(Function(sourceDestination) sourceDestination.Couleur = 4).Select(Function(sourceDestination) sourceDestination).ToList
                        If listeProduitsCouleur4.Count = 1 Then
                            dgDestination.SelectedItem = listeProduitsCouleur4(0)
                            dgDestination.ScrollIntoView(dgDestination.SelectedItem)
                            lblPlusieursProduits.Visibility = Visibility.Collapsed
                        Else
                            ' With several or no marked rows, one already selected destination is
                            ' kept only when the source's Couleur is 2. Otherwise the selection is
                            ' cleared. For example, three marked rows give no selection, a scroll
                            ' to the first of them and a visible lblPlusieursProduits. No marked
                            ' row scrolls back to the top.
                            If dgDestination.SelectedItems.Count = 1 And dgSource.SelectedItem.Couleur = 2 Then
                                lblPlusieursProduits.Visibility = Visibility.Collapsed
                            Else

                                dgDestination.SelectedItem = Nothing
                                If listeProduitsCouleur4.Count = 0 Then
                                    If Not IsNothing(dgDestination.ItemsSource) AndAlso dgDestination.Items.Count > 0 Then
                                        dgDestination.ScrollIntoView(dgDestination.Items(0))
                                    End If
                                    lblPlusieursProduits.Visibility = Visibility.Collapsed
                                Else
                                    dgDestination.ScrollIntoView(listeProduitsCouleur4(0))
                                    lblPlusieursProduits.Visibility = Visibility.Visible
                                End If
                            End If
                            If dgSource.SelectedItem.Couleur = 2 Then
                                dgDestination.SelectedItem = Nothing
                            End If
                        End If

                        ' Called without force, so the destination nutrients are loaded without
                        ' the forced flag that MAJListeProduits and DgDestinationSelectionChanged
                        ' pass.
                        MAJNutriments()

                        If Not (IsNothing(dgDetails.ItemsSource)) Then
                            dgDetails.SelectedItem = Nothing
                            ChangerCouleursDetails()
                        End If

                    End If
                Else
                    dgDetails.Visibility = Visibility.Collapsed
                    dgDestination.SelectedItem = Nothing

                End If

                dgDestination.Visibility = Visibility.Visible
            Else
                dgDetails.Visibility = Visibility.Collapsed
            End If

        End Sub

        ''' <summary>
        ''' Pushes the destination selection to the view model and forces a nutrient reload, but
        ''' only while a source is selected.
        ''' </summary>
        Private Sub DgDestinationSelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles dgDestination.SelectionChanged
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            modeleVue.SetElementsSelectionneDestination(dgDestination.SelectedItems)
            If Not IsNothing(dgSource.SelectedItem) Then
                MAJNutriments(True)
            End If

            If Not IsNothing(dgDetails.ItemsSource) Then
                dgDetails.SelectedItem = Nothing
            End If

        End Sub

        ''' <summary>
        ''' Rebuilds dgDetails from the selected source and destination, passing onForce on to the
        ''' destination load, and refreshes the comparison copy. It then shows the source and
        ''' destination value columns, and makes colValeur editable, only for one non-regional
        ''' destination.
        ''' </summary>
        Private Sub MAJNutriments(Optional onForce As Boolean = False)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            If Not IsNothing(dgDestination.SelectedItem) Then
                ' The optional middle arguments are left at their defaults, and only onForce is
                ' passed.
                dgDestination.SelectedItem = modeleVue.ChargerNutrimentsProduitDestination(dgDestination.SelectedItem, , , onForce)
                dgDetails.ItemsSource = modeleVue.CopierValeursNutriments(dgSource.SelectedItem, dgDestination.SelectedItem)
                dgDetails.SelectedItem = Nothing

                ListeCopieDetails = CloneListe(Of Nutriment)(CType(dgDetails.ItemsSource, List(Of Nutriment)))
            End If
            ' onRegional marks an ELEVEUR destination flagged Regional. Such a row is handled like
            ' having no single destination.
            Dim onRegional As Boolean = False
            If modeleVue.OptionChoisi.Destination = EnumsApplication.Location.ELEVEUR Then
                If Not IsNothing(dgDestination.SelectedItem) AndAlso dgDestination.SelectedItem.Regional Then
                    onRegional = True
                End If
            End If

            ' BtnTransfertClick checks colValeurDestination's visibility to decide whether the
            ' grid's edited nutrients are used.
            If IsNothing(dgDestination.SelectedItem) OrElse dgDestination.SelectedItems.Count > 1 OrElse onRegional Then
                colValeurDestination.Visibility = Windows.Visibility.Collapsed
                colValeurSource.Visibility = Windows.Visibility.Collapsed

                colValeur.IsReadOnly = True
            Else
                colValeurDestination.Visibility = Windows.Visibility.Visible
                colValeurSource.Visibility = Windows.Visibility.Visible

                colValeur.IsReadOnly = False
            End If


        End Sub

        ''' <summary>
        ''' Double-click on a detail row copies either the source value (DisplayIndex 1) or the
        ''' destination value (DisplayIndex 2), with its Ms, into Valeur. It sets Gere_par for
        ''' certain level pairs and then locks or unlocks the grids by ModificationApportee.
        ''' </summary>
        Private Sub DgDetailsMouseDoubleClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles dgDetails.MouseDoubleClick
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            If Not IsNothing(dgDetails.SelectedItem) Then
                If dgDetails.SelectedItem.Equals(Nothing) Or IsNothing(dgDetails.CurrentCell) Then
                    Exit Sub
                End If
                Dim nutrimentSelectionne As Nutriment = dgDetails.SelectedItem
                If Not IsNothing(dgDetails.CurrentCell.Column) Then
                    ' A nullable comparison gives Nothing when either value is missing, and
                    ' GetValueOrDefault turns that into False. For example, 4.2 against 4.2 in
                    ' column 2 does nothing, while a missing value in column 2 still goes ahead.
                    Dim dblclickSurValeurEgales As Nullable(Of Boolean) = nutrimentSelectionne.ValeurSource = nutrimentSelectionne.ValeurDestination
                    dblclickSurValeurEgales = dgDetails.CurrentCell.Column.DisplayIndex = 2 AndAlso dblclickSurValeurEgales

                    If Not dblclickSurValeurEgales.GetValueOrDefault() Then
                        Select Case dgDetails.CurrentCell.Column.DisplayIndex
                            Case 1 'Source
                                nutrimentSelectionne.Valeur = nutrimentSelectionne.ValeurSource
                                nutrimentSelectionne.Ms = nutrimentSelectionne.MsSource
                                nutrimentSelectionne.CouleurValeur = 5
                                Select Case modeleVue.OptionChoisi.Source
                                    ' Taking the source value sets Gere_par only for these pairs:
                                    ' ELEVEUR to REGIONAL gives "R", REGIONAL to REGIONAL or
                                    ' ELEVEUR gives "R", NATIONAL to REGIONAL or ELEVEUR gives
                                    ' "N", and MONDIAL to MONDIAL gives "M". Other pairs keep
                                    ' their current letter.
                                    Case EnumsApplication.Location.ELEVEUR : If modeleVue.OptionChoisi.Destination = EnumsApplication.Location.REGIONAL Then : nutrimentSelectionne.Gere_par = "R" : End If
                                    Case EnumsApplication.Location.REGIONAL
                                        If modeleVue.OptionChoisi.Destination = EnumsApplication.Location.REGIONAL Or modeleVue.OptionChoisi.Destination = EnumsApplication.Location.ELEVEUR Then : nutrimentSelectionne.Gere_par = "R" : End If
                                    Case EnumsApplication.Location.NATIONAL
                                        If modeleVue.OptionChoisi.Destination = EnumsApplication.Location.REGIONAL Or modeleVue.OptionChoisi.Destination = EnumsApplication.Location.ELEVEUR Then : nutrimentSelectionne.Gere_par = "N" : End If
                                    Case EnumsApplication.Location.MONDIAL
                                        If modeleVue.OptionChoisi.Destination = EnumsApplication.Location.MONDIAL Then : nutrimentSelectionne.Gere_par = "M" : End If
                                End Select
                                ' The grids are unlocked first and locked again only if a
                                ' difference remains, so bringing every value back to its original
                                ' frees the grids.
                                DebloquerGrille()
                                If ModificationApportee() Then
                                    BloquerGrille()
                                End If
                            Case 2 'Destination
                                nutrimentSelectionne.Valeur = nutrimentSelectionne.ValeurDestination
                                nutrimentSelectionne.Ms = nutrimentSelectionne.MsDestination
                                ' The destination value is restamped only when at least one side
                                ' has a value. Gere_par is then set only for the pairs listed, and
                                ' a MONDIAL destination is left unchanged.
                                If Not IsNothing(nutrimentSelectionne.ValeurDestination) Or Not IsNothing(nutrimentSelectionne.ValeurSource) Then
                                    If DragAndDropAutorise Then
                                        nutrimentSelectionne.CouleurValeur = 7
                                    End If

                                    Select Case modeleVue.OptionChoisi.Destination
                                        Case EnumsApplication.Location.ELEVEUR : If modeleVue.OptionChoisi.Source = EnumsApplication.Location.REGIONAL Or modeleVue.OptionChoisi.Source = EnumsApplication.Location.NATIONAL Then : nutrimentSelectionne.Gere_par = "T" : End If
                                        Case EnumsApplication.Location.REGIONAL : If modeleVue.OptionChoisi.Source = EnumsApplication.Location.NATIONAL Then : nutrimentSelectionne.Gere_par = "R" : End If
                                        Case EnumsApplication.Location.NATIONAL : If modeleVue.OptionChoisi.Source = EnumsApplication.Location.MONDIAL Then : nutrimentSelectionne.Gere_par = "N" : End If
                                        Case EnumsApplication.Location.MONDIAL
                                    End Select

                                End If
                                If ModificationApportee() Then
                                    BloquerGrille()
                                Else
                                    DebloquerGrille()
                                End If

                        End Select
                    End If
                End If

            End If
        End Sub

        ''' <summary>
        ''' Locks source, destination and level choice while detail edits are pending.
        ''' BtnFermerClick treats a disabled dgDestination as the sign that there are edits to
        ''' abandon.
        ''' </summary>
        Private Sub BloquerGrille()
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            dgSource.IsEnabled = False
            dgDestination.IsEnabled = False
            stkRadioButtons.IsEnabled = False
            lblModif.Visibility = Visibility.Visible
            ucBandeauButtons.btnFermer.ToolTip = GestionTraduction.Traduire("Abandonner les modifications")
        End Sub

        ''' <summary>
        ''' Reverses every change made by BloquerGrille, including the close button's tooltip.
        ''' </summary>
        Private Sub DebloquerGrille()
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            dgSource.IsEnabled = True
            dgDestination.IsEnabled = True
            stkRadioButtons.IsEnabled = True
            lblModif.Visibility = Visibility.Collapsed

            ucBandeauButtons.btnFermer.ToolTip = GestionTraduction.Traduire("Fermer")
        End Sub

#Region "DataGrid Editing"
        ''' <summary>
        ''' Any key on a template cell starts editing and moves focus to its TextBox. The box's text
        ''' is cleared so that typing replaces the value. Navigation keys, F2 and Ctrl combinations do
        ''' not.
        ''' </summary>
        Private Sub MyDataGridKeyDown(ByVal sender As Object, ByVal e As Input.KeyEventArgs) Handles dgDetails.KeyDown
            ' The key is ignored when EstToucheSansSaisie says it is one that does not start
            ' typing.
            If EstToucheSansSaisie(e) Then Exit Sub
            Dim focusedElement As UIElement = CType(Keyboard.FocusedElement, UIElement)
            If TypeOf (focusedElement) Is DataGridCell Then
                If TypeOf (CType(focusedElement, DataGridCell).Column) Is DataGridTemplateColumn Then
                    ' sender is the details DataGrid, called late bound.
                    sender.BeginEdit()

                    ' Focus is read again after BeginEdit so that the search starts from whatever
                    ' holds focus once the cell is in edit mode.
                    focusedElement = CType(Keyboard.FocusedElement, UIElement)
                    EnumVisual(focusedElement, focusedElement)
                    Keyboard.Focus(focusedElement)
                End If
            End If
        End Sub

        ''' <summary>
        ''' This walks the visual tree depth-first and stores a TextBox in ue, clearing its text.
        ''' The search stops at the first TextBox found, at every level. If no TextBox exists, ue is
        ''' left unchanged.
        ''' </summary>
        Private Sub EnumVisual(ByVal myVisual As UIElement, ByRef ue As UIElement)
            If Not IsNothing(myVisual) Then
                For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(myVisual) - 1
                    'Retreive child visual at specified index value.
                    Dim childVisual As Visual = CType(VisualTreeHelper.GetChild(myVisual, i), Visual)
                    If TypeOf (childVisual) Is TextBox Then
                        Dim tb As TextBox = CType(childVisual, TextBox)
                        ue = tb
                        tb.Text = ""
                        Exit Sub
                    End If
                    ' A change to ue during the recursive call means a TextBox was found below
                    ' this child, so the search stops at every level above it.
                    Dim ueAvant As UIElement = ue
                    EnumVisual(childVisual, ue)
                    If ue IsNot ueAvant Then Exit Sub
                Next
            End If
        End Sub

        ''' <summary>
        ''' F2 is handled on key up, with the same edit-and-focus steps as MyDataGridKeyDown.
        ''' </summary>
        Private Sub MyDataGridKeyUp(ByVal sender As Object, ByVal e As Input.KeyEventArgs) Handles dgDetails.KeyUp
            Dim focusedElement As UIElement = CType(Keyboard.FocusedElement, UIElement)
            If e.Key = Key.F2 Then
                If TypeOf (focusedElement) Is DataGridCell Then
                    If TypeOf (CType(focusedElement, DataGridCell).Column) Is DataGridTemplateColumn Then
                        sender.BeginEdit()

                        focusedElement = CType(Keyboard.FocusedElement, UIElement)
                        EnumVisual(focusedElement, focusedElement)
                        Keyboard.Focus(focusedElement)
                    End If
                End If
            End If

        End Sub
#End Region

#End Region

        ''' <summary>
        ''' Each selection change moves the +4 highlight from the old detail rows to the new ones.
        ''' </summary>
        Private Sub DgDetailsSelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles dgDetails.SelectionChanged
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            ChangerCouleursDetails()
        End Sub

        ''' <summary>
        ''' Marks the selected detail rows by adding 4 to their three colour fields, after taking 4
        ''' off any field above 4. For example, a selected row with Couleur 2 shows 6 and returns to
        ''' 2 when deselected. Values 5 and 7 set elsewhere are read as highlighted and become 1 and
        ''' 3 on the next pass.
        ''' </summary>
        Private Sub ChangerCouleursDetails()
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            If Not IsNothing(dgDetails.ItemsSource) Then
                For Each nutrimentDetail As Nutriment In dgDetails.ItemsSource
                    If nutrimentDetail.Couleur > 4 Then : nutrimentDetail.Couleur -= 4 : End If
                    If nutrimentDetail.CouleurValeur > 4 Then : nutrimentDetail.CouleurValeur -= 4 : End If
                    If nutrimentDetail.CouleurDestination > 4 Then : nutrimentDetail.CouleurDestination -= 4 : End If
                Next
                For Each nutrimentDetail As Nutriment In dgDetails.SelectedItems
                    nutrimentDetail.Couleur += 4
                    nutrimentDetail.CouleurValeur += 4
                    nutrimentDetail.CouleurDestination += 4
                Next
            End If
        End Sub

        ''' <summary>
        ''' Has two roles. With the grids locked it abandons the pending edits: it unlocks and
        ''' rebuilds dgDetails through MAJNutriments. Otherwise, and only when no transfer is
        ''' running, it closes the log and navigates to an empty page chosen by an application flag.
        ''' </summary>
        Private Sub BtnFermerClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            If Not dgDestination.IsEnabled Then
                DebloquerGrille()
                MAJNutriments()
            Else
                If grdPatience.Visibility = Windows.Visibility.Collapsed Then
                    Try
                        _logger.CloseLog()
                        If GestionInterfaces.ApplicationJalveLio.Lornenia Then
                            NavigationService.Navigate(New ProduitVide())
                        Else
                            NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
                        End If

                    Catch
                        ' Navigation can fail, for example when the page has no NavigationService.
                        ' The page then closes its parent Window instead, which assumes the parent
                        ' is a Window.
                        CType(Me.Parent, Window).Close()
                    End Try
                End If
            End If

        End Sub

        ''' <summary>
        ''' Opens one of two help PDFs in REP_APPLI, chosen by the same application flag, with the
        ''' program associated with the file. Process.Start may return Nothing, and Close only
        ''' releases the returned handle.
        ''' </summary>
        Private Sub BtnHelpClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnHelpClick
            Dim systemPath As String
            If GestionInterfaces.ApplicationJalveLio.Lornenia Then
                systemPath = REP_APPLI + "\Le transfert des produits Lornenia.pdf"
            Else
                systemPath = REP_APPLI + "\Le transfert des produits Caltalin.pdf"
            End If


            Dim proc As Process = System.Diagnostics.Process.Start(systemPath)
            If proc IsNot Nothing Then
                proc.Close()
            End If
        End Sub

        ''' <summary>
        ''' Price updates are off only when the destination is REGIONAL and the source is REGIONAL
        ''' or NATIONAL. For example, NATIONAL to ELEVEUR gives True. Every builder chain reads the
        ''' result through SetMajPrix.
        ''' </summary>
        Private Sub ValiderMajPrix()
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            Select Case modeleVue.OptionChoisi.Source
                Case EnumsApplication.Location.ELEVEUR : majPrix = True
                Case EnumsApplication.Location.REGIONAL
                    If modeleVue.OptionChoisi.Destination = EnumsApplication.Location.REGIONAL Then
                        majPrix = False
                    Else
                        majPrix = True
                    End If
                Case EnumsApplication.Location.NATIONAL
                    If modeleVue.OptionChoisi.Destination = EnumsApplication.Location.REGIONAL Then
                        majPrix = False
                    Else
                        majPrix = True
                    End If
                Case EnumsApplication.Location.MONDIAL : majPrix = True
            End Select
        End Sub

        ''' <summary>
        ''' The view model's colour change event reruns the page's full colour and drag
        ''' recalculation.
        ''' </summary>
        Private Sub viewModel_CouleursChanges() Handles modeleVue.CouleursChanges
            ChargerCouleurs()
        End Sub

    End Class
End Namespace
