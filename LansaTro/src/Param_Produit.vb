#Region "DÃ©clarations des imports"
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Navigation
Imports LansaTro.TraductionModule
Imports LansaTro.ProduitViewModel
Imports LansaTro.ChargementElementsComboModule
Imports System.Data.Linq.SqlClient
#End Region

Partial Public Class Param_Produit
    Inherits Page


#Region "DÃ©clarations des variables"
    Private _ecranProduitEnCours As Declarations.Location

    Private WithEvents Navigation As NavigationService
    Private WithEvents Win As Window
    Public Event ProduitChanged As ProduitChangedEventHandler

    Public ReadOnly Property EcranProduitEnCours As Declarations.Location
        Get
            Return _ecranProduitEnCours
        End Get
    End Property

    Private _abandonner As Boolean = False
    'DÃ©termine si il faut ou non rester sur la page en cours ou retourner directement au menu
    Private _chargementEnCours As Boolean = False
    Private produitRation As ProduitCalcul = Nothing
    Private produitRationSource As ProduitCalcul = Nothing
    Private SauvegardeProduitCalcul As Boolean = True
    Private produitsSansNutriments As Boolean = False
    Private CatInconnu As Boolean = False
    Private OrigineRequise As Boolean = False


#End Region

#Region "Gestion des boutons"

    Public Shadows Function OnBrowseBack() As ExecutedRoutedEventHandler
        Return Nothing
    End Function

#End Region

#Region "Initialisations de la page Produit"
    ''' <summary>
    ''' Constructeur de la page permettant d'appeler les méthodes relatives à la traduction de l'ensemble des pages
    ''' </summary>
    ''' <remarks>Date de création : 02/02/2012, Date de dernière modification :02/02/2012</remarks>
    Public Sub New()
        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Traduction de l'ensemble des labels de la page
        GestionApplication.TraduireForm(Me)

        SetOrigineRequise()

        ' Initialisation des boutons
        Me.ucBandeauButtons.InitParametrage()
        Me.ucBandeauButtonsRecuperation.InitValiderFermer()
        Me.ucBandeauButtonsVerrou.InitFermer()

        Me.CommandBindings.Add(New CommandBinding(NavigationCommands.BrowseBack, Me.OnBrowseBack()))
        ' These panels start collapsed whichever Init or SetProduit entry point is used next.
        Me.BorderRecuperation.Visibility = Windows.Visibility.Collapsed
        Me.BorderVerrou.Visibility = Windows.Visibility.Collapsed
        Me.BorderEnvoieProduit.Visibility = Windows.Visibility.Collapsed
        Me.BorderParametresMineraux.Visibility = Windows.Visibility.Collapsed
        Me.txtInconnu.Visibility = Windows.Visibility.Collapsed

        ' Ajout de toute initialisation.
    End Sub

    ''' <summary>
    ''' Méthode permettant à la page d'être initialisée pour un type d'utilisateur donné
    ''' </summary>
    ''' <param name="newLocation">newLocation : type d'utilisateur (location), région : code de la région, par défaut 0 correspondant aux produits nationnaux et mondiaux </param>
    ''' <remarks>Date de création : 02/02/2012, Date de dernière modification :22/11/2012</remarks>
    Public Sub SetProduit(ByVal newLocation As Declarations.Location,Optional ByVal region As Integer = 0, Optional ByVal obsolete As Boolean = False)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' The location must be stored first, because GererAffichageObsoletes and
        ' ChargerListeElement both read _ecranProduitEnCours.
        Me._ecranProduitEnCours = newLocation

        'Affectation du viewModel en fonction de l'utilisateur connectÃ© (en mÃ©morisant la liste des marques chargÃ©es dans la combobox)
        Select Case Me._ecranProduitEnCours
            ' There is no Case Else, so any other location keeps whatever ViewModel was already
            ' set.
            Case Declarations.Location.ELEVEUR
                Me.ViewModel = New ProduitViewModel()
            Case Declarations.Location.MONDIAL
                Me.ViewModel = New ProduitMondialViewModel()
            Case Declarations.Location.NATIONAL
                Me.ViewModel = New ProduitNationalViewModel()
            Case Declarations.Location.REGIONAL
                Me.ViewModel = New ProduitRegionalViewModel()
        End Select

        ' The obsolete checkbox is set before the lists are loaded and before
        ' GererAffichageObsoletes runs.
        If obsolete Then
            chkObsolete.IsChecked = True
        Else
            chkObsolete.IsChecked = False
        End If
        ' ChargerListeElement derives archives and minerals from the other options. The starting
        ' choice must therefore be made before the list is loaded.
        Me.optProduitsEnCours.IsChecked = True

        'Gestion de l'affichage des produits obsolÃ¨tes
        GererAffichageObsoletes()

        'rempli ciboks et liste
        Me.ChargerListeElement(region)
        Me.ChargerListeEleveur()
        Me.ChargerListeCategorie()
        Me.ChargerListeMarque()
        Me.ChargerListeIngestibilite()
        Me.ChargerListeTypeProduit()
        Me.ChargerListeGammesMineraux()
        Me.ChargerListeObjectifsMineraux()
        Me.ChargerListeTypesFourrages()

        ' The list view is set up before GererAffichage and the action buttons are refreshed for
        ' that state.
        Me.AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)

        Me.GererAffichage()
        Me.MiseAJourAffichageBoutonAction()
    End Sub

    ''' <summary>
    ''' Gestion de l'affichage des produits obsolÃ¨tes
    ''' </summary>
    ''' <remarks>Date de crÃ©ation : 22/08/2014 - DerniÃ¨re modification : 07/10/2014</remarks>
    Private Sub GererAffichageObsoletes()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'Gestion de l'affichage des produits obsolÃ¨tes
        If _ecranProduitEnCours = Declarations.Location.ELEVEUR Then
            stkObsolete.Visibility = Visibility.Visible

            ' The mineral options are only offered when mineral card optimisation is active.
            If ModuleRegionalViewModel.EstGestionMineralCarteOptimisationActive() Then
                optProduitsMatieresArchives.Visibility = Visibility.Visible
                optProduitsMatieres.Visibility = Visibility.Visible
            Else
                optProduitsMatieresArchives.Visibility = Visibility.Collapsed
                optProduitsMatieres.Visibility = Visibility.Collapsed
            End If

            optProduitsArchives.Visibility = Visibility.Visible

        ElseIf _ecranProduitEnCours = Declarations.Location.REGIONAL AndAlso ModuleRegionalViewModel.EstGestionMineralCarteOptimisationActive() Then
            stkObsolete.Visibility = Visibility.Visible
            optProduitsMatieresArchives.Visibility = Visibility.Collapsed
            optProduitsArchives.Visibility = Visibility.Collapsed
        Else
            stkObsolete.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' MÃ©thode permettant d'initialiser la page de produits depuis le calcul de ration
    ''' et d'arriver sur la page de modification du produit en cours.
    ''' </summary>
    ''' <param name="pageInit">pageInit : parent de ls page en cours (type non défini car les appels peuvent venir de parents différents)
    ''' <param name="produit">produit : produit pris en compte (élément ProduitCalcul permettant un affichage depuis le calcul de ration)
    ''' <remarks>Date de création : 03/02/2012, Date de dernière modification : 18/10/2013</remarks>
    Public Sub Init(ByVal pageInit As CalculRation, ByVal produit As ProduitCalcul, ByVal ration As Ration, Optional ByVal visu As Boolean = False)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Me.ParentPage = pageInit
        Me.rationEnCours = ration

        'Si le ProduitCalcul nous arrive vide : on sort directement de la page
        If IsNothing(produit) Then
            Me.BtnFermerClick(ucBandeauButtons.btnFermer, New RoutedEventArgs())
            Exit Sub
        End If

        'Charger les produits en cours ou obsolÃ¨te
        CType(ViewModel, ProduitViewModel).SetRationEnCours(ration)

        'Dans les produits en cours/obsolÃ¨te : est ce que le produit que je cherche est existant
        Me.lvProduit.SelectedItem = Me.lvProduit.ItemsSource.Cast(Of Object).Where(Function(prod) prod.Code_produit = produit.Code_produit And prod.Code_user = CODE_TECHNICIEN_BASE And prod.Code_region_user = CODE_REGION_BASE).SingleOrDefault()

        ' The search widens step by step, and the first list holding the product wins. That list
        ' stays in lvProduit.ItemsSource, so the page shows the list where the product was found.
        ' SingleOrDefault throws if more than one item matches the code, user and region.
        If IsNothing(Me.lvProduit.SelectedItem) Then
            'Charger la liste des produits archives.
            Me.lvProduit.ItemsSource = ViewModel.GetListeElements(False, True, False, False)

            'Regarder si un produit archivÃ© a pour code produit celui que je cherche
            Me.lvProduit.SelectedItem = Me.lvProduit.ItemsSource.Cast(Of Object).Where(Function(prod) prod.Code_produit = produit.Code_produit And prod.Code_user = CODE_TECHNICIEN_BASE And prod.Code_region_user = CODE_REGION_BASE).SingleOrDefault()

            If IsNothing(Me.lvProduit.SelectedItem) Then
                'Charger la liste des produits archives avec prise en compte des archives.
                Me.lvProduit.ItemsSource = ViewModel.GetListeElements(True, True, False, False)

                'Regarder si un produit archivÃ© a pour code produit celui que je cherche
                Me.lvProduit.SelectedItem = Me.lvProduit.ItemsSource.Cast(Of Object).Where(Function(prod) prod.Code_produit = produit.Code_produit And prod.Code_user = CODE_TECHNICIEN_BASE And prod.Code_region_user = CODE_REGION_BASE).SingleOrDefault()

                ' These later lists also take products that are not national, per the existing
                ' comments, so they are only tried once the narrower lists have failed.
                If IsNothing(Me.lvProduit.SelectedItem) Then
                    'Tous les produits (mÃªme non national)
                    Me.lvProduit.ItemsSource = ViewModel.GetListeElements(False, True, False, True)

                    'Regarder si un produit a pour code produit celui que je cherche
                    Me.lvProduit.SelectedItem = Me.lvProduit.ItemsSource.Cast(Of Object).Where(Function(prod) prod.Code_produit = produit.Code_produit And prod.Code_user = CODE_TECHNICIEN_BASE And prod.Code_region_user = CODE_REGION_BASE).SingleOrDefault()

                    If IsNothing(Me.lvProduit.SelectedItem) Then
                        'Tous les produits (mÃªme non national avec en prise en compte) Cas des produits importÃ©
                        Me.lvProduit.ItemsSource = ViewModel.GetListeElements(True, True, False, True)

                        'Regarder si un produit a pour code produit celui que je cherche
                        Me.lvProduit.SelectedItem = Me.lvProduit.ItemsSource.Cast(Of Object).Where(Function(prod) prod.Code_produit = produit.Code_produit And prod.Code_user = CODE_TECHNICIEN_BASE And prod.Code_region_user = CODE_REGION_BASE).SingleOrDefault()
                    End If
                End If
            End If
        End If

        'On remplit l'objet ProduitCalcul en fonction du produit selectionnÃ© dans la liste
        If IsNothing(produit.ProduitX) Then
            ' ProduitX is only read from the database when the caller did not supply it. The key
            ' is the product code with the base technician and base region, the same key used to
            ' search the lists.
            produit.ProduitX = db.Produit.Select(Function(prod) prod).Where(Function(prod) prod.Code_produit = produit.Code_produit And prod.Code_user = Declarations.CODE_TECHNICIEN_BASE And prod.Code_region_user = CODE_REGION_BASE).SingleOrDefault()
        End If

        'Test pour savoir si il ne faut pas prendre l'ingestibilite du produit brute plutot que celle calculee
        If Not IsNothing(lvProduit.SelectedItem) Then
            'Si le produit n'a pas d'ingestibilite dans le produitcalculinfo (na pas vu un calcul) et qu'il en a une dans le produit, affectation du produit 
            If IsNothing(produit.ProduitCalculInfoX.Code_ingestibilite) Then
                produit.ProduitCalculInfoX.Code_ingestibilite = produit.ProduitX.Code_ingestibilite
            End If

            'RÃ©cupÃ©ration de l'ingestibilitÃ©
            produit.ProduitCalculInfoX.IngestibiliteX = db.Ingestibilite.Select(Function(ing) ing).Where(Function(ing) ing.Code_ingestibilite = produit.ProduitCalculInfoX.Code_ingestibilite).SingleOrDefault()

            ' produitRationSource holds the object passed in by the ration calculation, and
            ' produitRation holds what Clone returns. The page keeps the two references apart.
            produitRationSource = produit
            produitRationSource.ProduitCalculInfoX.Code_ingestibilite = produit.ProduitCalculInfoX.Code_ingestibilite
            produitRation = CType(produit.Clone(), ProduitCalcul)
            ' Edit mode needs both visu False and a non-obsolete product. Otherwise only the sheet
            ' is shown. SelectedItem cannot be Nothing here because of the enclosing test.
            If visu = False And Not lvProduit.SelectedItem.Obsolete Then
                'Une fois les donnÃ©es chargÃ©es on passe directement en mode modification.
                BtnModifierClick(ucBandeauButtons.btnModifier, New RoutedEventArgs())
            Else
                BtnAfficherFicheClick(ucBandeauButtons.btnAfficherFiche, New RoutedEventArgs())
            End If
        End If
    End Sub

    ''' <summary>
    ''' Initialisation de la page de produit depuis les Ã©crans ParamÃ¨tres (Produits Nationaux,
    ''' Mondiaux, Ã©leveurs). Cette surcharge de la fonction d'initialisation prÃ©sÃ©lectionne
    ''' un produit dans la liste
    ''' </summary>
    ''' <param name="pageInit"></param>
    ''' <param name="produit"></param>
    ''' <remarks>Date de création : <date> - Dernière modification : 09/10/2013</remarks>
    Public Sub Init(ByVal pageInit As Object, ByVal produit As Object)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Me.ParentPage = pageInit
        Me.lvProduit.SelectedItem = produit

        ' The given object is first tried as the list item itself. Failing that, items are matched
        ' on the code field that belongs to the current screen level.
        If IsNothing(Me.lvProduit.SelectedItem) Then
            ' On sélectionne le produit par son code produit
            For Each item In Me.lvProduit.ItemsSource
                Select Case EcranProduitEnCours
                    Case Declarations.Location.ELEVEUR
                        If item.Code_produit = produit.Code_produit Then
                            Me.lvProduit.SelectedItem = item
                            Exit For
                        End If
                    Case Declarations.Location.REGIONAL
                        If item.Code_produit_regional = produit.Code_produit_regional Then
                            Me.lvProduit.SelectedItem = item
                            Exit For
                        End If
                    Case Declarations.Location.NATIONAL
                        If item.Code_produit_national = produit.Code_produit_national Then
                            Me.lvProduit.SelectedItem = item
                            Exit For
                        End If
                    Case Declarations.Location.MONDIAL
                        If item.Code_produit_mondial = produit.Code_produit_mondial Then
                            Me.lvProduit.SelectedItem = item
                            Exit For
                        End If
                End Select
            Next
        End If
        ' Only the farmer screen retries the search on the current and archive lists. On other
        ' screens a product not found by reference or by key ends here.
        If IsNothing(Me.lvProduit.SelectedItem) Then
            If EcranProduitEnCours = Declarations.Location.ELEVEUR Then
                'Afficher uniquement les produits en cours (et obsolètes récents remontés à la mise à jour)
                Me.lvProduit.ItemsSource = ViewModel.GetListeElements(False, True, False, False)
                Me.lvProduit.SelectedItem = Me.lvProduit.ItemsSource.Cast(Of Object).Where(Function(prod) prod.Code_produit = produit.Code_produit And prod.Code_user = CODE_TECHNICIEN_BASE And prod.Code_region_user = CODE_REGION_BASE).SingleOrDefault()
                If IsNothing(Me.lvProduit.SelectedItem) Then
                    'Afficher uniquement les produits en cours et archives (et obsolètes récents remontés à la mise à jour)
                    Me.lvProduit.ItemsSource = ViewModel.GetListeElements(True, True, False, False)
                    Me.lvProduit.SelectedItem = Me.lvProduit.ItemsSource.Cast(Of Object).Where(Function(prod) prod.Code_produit = produit.Code_produit And prod.Code_user = CODE_TECHNICIEN_BASE And prod.Code_region_user = CODE_REGION_BASE).SingleOrDefault()

                End If
            End If
            ' With no selection the method returns without changing mode, so the page stays on the
            ' list.
            If IsNothing(Me.lvProduit.SelectedItem) Then
                Return
            End If
        End If
        ' Modifiable starts False, so any location not listed below, an obsolete product or
        ' _visualisation always gives the read-only sheet. Farmer: the product must not be
        ' regional. Regional: regional manager only. National: national manager or administrator.
        ' Worldwide: administrator only.
        Dim Modifiable As Boolean = False
        'La possiblité de modifier un produit est conditionée au droit de l'utilisateur. Voici donc leur droit de modification.
        If Not _visualisation And Not Me.lvProduit.SelectedItem.Obsolete Then
            Select Case EcranProduitEnCours
                Case Declarations.Location.ELEVEUR
                    'Tout éleveur peut modifier ses propres produits.
                    If Not Me.lvProduit.SelectedItem.Regional Then
                        'Nous sommes sur l'écran des éleveurs ou le droit est acordé si le produit n'est pas régional
                        Modifiable = True
                    End If
                Case Declarations.Location.REGIONAL
                    'Seul un représentant régional peut modifier les produits régionaux. Cette modification se répercutera chez tous les éleveurs de la région en question.
                    If Declarations.EST_RESPONSABLE_REGION Then
                        Modifiable = True
                    End If
                Case Declarations.Location.NATIONAL
                    'Seul un représentant national et advisor peut modifier les produits nationaux. Cette modification se répercutera chez tous les éleveurs français.
                    If Declarations.EST_RESPONSABLE_NATION Or Declarations.ADMINISTRATEUR Then
                        Modifiable = True
                    End If
                Case Declarations.Location.MONDIAL
                    'Seul un représentant advisor peut modifier les produits mondiaux. Cette modification 
                    'se répercutera chez tous les éleveurs français et étrangers.
                    If Declarations.ADMINISTRATEUR Then
                        Modifiable = True
                    End If
            End Select
        End If


        If Modifiable Then
            Me.BtnModifierClick(ucBandeauButtons.btnModifier, New RoutedEventArgs())
        Else
            Me.BtnAfficherFicheClick(ucBandeauButtons.btnAfficherFiche, New RoutedEventArgs())
        End If
    End Sub

    ''' <summary>
    ''' This overload opens the page directly on adding a new product. The same applies to the
    ''' ListeProduitsEleveur and ListeProduitsJalvelio overloads.
    ''' </summary>
    Public Sub Init(ByVal pageInit As CalculRation)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Me.ParentPage = pageInit

        ' Lancement de lâ€™ajout dâ€™un nouveau produit.
        Me.BtnAjouterClick(ucBandeauButtons.btnModifier, New RoutedEventArgs())
    End Sub

    ''' <summary>
    ''' CatInconnu has to be set before SetProduit, because ChargerListeElement reads it to pass
    ''' True as the third list argument. The search box and obsolete options are hidden after
    ''' SetProduit, because GererAffichageObsoletes inside it makes stkObsolete visible again on the
    ''' farmer screen.
    ''' </summary>
    Public Sub InitCatInconnu()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        CatInconnu = True
        Me.txtInconnu.Visibility = Visibility.Visible
        Me.SetProduit(Declarations.Location.ELEVEUR)
        Me.txtRecherche.Visibility = Visibility.Collapsed
        Me.stkObsolete.Visibility = Visibility.Collapsed
    End Sub

    Public Sub Init(ByVal pageInit As ListeProduitsEleveur)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Me.ParentPage = pageInit

        ' Lancement de lâ€™ajout dâ€™un nouveau produit.
        Me.BtnAjouterClick(ucBandeauButtons.btnModifier, New RoutedEventArgs())
    End Sub

    Public Sub Init(ByVal pageInit As ListeProduitsJalvelio)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Me.ParentPage = pageInit

        ' Lancement de lâ€™ajout dâ€™un nouveau produit.
        Me.BtnAjouterClick(ucBandeauButtons.btnModifier, New RoutedEventArgs())
    End Sub

    ''' <summary>
    ''' produitsSansNutriments must be True before ChargerListeElement, so the list comes from
    ''' ChargerListeElementNutrimentsImpose.
    ''' </summary>
    Public Sub Init(ByVal pageInit As WindowVide)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Me.ParentPage = pageInit
        produitsSansNutriments = True

        stkObsolete.Visibility = Visibility.Collapsed
        Me.ChargerListeElement()
        Me.MiseAJourAffichageBoutonAction()
    End Sub

    ''' <summary>
    ''' Masque les boutons permettant d'ajouter des données
    ''' </summary>
    ''' <remarks>Date de création : 26/03/2015 – Dernière modification : 26/03/2015</remarks>
    Private Sub CacherBoutonsAjouter()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' During startup both add buttons are hidden. Otherwise the category button is only made
        ' visible for administrators, and is never collapsed in this branch.
        If Declarations.DEMARRAGE_EN_COURS Then
            btnAjouterCategorie.Visibility = Visibility.Collapsed
            btnAjouterEleveur.Visibility = Visibility.Collapsed
        Else
            If Declarations.ADMINISTRATEUR Then
                btnAjouterCategorie.Visibility = Visibility.Visible
            End If
            btnAjouterEleveur.Visibility = Visibility.Visible
        End If

        'Masquer les boutons permettant d'ajouter des donnÃ©es dans Jalvelio
        If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
            btnAjouterEleveur.Visibility = Visibility.Collapsed
            btnAjouterCategorie.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Méthode permettant de charger la liste des produits connus par la société
    ''' </summary>
    ''' <param name="codeRegion">codeRegion : code de la région à charger (par défaut, toutes les régions)</param>
    ''' <remarks> Date de création : 02/02/2012 - Dernière modification : 05/09/2014
    ''' </remarks>
    Public Sub ChargerListeElement(Optional ByVal codeRegion As Integer = 0, Optional ByVal toutesLesMarques As Boolean = False)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' In this mode codeRegion is ignored and only toutesLesMarques is passed on.
        If produitsSansNutriments Then
            ChargerListeElementNutrimentsImpose(toutesLesMarques)
        Else
            Try
                Dim afficherObsoletes As Boolean = False
                Dim afficherMineraux As Boolean = False
                'Si l'affichage exclusif des obsolÃ¨tes est demandÃ© on renseigne la variable correspondante Ã  vrai
                If optProduitsArchives.IsChecked Or optProduitsMatieresArchives.IsChecked Then
                    afficherObsoletes = True
                End If
                If optProduitsMatieres.IsChecked Or optProduitsMatieresArchives.IsChecked Then
                    afficherMineraux = True
                End If

                'RemplissagedeiteraSource
                Me.lvProduit.ItemsSource = Nothing
                ' The regional list takes codeRegion as its second argument, where the other
                ' screens pass toutesLesMarques. A codeRegion of 0 means all regions, per the
                ' method's doc comment.
                If _ecranProduitEnCours = Declarations.Location.REGIONAL Then
                    'Si c'est un menu rÃ©gional tout le monde peut accÃ©der aux produits non obsolÃ¨tes (y compris ceux crÃ©Ã©s par des clients)
                    Me.lvProduit.ItemsSource = ViewModel.GetListeElements(afficherObsoletes, codeRegion, toutesLesMarques,afficherMineraux)
                Else
                    ' In case of the Category UNKNOWN
                    If CatInconnu Then

                        Me.lvProduit.ItemsSource = ViewModel.GetListeElements(afficherObsoletes, toutesLesMarques, True,afficherMineraux)
                    Else
                        Me.lvProduit.ItemsSource = ViewModel.GetListeElements(afficherObsoletes, toutesLesMarques, False,afficherMineraux)
                    End If

                End If
            Catch ex As Exception
                ' Errors are only logged. Because ItemsSource was cleared just before, a failed
                ' load leaves the list empty.
                Logger.ErrorMessage(Ex,System.Reflection.MethodBase.GetCurrentMethod())
            End Try
        End If
    End Sub
#End Region

End Class
