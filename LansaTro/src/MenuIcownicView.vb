' Provides a single shared view model for the Icownic menu, created lazily on first access to
' Instance. The main bars for the farmer, product, ration and Evremex sections each have a
' matching mini bar. Each Activer method first hides every main bar with CacherToutMain. It then
' shows its own main bar and calls AfficherToutSous to show every mini bar. Finally it collapses
' its own mini bar, so the active section is shown in full and the other sections appear only as
' mini bars. Most sections then rebuild EcranParametrageModele.ListeMenus and record the section
' in MenuEtat, which BtnFermerClick later reads. Visibility setters raise OnPropertyChanged so
' bound controls refresh. InitModules separately sets the four button-group visibilities from the
' active modules.
Imports System.Linq.Expressions
Imports System.Threading

    ''' <summary>
    ''' MenuIcownicView est un singleton qui agit comme un viewmodel: gère les différentes visibilités des écrans 
    ''' en fonction du mode d'affichage du menu.
    ''' </summary>
    ''' <remarks></remarks>
Public NotInheritable Class MenuIcownicView
    Inherits BaseModeleParametrage

    ''' <summary>
    ''' ExecutionAndPublication lets only one instance be constructed, even when several threads
    ''' read Instance for the first time at once. Construction waits until that first read.
    ''' </summary>
    Private Shared ReadOnly _instance As New System.Lazy(Of MenuIcownicView)(Function() _
          New MenuIcownicView(), System.Threading.LazyThreadSafetyMode.ExecutionAndPublication)

    Public Shared ReadOnly Property Instance() As MenuIcownicView
        Get
            Return _instance.Value
        End Get
    End Property

#Region "Propriétés"


#Region "Propriétés Menu Principal"

    ''' <summary>
    ''' The setter changes MenuView only when the current branding is Icownic. Then True collapses
    ''' the whole menu and False shows it again. Under any other branding the value is only stored.
    ''' No change notification is raised for CalculLance itself.
    ''' </summary>
    Private _calculLance As Boolean = False

    Public Property CalculLance() As Boolean
        Get
            Return _calculLance
        End Get
        Set(ByVal value As Boolean)
            _calculLance = value
            If GestionInterfaces.ApplicationJalveLio.Icownic Then
                If CalculLance Then
                    MenuView = Windows.Visibility.Collapsed
                Else
                    MenuView = Windows.Visibility.Visible
                End If
            End If

        End Set
    End Property

    'Etat du menu
    Private _menuEtat As MenuEtat
    ''' <summary>
    ''' Raises no change notification. It only records which Activer method ran last, for
    ''' BtnFermerClick to branch on.
    ''' </summary>
    Public Property MenuEtat() As MenuEtat
        Get
            Return _menuEtat
        End Get
        Set(ByVal value As MenuEtat)
            _menuEtat = value
        End Set
    End Property

    'Visibilité global du menu
    Private _menuView As Windows.Visibility = Windows.Visibility.Collapsed
    ''' <summary>
    ''' Starts Collapsed, so the menu stays hidden until something sets it Visible, for example
    ''' CalculLance being set to False under Icownic.
    ''' </summary>
    Public Property MenuView() As Windows.Visibility
        Get
            Return _menuView
        End Get
        Set(ByVal value As Windows.Visibility)
            _menuView = value
            OnPropertyChanged("MenuView")
        End Set
    End Property


#Region "Paramètres et visibilité des groupes de boutons du menu"

    ''' <summary>
    ''' The four group visibility fields have no initializer, so they start as Visible, the zero
    ''' value of the Visibility enum. They keep that value until InitModules runs with a database
    ''' and PARAM_APPLI present.
    ''' </summary>
    Private _gestionProduitVisibility As Windows.Visibility
    Public Property GestionProduitVisibility() As Windows.Visibility
        Get
            Return _gestionProduitVisibility
        End Get
        Set(ByVal value As Windows.Visibility)
            _gestionProduitVisibility = value
            OnPropertyChanged("GestionProduitVisibility")
        End Set
    End Property


    Private _gestionRationVisibility As Windows.Visibility
    Public Property GestionRationVisibility() As Windows.Visibility
        Get
            Return _gestionRationVisibility
        End Get
        Set(ByVal value As Windows.Visibility)
            _gestionRationVisibility = value
            OnPropertyChanged("GestionRationVisibility")
        End Set
    End Property

    Private _gestionEleveurVisibility As Windows.Visibility
    Public Property GestionEleveurVisibility() As Windows.Visibility
        Get
            Return _gestionEleveurVisibility
        End Get
        Set(ByVal value As Windows.Visibility)
            _gestionEleveurVisibility = value
            OnPropertyChanged("GestionEleveurVisibility")
        End Set
    End Property


    Private _gestionCrystalVisibility As Windows.Visibility
    Public Property GestionCrystalVisibility() As Windows.Visibility
        Get
            Return _gestionCrystalVisibility
        End Get
        Set(ByVal value As Windows.Visibility)
            _gestionCrystalVisibility = value
            OnPropertyChanged("GestionCrystalVisibility")
        End Set
    End Property

#End Region

#End Region

#Region "MVVM"

    ''' <summary>
    ''' Created along with the singleton. The setter replaces the whole object and notifies
    ''' bindings. The Activer methods only replace its ListeMenus.
    ''' </summary>
    Private WithEvents _EcranParametrageModele As New EcranParametrageModele

    'Visibilité Principale de l'écran Menu
    Public Property EcranParametrageModele() As EcranParametrageModele
        Get
            Return _EcranParametrageModele
        End Get
        Set(ByVal value As EcranParametrageModele)

            _EcranParametrageModele = value
            OnPropertyChanged("EcranParametrageModele")

        End Set
    End Property

    'Etat existant
    Private _etat As New Etat
    ''' <summary>
    ''' Starts as a new Etat, so it is not Nothing unless the setter assigns Nothing.
    ''' </summary>
    Public Property Etat() As Etat
        Get
            Return _etat
        End Get
        Set(ByVal value As Etat)
            _etat = value
            OnPropertyChanged("Etat")
        End Set
    End Property

#End Region


#Region "MainMenu"

    'Visibilité Eleveur de l'écran
    Private _eleveurVisibility As Windows.Visibility
    Public Property EleveurVisibility() As System.Windows.Visibility
        Get
            Return _eleveurVisibility
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _eleveurVisibility = value
            OnPropertyChanged("EleveurVisibility")
        End Set
    End Property

    'Visibilité Ration de l'écran
    Private _rationVisibility As Windows.Visibility
    Public Property RationVisibility() As System.Windows.Visibility
        Get
            Return _rationVisibility
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _rationVisibility = value
            OnPropertyChanged("RationVisibility")
        End Set
    End Property

    'Visibilité Sous Menu de l'écran
    Private _sousMenuVisibility As Windows.Visibility
    Public Property SousMenuVisibility() As System.Windows.Visibility
        Get
            Return _sousMenuVisibility
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _sousMenuVisibility = value
            OnPropertyChanged("SousMenuVisibility")
        End Set
    End Property

    'Visibilité Menu Eleveur
    Friend Sub ActiverEleveur()
        ' The order matters. AfficherToutSous shows every mini bar, and the farmer mini bar is
        ' collapsed after it. Doing these the other way round would leave the farmer mini bar
        ' showing next to the full farmer bar.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        'Cacher tout le menu
        CacherToutMain()
        'Afficher la barre de l'eleveur
        EleveurVisibility = Windows.Visibility.Visible
        'Afficher tout le menu si caché
        AfficherToutSous()
        'Afficher le sous menu
        AfficherSousMenu()
        'Passer le menu éleveur mini caché
        EleveurMiniVisibility = Windows.Visibility.Collapsed
        ' A new list replaces the old one, so entries from the previously active section never
        ' remain. Of the two entries, only the first has its grid visible.
        EcranParametrageModele.ListeMenus = New List(Of MenuModele)
        'Ajout de la liste des menus
        EcranParametrageModele.ListeMenus.Add(New MenuModele With {.Entete = TraitementChaines.Traduire("Fiche éleveur"), _
                                                                        .GridVisibility = Windows.Visibility.Visible})
        EcranParametrageModele.ListeMenus.Add(New MenuModele With {.Entete = TraitementChaines.Traduire("Productions"), _
                                                                        .GridVisibility = Windows.Visibility.Collapsed})

        'Cacher le sous menu de la liste de sous menus eleveur
        SousMenuVisibility = Windows.Visibility.Collapsed
        ' AfficherSousMenu made the sub menu Visible above, and it was then collapsed again. The
        ' farmer section therefore ends with its sub menu hidden, while the product and ration
        ' sections end with it shown.
        MenuEtat = MenuEtat.Eleveur
    End Sub

    Friend Sub BtnFermerClick()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Only the ration state reacts. Resetting CalculLance brings the menu back under Icownic.
        ' Closing in any other state does nothing.
        Select Case MenuEtat
            Case MenuEtat.Ration
                CalculLance = False
        End Select

    End Sub

    'Visibilité Menu Produit
    Friend Sub ActiverProduit()
        ' Follows the same hide, show and collapse order as ActiverEleveur, so only the product
        ' mini bar ends up collapsed.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        'Cacher tout le menu
        CacherToutMain()

        'Afficher la barre de l'eleveur
        ProduitVisibility = Windows.Visibility.Visible
        'Afficher tout le menu si caché
        AfficherToutSous()
        'Afficher le sous menu
        AfficherSousMenu()
        'Passer le menu éleveur mini caché
        ProduitMiniVisibility = Windows.Visibility.Collapsed
        EcranParametrageModele.ListeMenus = New List(Of MenuModele)
        'Ajout de la liste des menus
        EcranParametrageModele.ListeMenus.Add(New MenuModele With {.Entete = TraitementChaines.Traduire("Consultation / création"), _
                                                                        .GridVisibility = Windows.Visibility.Visible})
        Dim listeVide As New List(Of String)
        ' The product list entries carry Codes 1 to 4, which AfficherMenuProduitEleveur uses to
        ' find an entry. Code 1 is always added. Codes 2, 3 and 4 are added only when the matching
        ' AccueilView visibility is Visible.
        EcranParametrageModele.ListeMenus.Add(New MenuModele With {.Entete = TraitementChaines.Traduire("Produits éleveur"),
                                                                        .GridVisibility = Windows.Visibility.Collapsed,
                                                                        .FontSize = 11, .Padding = New Windows.Thickness(0, 3, 0, 3), .Code = 1})
        ' Item(Count - 1) is the entry just added, so its Etat starts Collapsed.
        EcranParametrageModele.ListeMenus.Item(EcranParametrageModele.ListeMenus.Count - 1).Etat.Visible = Windows.Visibility.Collapsed

        ' For example, with the regional and worldwide lists visible but not the national one, the
        ' menu lists: consultation, farmer products (1), client products (2), worldwide products
        ' (4), management, and the forage entry if it is available.
        If AccueilView.ProduitRegionalVisibility = Windows.Visibility.Visible Then
            EcranParametrageModele.ListeMenus.Add(New MenuModele With {.Entete = TraitementChaines.Traduire("Produits client"),
                                                                        .GridVisibility = Windows.Visibility.Collapsed,
                                                                        .FontSize = 11, .Padding = New Windows.Thickness(0, 3, 0, 3), .Code = 2})
            EcranParametrageModele.ListeMenus.Item(EcranParametrageModele.ListeMenus.Count - 1).Etat.Visible = Windows.Visibility.Collapsed
        End If

        If AccueilView.ProduitNationalVisibility = Windows.Visibility.Visible Then
            EcranParametrageModele.ListeMenus.Add(New MenuModele With {.Entete = TraitementChaines.Traduire("Produits nationaux"),
                                                                        .GridVisibility = Windows.Visibility.Collapsed,
                                                                        .FontSize = 11, .Padding = New Windows.Thickness(0, 3, 0, 3), .Code = 3})
            EcranParametrageModele.ListeMenus.Item(EcranParametrageModele.ListeMenus.Count - 1).Etat.Visible = Windows.Visibility.Collapsed

        End If

        If AccueilView.ProduitMondialVisibility = Windows.Visibility.Visible Then
            EcranParametrageModele.ListeMenus.Add(New MenuModele With {.Entete = TraitementChaines.Traduire("Produits mondiaux"),
                                                                        .GridVisibility = Windows.Visibility.Collapsed,
                                                                        .FontSize = 11, .Padding = New Windows.Thickness(0, 3, 0, 3), .Code = 4})
            EcranParametrageModele.ListeMenus.Item(EcranParametrageModele.ListeMenus.Count - 1).Etat.Visible = Windows.Visibility.Collapsed
        End If

        EcranParametrageModele.ListeMenus.Add(New MenuModele With {.Entete = TraitementChaines.Traduire("Gestion"),
                                                                        .GridVisibility = Windows.Visibility.Collapsed})

        ' The forage entry appears only when PUBLICATION_CDC_ALIMENT reports itself available.
        If PUBLICATION_CDC_ALIMENT.Disponible Then
            EcranParametrageModele.ListeMenus.Add(New MenuModele With {.Entete = TraitementChaines.Traduire("Bilan fourrager"),
                                                                       .GridVisibility = Windows.Visibility.Collapsed})
        End If

        'Afficher le sous menu de la liste de sous menus de la ration
        SousMenuVisibility = Windows.Visibility.Visible
        'Changer l'état du menu
        MenuEtat = MenuEtat.Produit
    End Sub

    'Visibilité Menu Ration
    Friend Sub ActiverRation()
        ' The ration mini bar is collapsed before AfficherSousMenu rather than after it. The two
        ' touch different properties, so the outcome matches the other sections.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'Cacher tout le menu
        CacherToutMain()

        'Changer la visibilité de la barre la ration
        RationVisibility = Windows.Visibility.Visible
        'Afficher tout le menu si caché
        AfficherToutSous()
        'Passer le menu ration mini caché
        RationMiniVisibility = Windows.Visibility.Collapsed
        'Afficher le sous menu
        AfficherSousMenu()
        ' The ration menu has two entries, or five when PUBLICATION_CDC_ALIMENT is available. Only
        ' the first has its grid visible.
        EcranParametrageModele.ListeMenus = New List(Of MenuModele)
        'Ajout de la liste des menus
        EcranParametrageModele.ListeMenus.Add(New MenuModele With {.Entete = TraitementChaines.Traduire("Ouvrir ou créer"), _
                                                                        .GridVisibility = Windows.Visibility.Visible})
        EcranParametrageModele.ListeMenus.Add(New MenuModele With {.Entete = TraitementChaines.Traduire("Gérer les rations"), _
                                                                        .GridVisibility = Windows.Visibility.Collapsed})
        If PUBLICATION_CDC_ALIMENT.Disponible Then
            EcranParametrageModele.ListeMenus.Add(New MenuModele With {.Entete = TraitementChaines.Traduire("Plan de chargement mélangeuse"), _
                                                                            .GridVisibility = Windows.Visibility.Collapsed})
            EcranParametrageModele.ListeMenus.Add(New MenuModele With {.Entete = TraitementChaines.Traduire("Programmes alimentaires"), _
                                                                            .GridVisibility = Windows.Visibility.Collapsed})
            EcranParametrageModele.ListeMenus.Add(New MenuModele With {.Entete = TraitementChaines.Traduire("Historiques"), _
                                                                            .GridVisibility = Windows.Visibility.Collapsed})
        End If


        'Afficher le sous menu de la liste de sous menus de la ration
        SousMenuVisibility = Windows.Visibility.Visible
        'changer état du menu
        MenuEtat = MenuEtat.Ration
    End Sub

    'Cacher le sous Menu
    Friend Sub CacherSousMenu()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Touches only the sub menu and leaves the bars and MenuEtat unchanged.
        SousMenuVisibility = Windows.Visibility.Collapsed
    End Sub

    'Afficher le sous Menu
    Friend Sub AfficherSousMenu()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        SousMenuVisibility = Windows.Visibility.Visible
    End Sub

    'Visibilité Produit de l'écran
    Private _produitVisibility As Windows.Visibility
    Public Property ProduitVisibility() As System.Windows.Visibility
        Get
            Return _produitVisibility
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _produitVisibility = value
            OnPropertyChanged("ProduitVisibility")
        End Set
    End Property

    'Activer Main Menu
    Friend Sub ActiverMainMenu()
        ' Restores the start state: all four main bars Visible, every mini bar Collapsed, and an
        ' empty menu list. SousMenuVisibility is not changed here.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Relancer les visibilités Main
        EleveurVisibility = Windows.Visibility.Visible
        RationVisibility = Windows.Visibility.Visible
        ProduitVisibility = Windows.Visibility.Visible
        EvremexVisibility = Windows.Visibility.Visible

        EleveurMiniVisibility = Windows.Visibility.Collapsed
        RationMiniVisibility = Windows.Visibility.Collapsed
        ProduitMiniVisibility = Windows.Visibility.Collapsed
        EvremexMiniVisibility = Windows.Visibility.Collapsed

        EcranParametrageModele.ListeMenus = New List(Of MenuModele)
        'Changer etat du menu
        MenuEtat = MenuEtat.MainMenu
    End Sub


    ''' <summary>
    ''' When db or PARAM_APPLI is Nothing, nothing is changed and the groups keep their previous
    ''' values. Otherwise each group is Visible when its module is active and Collapsed when it is
    ''' not.
    ''' </summary>
    Public Sub InitModules()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Not IsNothing(db) AndAlso Not IsNothing(PARAM_APPLI) Then

            If ModuleRegionalViewModel.EstGestionProduitsActive Then
                GestionProduitVisibility = Windows.Visibility.Visible
            Else
                GestionProduitVisibility = Windows.Visibility.Collapsed
            End If

            If ModuleRegionalViewModel.EstGestionEleveursActive Then
                GestionEleveurVisibility = Windows.Visibility.Visible
            Else
                GestionEleveurVisibility = Windows.Visibility.Collapsed
            End If

            If ModuleRegionalViewModel.EstGestionRationsActive Then
                GestionRationVisibility = Windows.Visibility.Visible
            Else
                GestionRationVisibility = Windows.Visibility.Collapsed
            End If

            ' Here the mineral group follows the out-of-ration mineral optimisation module, while
            ' MenuSandifeedView uses the EvreMex module.
            If ModuleRegionalViewModel.EstGestionMineralCarteOptimisationHorsRationActive() Then
                GestionCrystalVisibility = Windows.Visibility.Visible
            Else
                GestionCrystalVisibility = Windows.Visibility.Collapsed
            End If
        End If

    End Sub


    'Visibilité de evremex de l'écran
    Friend Sub ActiverEvremex()
        ' Unlike the other sections, this one neither rebuilds ListeMenus nor changes the sub
        ' menu. The entries of the previously active section stay in place.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'Cacher tout le menu
        CacherToutMain()
        EvremexVisibility = Windows.Visibility.Visible
        'Afficher tout le menu si caché
        AfficherToutSous()
        EvremexMiniVisibility = Windows.Visibility.Collapsed
        MenuEtat = MenuEtat.Evremex
    End Sub

    Private _evremexVisibility As Windows.Visibility
    ''' <summary>
    ''' One of the four main bars that CacherToutMain hides and ActiverMainMenu shows.
    ''' </summary>
    Public Property EvremexVisibility() As Windows.Visibility
        Get
            Return _evremexVisibility
        End Get
        Set(ByVal value As Windows.Visibility)
            _evremexVisibility = value
            OnPropertyChanged("EvremexVisibility")
        End Set
    End Property

#End Region


#Region "MiniMenu"
    'Visibilité Eleveur Mini de l'écran
    Private _eleveurMiniVisibility As Windows.Visibility
    ''' <summary>
    ''' The mini bars are shown by AfficherToutSous. Each Activer method then collapses the mini bar
    ''' of its own section, and ActiverMainMenu collapses all of them.
    ''' </summary>
    Public Property EleveurMiniVisibility() As System.Windows.Visibility
        Get
            Return _eleveurMiniVisibility
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _eleveurMiniVisibility = value
            OnPropertyChanged("EleveurMiniVisibility")
        End Set
    End Property

    'Visibilité Ration Mini de l'écran
    Private _rationMiniVisibility As Windows.Visibility
    Public Property RationMiniVisibility() As System.Windows.Visibility
        Get
            Return _rationMiniVisibility
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _rationMiniVisibility = value
            OnPropertyChanged("RationMiniVisibility")
        End Set
    End Property

    'Visibilité produit Mini de l'écran
    Private _produitMiniVisibility As Windows.Visibility
    Public Property ProduitMiniVisibility() As System.Windows.Visibility
        Get
            Return _produitMiniVisibility
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _produitMiniVisibility = value
            OnPropertyChanged("ProduitMiniVisibility")
        End Set
    End Property

    'Visibilité Evremex Mini de l'écran
    Private _evremexMiniVisibility As Windows.Visibility
    Public Property EvremexMiniVisibility() As System.Windows.Visibility
        Get
            Return _evremexMiniVisibility
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _evremexMiniVisibility = value
            OnPropertyChanged("EvremexMiniVisibility")
        End Set
    End Property

#End Region


#End Region

    Public Sub New()
        ' Because the constructor runs ActiverMainMenu, the singleton starts with every main bar
        ' shown and MenuEtat set to MainMenu.
        ActiverMainMenu()
    End Sub


    Public Sub CacherToutMain()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Hides only the four main bars. The mini bars, the sub menu and MenuEtat are left to the
        ' caller.
        EleveurVisibility = Windows.Visibility.Collapsed
        RationVisibility = Windows.Visibility.Collapsed
        ProduitVisibility = Windows.Visibility.Collapsed
        EvremexVisibility = Windows.Visibility.Collapsed
    End Sub

    Public Sub AfficherToutSous()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Shows all four mini bars, including the active section's, so each caller must collapse
        ' its own afterwards.
        EleveurMiniVisibility = Windows.Visibility.Visible
        RationMiniVisibility = Windows.Visibility.Visible
        ProduitMiniVisibility = Windows.Visibility.Visible
        EvremexMiniVisibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>Product menu opened on its farmer products entry (code 1), the list a newly created farmer product belongs to.</summary>
    Friend Sub AfficherMenuProduitEleveur()
        ' ActiverProduit always adds the entry with Code 1, so the First call below always finds a
        ' match and does not throw.
        ActiverProduit()
        Dim menu As MenuModele = EcranParametrageModele.ListeMenus.First(Function(m) m.Code = 1)
        ' The entry was added with its Etat collapsed. Here it is made visible and then handed to
        ' EcranParametrageModele as MenuX.
        menu.Etat.Visible = Windows.Visibility.Visible
        EcranParametrageModele.MenuX = menu
    End Sub

End Class
