' Backs a product list screen. Four mutually exclusive list flags (current products, archived
' products, minerals, archived minerals) decide which list ProduitModel returns through
' ChargerListeElements. Display flags and headers are derived once from the model's options and
' the application context. Typing search text selects the first product whose name starts with it.
' Clicks on the ProduitBoutonsViewModel buttons are either handled through ProduitController
' (delete, Excel) or relayed as this class's own events. Both constructors build the model, set
' the flags, compute the display state and then load the list, in that order.
Imports LansaTro.Produits.Model
Imports LansaTro.Produits.Repository
Imports LansaTro.Services.Messenger

Namespace Produits.ViewModel
Public Class ListeProduitsViewModel
    Inherits MyBaseViewModel

#Region "Variables"
    ''' <summary>
    ''' Repository passed to the model, the controller and the product card services, and copied
    ''' into the parameters built by RenvoieParamsARevenir.
    ''' </summary>
    Private _repository As IProduitRepository
    ''' <summary>
    ''' Created in the constructor from the repository and a location; it supplies the location, the
    ''' display options and the list itself through GetListeElements.
    ''' </summary>
    Private WithEvents _model As ProduitModel ' WithEvents donne accès au nom de l'objet dans l'éditeur du code
    ''' <summary>
    ''' Derived flag written only by ChargerListeElements: True when either archived list (products
    ''' or minerals) is selected.
    ''' </summary>
    Private _archive As Boolean
    ''' <summary>
    ''' Derived flag written only by ChargerListeElements: True when a mineral list, current or
    ''' archived, is selected.
    ''' </summary>
    Private _mineral As Boolean
    ''' <summary>
    ''' Read only by RenvoieParamsARevenir; the model receives its own copy of this option at
    ''' construction.
    ''' </summary>
    Private _produitsSansNutriments As Boolean
    ''' <summary>
    ''' Besides being passed on in the parameters, it hides the product choice in
    ''' GererAffichageObsoletes and is exposed through EstCatégorieInconnue.
    ''' </summary>
    Private _categorieInconnu As Boolean
    ''' <summary>
    ''' Set for the duration of ExtraireProduitVersExcel, so a further Excel request that arrives
    ''' while an extraction is running is ignored.
    ''' </summary>
    Private _extractionEnCours As Boolean = False
    ''' <summary>
    ''' The first constructor falls back to a new MessengerApplication when none is given; the
    ''' second takes whatever the parameters hold, with no fallback.
    ''' </summary>
    Private _messenger As IMessenger
    ''' <summary>
    ''' Declared WithEvents so Controller_AfficheVerrou receives its AfficheVerrou event; it also
    ''' performs deletion and Excel extraction for the chosen product.
    ''' </summary>
    Private WithEvents produitController As ProduitController
#End Region

#Region "Propriétés Events"
    ''' <summary>
    ''' Raised only by ChercherProduit after a prefix match, not when ProduitChoisi is set by other
    ''' means.
    ''' </summary>
    Public Event ProduitChoisiChanged(produtiChoisi As ProduitSnapshot, e As System.Windows.RoutedEventArgs)
    ''' <summary>
    ''' These events carry no logic of their own; each relays a button click so the hosting view
    ''' decides how to open, add, close, export or display.
    ''' </summary>
    Public Event OuvrirProduitCalled()
    Public Event AjouterProduitCalled()
    Public Event FermerCalled()
    Public Event ExporterCalled()
    ''' <summary>
    ''' The flag is True when raised from BtnEuroClick and False when raised from
    ''' BtnAfficherListeClick.
    ''' </summary>
    Public Event AfficherListeCalled(ByVal euro As Boolean)
    Public Event LibraCalled()
#End Region

    ''' <summary>
    ''' Declared WithEvents so the handlers in the buttons region receive its clicks; assigning a
    ''' new instance through the property moves those Handles bindings to the new object.
    ''' </summary>
    Private WithEvents _boutonsViewModel As New ProduitBoutonsViewModel
    Public Property BoutonsViewModel As ProduitBoutonsViewModel
        Get
            Return _boutonsViewModel
        End Get
        Set(value As ProduitBoutonsViewModel)
            _boutonsViewModel = value
            OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod())
        End Set
    End Property

    ''' <summary>
    ''' Starts as an empty VerrouxProduitsVM in both constructors and is replaced by one for a
    ''' specific product code when the controller raises AfficheVerrou.
    ''' </summary>
    Private _verrouxViewModel As VerrouxProduitsVM
    Public Property VerrouxViewModel As VerrouxProduitsVM
        Get
            Return _verrouxViewModel
        End Get
        Set(value As VerrouxProduitsVM)
            _verrouxViewModel = value
            OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod())
        End Set
    End Property

    ''' <summary>
    ''' Uses the repository's own Location and opens on the current products list, because _produits
    ''' starts True and the other list flags start False.
    ''' </summary>
    Public Sub New(ByVal repository As IProduitRepository,
                   Optional messenger As IMessenger = Nothing,
                    Optional sansNutriments As Boolean = False,
                    Optional categorieInconnu As Boolean = False)
        _repository = repository
        If IsNothing(messenger) Then
            _messenger = New MessengerApplication
        Else
            _messenger = messenger
        End If

        ' The model has to exist before GererAffichageObsoletes, Titre and ChargerListeElements
        ' run, since all of them read it.
        _model = New ProduitModel(_repository, _repository.Location, sansNutriments, categorieInconnu)
        _produitsSansNutriments = sansNutriments
        _categorieInconnu = categorieInconnu

        _verrouxViewModel = New VerrouxProduitsVM

        produitController = New ProduitController(repository, messenger, Nothing)

        ' Display flags and headers are computed and the buttons refreshed before the first load;
        ' ChargerListeElements reads only the list flags.
        GererAffichageObsoletes()

        ChargerListeElements()
    End Sub

    ''' <summary>
    ''' Rebuilds the screen from a ListeProduitsParams, the same type RenvoieParamsARevenir
    ''' produces. The location comes from the parameters rather than the repository, and the four
    ''' list flags are written straight into their fields, bypassing the setters, so no exclusivity
    ''' resets or intermediate loads happen before ChargerListeElements runs at the end.
    ''' </summary>
    Public Sub New(ByVal propriétés As ListeProduitsParams)
        _repository = propriétés.Repository
        _messenger = propriétés.Messenger
        _model = New ProduitModel(_repository, propriétés.Location, propriétés.ProduitsSansNutriments, propriétés.CategorieInconnu)
        _produitsSansNutriments = propriétés.ProduitsSansNutriments
        _categorieInconnu = propriétés.CategorieInconnu
        _produits = propriétés.Produits
        _produitsArchives = propriétés.ProduitsArchives
        _mineraux = propriétés.Mineraux
        _minerauxArchives = propriétés.MinerauxArchives

        _verrouxViewModel = New VerrouxProduitsVM

        produitController = New ProduitController(propriétés.Repository, propriétés.Messenger, Nothing)

        GererAffichageObsoletes()

        ChargerListeElements()
    End Sub

    Public ReadOnly Property EstCatégorieInconnue As Boolean
        Get
            Return _categorieInconnu
        End Get
    End Property

    ''' <summary>
    ''' Picked from the model's location; for example REGIONAL yields the translated "Gestion des
    ''' produits clients", and any location not listed falls through to the generic title.
    ''' </summary>
    Public ReadOnly Property Titre As String
        Get
            Select Case _model.Location
                Case EnumsApplication.Location.ELEVEUR
                    Return GestionTraduction.Traduire("Gestion des produits éleveur", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant)
                Case EnumsApplication.Location.REGIONAL
                    Return GestionTraduction.Traduire("Gestion des produits clients", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant)
                Case EnumsApplication.Location.NATIONAL
                    Return GestionTraduction.Traduire("Gestion des produits nationaux", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant)
                Case EnumsApplication.Location.MONDIAL
                    Return GestionTraduction.Traduire("Gestion des produits mondiaux", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant)
                Case Else
                    Return GestionTraduction.Traduire("Gestion des produits", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant)
            End Select
        End Get
    End Property

    Public ReadOnly Property [Location] As EnumsApplication.Location
        Get
            Return _model.Location
        End Get
    End Property

    Private _AfficheEnvoieProduit As Boolean = False
    Public Property AfficheEnvoieProduit As Boolean
        Get
            Return _AfficheEnvoieProduit
        End Get
        Set(value As Boolean)
            _AfficheEnvoieProduit = value
            OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod())
        End Set
    End Property

    ''' <summary>
    ''' Replaced as a whole on each ChargerListeElements, which raises the change notification;
    ''' ChercherProduit walks it in order.
    ''' </summary>
    Private _listeProduits As List(Of ProduitSnapshot)
    Public Property ListeProduits As List(Of ProduitSnapshot)
        Get
            Return _listeProduits
        End Get
        Set(value As List(Of ProduitSnapshot))
            _listeProduits = value
            OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod())
        End Set
    End Property

    Private _produitChoisi As ProduitSnapshot
    ''' <summary>
    ''' Setting the selection also refreshes the buttons through MiseAJourAffichageBouton, so
    ''' actions that need a product follow it; ProduitChoisiChanged is not raised here.
    ''' </summary>
    Public Property ProduitChoisi As ProduitSnapshot
        Get
            Return _produitChoisi
        End Get
        Set(value As ProduitSnapshot)
            _produitChoisi = value
            OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod())
            MiseAJourAffichageBouton()
        End Set
    End Property

    ''' <summary>
    ''' This and the header and visibility fields below are written only by GererAffichageObsoletes,
    ''' which runs only from the constructors. Their read-only properties raise no notification, so
    ''' the values are fixed for the life of the instance.
    ''' </summary>
    Private _EnteteProduits As String
    Public ReadOnly Property EnteteProduits As String
        Get
            Return _EnteteProduits
        End Get
    End Property

    Private _EnteteProduitsArchives As String
    Public ReadOnly Property EnteteProduitsArchives As String
        Get
            Return _EnteteProduitsArchives
        End Get
    End Property

    Private _EnteteMineraux As String
    Public ReadOnly Property EnteteMineraux As String
        Get
            Return _EnteteMineraux
        End Get
    End Property

    Private _EnteteMinerauxArchives As String
    Public ReadOnly Property EnteteMinerauxArchives As String
        Get
            Return _EnteteMinerauxArchives
        End Get
    End Property

    Private _AfficheProduitsArchives As Boolean
    Public ReadOnly Property AfficheProduitsArchives As Boolean
        Get
            Return _AfficheProduitsArchives
        End Get
    End Property

    Private _AfficheMineraux As Boolean
    Public ReadOnly Property AfficheMineraux As Boolean
        Get
            Return _AfficheMineraux
        End Get
    End Property

    Private _AfficheMinerauxArchives As Boolean
    Public ReadOnly Property AfficheMinerauxArchives As Boolean
        Get
            Return _AfficheMinerauxArchives
        End Get
    End Property

    Private _AfficheChoixProduits As Boolean
    Public ReadOnly Property AfficheChoixProduits As Boolean
        Get
            Return _AfficheChoixProduits
        End Get
    End Property

    Private _AfficheAvertissementInconnu As Boolean
    Public ReadOnly Property AfficheAvertissementInconnu As Boolean
        Get
            Return _AfficheAvertissementInconnu
        End Get
    End Property

    ''' <summary>
    ''' The four list flags behave as a radio group. Setting one to True clears the other three
    ''' through their fields, without notifications for them, and then reloads through
    ''' MettreAJoursParamBoutons. Setting one to False only stores and notifies without reloading,
    ''' so all four can be False; the next load then fetches the non-archived, non-mineral list.
    ''' </summary>
    Private _mineraux As Boolean

    Public Property Mineraux As Boolean
        Get
            Return _mineraux
        End Get
        Set(value As Boolean)
            If Not IsEquals(_mineraux, value) Then
                _mineraux = value
                ' Example: with Produits True, setting Mineraux True clears _produits, sets
                ' Obsolete to False, and loads with _mineral True and _archive False.
                If _mineraux Then
                    _produits = False
                    _minerauxArchives = False
                    _produitsArchives = False
                    MettreAJoursParamBoutons()
                End If
                OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod())
            End If
        End Set
    End Property

    ''' <summary>
    ''' Initialised True so the first constructor opens on current products; the second constructor
    ''' overwrites it from the parameters.
    ''' </summary>
    Private _produits As Boolean = True
    Public Property Produits As Boolean
        Get
            Return _produits
        End Get
        Set(value As Boolean)
            If Not IsEquals(_produits, value) Then
                _produits = value
                If _produits Then
                    _mineraux = False
                    _minerauxArchives = False
                    _produitsArchives = False
                    MettreAJoursParamBoutons()
                End If
                OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod())
            End If
        End Set
    End Property

    Private _minerauxArchives As Boolean
    Public Property MinerauxArchives As Boolean
        Get
            Return _minerauxArchives
        End Get
        Set(value As Boolean)
            If Not IsEquals(_minerauxArchives, value) Then
                _minerauxArchives = value
                If _minerauxArchives Then
                    _mineraux = False
                    _produits = False
                    _produitsArchives = False
                    MettreAJoursParamBoutons()
                End If
                OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod())
            End If
        End Set
    End Property

    Private _produitsArchives As Boolean
    Public Property ProduitsArchives As Boolean
        Get
            Return _produitsArchives
        End Get
        Set(value As Boolean)
            If Not IsEquals(_produitsArchives, value) Then
                _produitsArchives = value
                ' Example: ProduitsArchives True sets Obsolete to True and loads
                ' GetListeElements(True, False, False, False, False).
                If _produitsArchives Then
                    _mineraux = False
                    _minerauxArchives = False
                    _produits = False
                    MettreAJoursParamBoutons()
                End If
                OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod())
            End If
        End Set
    End Property

    Private _textRecherche As String

    ''' <summary>
    ''' A search runs only when the text changes; clearing it to an empty string runs
    ''' ChercherProduit, which then leaves the current selection as it is.
    ''' </summary>
    Public Property TextRecherche As String
        Get
            Return _textRecherche
        End Get
        Set(value As String)
            If Not IsEquals(_textRecherche, value) Then
                _textRecherche = value
                ChercherProduit()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Case-insensitive prefix match using invariant lower-casing, where the first match in list
    ''' order wins. For example, "ca" against a list holding "Carbonate" and then "Calcium" selects
    ''' "Carbonate". When nothing matches, the selection and events are left untouched.
    ''' </summary>
    Private Sub ChercherProduit()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If _textRecherche <> "" Then
            Dim sRecherche As String = _textRecherche.ToLowerInvariant
            'rechercher le premier produit dont le nom commence par le texte entré et le choisir
            For Each produit In ListeProduits
                If produit.Nom.ToLowerInvariant.StartsWith(sRecherche) Then
                    ProduitChoisi = produit
                    ' Raised after ProduitChoisi is assigned so listeners read the new selection;
                    ' the setter has already refreshed the buttons.
                    RaiseEvent ProduitChoisiChanged(ProduitChoisi, New System.Windows.RoutedEventArgs)
                    Exit For
                End If
            Next produit
        End If
    End Sub

    ''' <summary>
    ''' Called only from a list-flag setter when its flag turns True, after the other three flags
    ''' have been cleared.
    ''' </summary>
    Private Sub MettreAJoursParamBoutons()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Set from the new list's flags, as ChargerListeElements has not yet recomputed _archive.
        BoutonsViewModel.Obsolete = _produitsArchives Or _minerauxArchives
        ChargerListeElements()
    End Sub

    ''' <summary>
    ''' Archived-minerals visibility is first copied from AfficheProduitsObsoletes and then forced
    ''' to False by three of the later branches: no mineral options, Icownic without carte
    ''' optimisation, or non-Icownic. It can therefore stay True only for Icownic with that
    ''' optimisation active. Example: obsoletes shown, mineral options on, not Icownic gives
    ''' archived products visible and archived minerals hidden.
    ''' </summary>
    Private Sub GererAffichageObsoletes()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' In unknown-category mode the product choice stays hidden even when the model allows it.
        If (_model.AfficheChoixProduits()) And (Not _categorieInconnu) Then
            _AfficheChoixProduits = True
        Else
            _AfficheChoixProduits = False
        End If

        If _model.AfficheProduitsObsoletes Then
            _AfficheProduitsArchives = True
            _AfficheMinerauxArchives = True
        Else
            _AfficheProduitsArchives = False
            _AfficheMinerauxArchives = False
        End If

        _EnteteProduits = GestionTraduction.Traduire("Produits en cours", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant)
        _EnteteProduitsArchives = GestionTraduction.Traduire("Produits archivés", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant)
        If _model.AfficherOptionsMineraux Then
            _AfficheMineraux = True
            ' Under Icownic with carte optimisation, the headers also depend on location: ELEVEUR
            ' gets "Minéraux à la carte", any other location gets "Produits pour Minéral à la
            ' carte".
            If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
                'Sandi Icownic
                If ModuleRegionalViewModel.EstGestionMineralCarteOptimisationActive Then
                    'Minéraux à la carte
                    If _model.Location = EnumsApplication.Location.ELEVEUR Then
                        _EnteteMineraux = GestionTraduction.TraduireIcownic("Minéraux à la carte")
                        _EnteteMinerauxArchives = GestionTraduction.TraduireIcownic("Minéraux à la carte archivés")
                    Else
                        _EnteteMineraux = GestionTraduction.TraduireIcownic("Produits pour Minéral à la carte")
                        _EnteteMinerauxArchives = GestionTraduction.TraduireIcownic("Produits pour Minéral à la carte archivés")
                    End If
                Else
                    'Minéraux via les options
                    _EnteteMineraux = GestionTraduction.TraduireIcownic("Minéraux via options")
                    _EnteteMinerauxArchives = GestionTraduction.TraduireIcownic("Minéraux via options archivés")
                    _AfficheMinerauxArchives = False
                End If
            Else
                'Sandi Evremex
                _EnteteMineraux = GestionTraduction.TraduireSandifeed("Minéraux Evremex")
                _EnteteMinerauxArchives = GestionTraduction.TraduireSandifeed("Minéraux Evremex archivés")
                _AfficheMinerauxArchives = False
            End If
        Else
            ' Without mineral options both mineral tabs are hidden and the mineral header fields
            ' are left unset.
            _AfficheMinerauxArchives = False
            _AfficheMineraux = False
        End If

        ' At construction no product is chosen yet, so the buttons reflect the location with an
        ' empty selection.
        MiseAJourAffichageBouton()
    End Sub

    ''' <summary>
    ''' The screen state and card state passed here are the same on every call; only the selection
    ''' and location vary.
    ''' </summary>
    Private Sub MiseAJourAffichageBouton()
        BoutonsViewModel.MiseAJourAffichageBouton(EnumsApplication.EtatEcran.CONSULTATION_LISTE, _produitChoisi, _model.Location, EnumsApplication.EtatFiche.Visualiser)
    End Sub

    ''' <summary>
    ''' Public so callers can force a reload. Mapping: Produits gives (archive False, mineral
    ''' False), ProduitsArchives gives archive True, Mineraux gives mineral True, MinerauxArchives
    ''' gives both True. The second and fourth arguments are False on every call from here. The
    ''' selection is not cleared, so ProduitChoisi may refer to a snapshot absent from the new list.
    ''' </summary>
    Public Sub ChargerListeElements()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If _produitsArchives Or _minerauxArchives Then
            _archive = True
        Else
            _archive = False
        End If
        If _mineraux Or _minerauxArchives Then
            _mineral = True
        Else
            _mineral = False
        End If
        Dim sandiEvremex As Boolean = False
        ' The Evremex flag is sent only for a mineral list whose model reports minerals à la
        ' carte. For an ordinary product list it stays False.
        If _mineral AndAlso _model.IsMineralALaCarte Then
            sandiEvremex = True
        End If
        ' Assigning through the property raises the change notification so the view rebinds to the
        ' new list.
        ListeProduits = _model.GetListeElements(_archive, False, _mineral, False, sandiEvremex)
    End Sub

    ''' <summary>
    ''' Printing uses the model's location and goes through a new ImpressionProduits on each call.
    ''' </summary>
    Friend Sub ImprimerListeProduits()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim impression As New ImpressionProduits
        impression.ImprimerListeProduits(_model.Location, New List(Of ProduitMetier))
    End Sub

    ''' <summary>
    ''' Returns True exactly when a product is chosen; it gates the open event in the
    ''' Modifier/AfficherFiche handler.
    ''' </summary>
    Friend Function EstOuvertureProduitPossible() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If IsNothing(_produitChoisi) Then
            Return False
        Else
            Return True
        End If
    End Function

    Friend Sub ExtraireProduitVersExcel()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If Not _extractionEnCours Then
            _extractionEnCours = True
            produitController.ExtraireProduitVersExcel(_produitChoisi)
            _extractionEnCours = False
        End If
    End Sub

    ''' <summary>
    ''' Both card factories receive the current list state, in the type the second constructor
    ''' takes, together with the repository; modification also receives the chosen product.
    ''' </summary>
    Friend Function AjouterProduit() As FicheProduitViewModel
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Return ProduitService.RenvoieVMCreation(RenvoieParamsARevenir, _repository)
    End Function

    Friend Function ModifierProduit() As FicheProduitViewModel
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Return ProduitService.RenvoieVMModification(RenvoieParamsARevenir, _repository, _produitChoisi)
    End Function

    ''' <summary>
    ''' Captures the location, all four list flags and both options; the argument order must match
    ''' the ListeProduitsParams constructor.
    ''' </summary>
    Private Function RenvoieParamsARevenir() As ListeProduitsParams
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Return New ListeProduitsParams(_repository, _messenger, _model.Location, _produits, _produitsArchives, _mineraux, _minerauxArchives, _produitsSansNutriments, _categorieInconnu)
    End Function

#Region "Traitement Evènements boutons"
    ''' <summary>
    ''' Deletes only when a product is chosen, and reloads only when the controller reports success;
    ''' otherwise the list is left as it is.
    ''' </summary>
    Private Sub BoutonsViewModel_BtnSupprimerClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles _boutonsViewModel.BtnSupprimerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If Not IsNothing(_produitChoisi) AndAlso produitController.SupprimerProduit(_produitChoisi) Then
            ChargerListeElements()
        End If
    End Sub

    ''' <summary>
    ''' Each lock notification replaces the previous lock view model with one for the product's code
    ''' and shows it through Afficher.
    ''' </summary>
    Private Sub Controller_AfficheVerrou(produit As ProduitSnapshot) Handles produitController.AfficheVerrou
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        VerrouxViewModel = New VerrouxProduitsVM(produit.CodeProduit)
        VerrouxViewModel.Afficher()
        OnPropertyChanged("VerrouxViewModel")
    End Sub

    Private Sub BoutonsViewModelBtnExcelClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles _boutonsViewModel.BtnExcelClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ExtraireProduitVersExcel()
    End Sub

    Private Sub BoutonsViewModelBtnImprimerClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles _boutonsViewModel.BtnImprimerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ImprimerListeProduits()
    End Sub

    ''' <summary>
    ''' Handles both the Modifier and AfficherFiche clicks; with no selection, nothing is raised.
    ''' </summary>
    Private Sub BoutonsViewModelBtnModifierClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles _boutonsViewModel.BtnModifierClick, _boutonsViewModel.BtnAfficherFicheClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If EstOuvertureProduitPossible() Then
            RaiseEvent OuvrirProduitCalled()
        End If
    End Sub

    Private Sub BoutonsViewModelBtnAjouterProduitClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles _boutonsViewModel.BtnAjouterProduitClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        RaiseEvent AjouterProduitCalled()
    End Sub

    Private Sub BoutonsViewModelBtnExportClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles _boutonsViewModel.BtnExportClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        RaiseEvent ExporterCalled()
    End Sub

    Private Sub BoutonsViewModelBtnEuroClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles _boutonsViewModel.BtnEuroClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        RaiseEvent AfficherListeCalled(True)
    End Sub

    Private Sub BoutonsViewModelBtnAfficherListeClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles _boutonsViewModel.BtnAfficherListeClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        RaiseEvent AfficherListeCalled(False)
    End Sub

    Private Sub BoutonsViewModelBtnFermerClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles _boutonsViewModel.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        RaiseEvent FermerCalled()
    End Sub

    Private Sub ButonsViewModelBtnLibraClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles _boutonsViewModel.BtnLibraClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        RaiseEvent LibraCalled()
    End Sub
#End Region


End Class

End Namespace
