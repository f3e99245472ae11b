' Drives a product sheet. It wraps one ProduitMetier and its ProduitController, and builds child
' view models for the name, the ration properties, the mineral parameters and the technician
' properties. Most bound setters write straight into the product and then call
' ValiderModifications. That method compares the live product with a baseline taken through the
' controller to decide whether the Save button shows, and DemandeEnregistrement uses the same
' comparison to decide whether to prompt. Button clicks arrive from ProduitBoutonsViewModel
' through WithEvents handlers, and most of them are guarded by the _occupation flag. Closing,
' saving or deleting raise Fermer for the host to act on. The constructor's order matters: the
' baseline is taken before the effective state is computed, and the origin rule is loaded before
' the technician view model is built.
Imports System.Deployment
Imports System.Windows
Imports System.Windows.Input
Imports LansaTro.Produits.Model
Imports LansaTro.Services.Messenger

Namespace Produits.ViewModel
    ''' <summary>
    ''' The host listens to Fermer, AjouterCatégorieCalled and AjouterNutrimentCalled, and binds the
    ''' views to the public properties and to the commands at the end of the class.
    ''' </summary>
    Public Class FicheProduitViewModel
        Inherits MyBaseViewModel

        ''' <summary>
        ''' Taken from the controller once in the constructor and never changed. Titre, the copy
        ''' rules, the origin rules and the rights check in RenvoieEtatMineral all branch on it.
        ''' </summary>
        Private ReadOnly _location As EnumsApplication.Location
        ''' <summary>
        ''' The effective sheet state. RenvoieEtatMineral may downgrade it from the controller's
        ''' requested state, and CreeUnProduitDepuis switches it to Ajouter.
        ''' </summary>
        Private _etat As EnumsApplication.EtatFiche
        ''' <summary>
        ''' Declared WithEvents so that ProduitChanged and CategorieChanged reach the handlers
        ''' below. Assigning a new product in CreeUnProduitDepuis moves those handlers from the old
        ''' instance to the new one.
        ''' </summary>
        Private WithEvents _produit As ProduitMetier
        ''' <summary>
        ''' The baseline returned by SauvegarderStatutMineral. Every modification check and
        ''' EstNomAChange compare the live product with it.
        ''' </summary>
        Private _produitInitiaState As ProduitMetier
        ''' <summary>
        ''' Declared WithEvents so that its AfficheVerrou event opens the lock view model.
        ''' </summary>
        Private WithEvents _produitController As ProduitController
        ''' <summary>
        ''' Stays False until ChargerOrigineRequise runs inside ChargerListeElements. Anything that
        ''' reads it earlier in the constructor therefore sees False.
        ''' </summary>
        Private _origineRequise As Boolean = False
        ''' <summary>
        ''' The snapshot handed in by the caller. It is only passed on to the buttons view model to
        ''' set up button display.
        ''' </summary>
        Private _snapshot As ProduitSnapshot
        ''' <summary>
        ''' Kept so that RenvoiePageRevenir can rebuild the product list page with the same
        ''' parameters.
        ''' </summary>
        Private _paramPageParent As ListeProduitsParams
        ''' <summary>
        ''' Starts as Occupe, so any button click raised while the constructor runs is ignored. The
        ''' constructor switches it to Libre as its last step.
        ''' </summary>
        Private _occupation As EnumsApplication.Occupation = EnumsApplication.Occupation.Occupe
        ''' <summary>
        ''' Used for the yes/no questions and information messages. Some prompts in this class call
        ''' MessageBox.Show directly instead.
        ''' </summary>
        Private _messenger As IMessenger
        ''' <summary>
        ''' Raised whenever the sheet should close: after a successful save, after a delete, after
        ''' an accepted close request, or when a required origin is refused.
        ''' </summary>
        Public Event Fermer()
        ''' <summary>
        ''' Raised only after DemandeEnregistrement has let the user save or discard any pending
        ''' changes.
        ''' </summary>
        Public Event AjouterCatégorieCalled()
        Public Event AjouterNutrimentCalled()


        ' -------------------------------------------
        '    Constructeurs
        ' -------------------------------------------
        Public Sub New(produit As ProduitMetier, controller As ProduitController, snapshot As ProduitSnapshot, paramPageParent As ListeProduitsParams, messenger As IMessenger)
            ' The controller must be assigned first, because SauvegarderEtatInitial and
            ' RenvoieEtatMineral both depend on it.
            _produitController = controller
            _produit = produit
            ' The baseline is captured before any child view model or origin copy can touch the
            ' product, so later comparisons are made against the product as it was loaded.
            Me.SauvegarderEtatInitial()
            _location = _produitController.Location
            ' _location is assigned just above, and RenvoieEtatMineral relies on it for the
            ' write-rights check. Swapping these two lines would check rights against the default
            ' location.
            _etat = Me.RenvoieEtatMineral(_produitController.EtatFiche)
            ' Me.CodeCategorie reads the product's current category and gives 0 when the product
            ' has none.
            _paramMineralViewModel = New ParamMineralViewModel(_produit.MineralProprietes, _produit.DatesProduit, Me.CodeCategorie, _produitController)
            _proprietesRationViewModel = New ProprietesRationViewModel(_produit.ProprietesRation, _etat, _location)
            _nomProduitViewModel = New NomProduitViewModel(_produit.ProduitPropriete.Nom)
            _snapshot = snapshot
            _paramPageParent = paramPageParent
            _verrouxViewModel = New VerrouxProduitsVM
            _messenger = messenger
            ' Loads the categories, brands and locations, and sets _origineRequise. It must run
            ' before etatTechnicien and OrigineADemander are evaluated, since both read that flag.
            ChargerListeElements()
            Dim etatTechnicien As Boolean = False
            ' True only when the origin is required and the product has none yet. The technician
            ' view model receives that combination as a flag.
            If IsNothing(_produit.Origine) And _origineRequise Then etatTechnicien = True
            _proprietesTechnicienViewModel = New ProprietesTechnicienViewModel(_produit.TechniciensProprietes, _location, _etat, etatTechnicien, _produitController.ParamDB)
            ' The buttons are always laid out for the MODIFICATION screen state here. The
            ' effective sheet state and the snapshot refine what they show.
            _boutonsViewModel.MiseAJourAffichageBouton(EnumsApplication.EtatEcran.MODIFICATION, _snapshot, _location, _etat)
            ' When a breeder product is being added and an origin is required, the copy dialog
            ' opens straight away with no preselected location. If the user closes it without
            ' choosing, CopieProduitExistantViewModelFermer closes the whole sheet.
            If OrigineADemander() Then
                _copieProduitExistantViewModel = New CopieProduitExistantViewModel()
                Me.CopierDepuisActif = True
            End If
            ' Pushes the product's category to the mineral and ration view models and sets the
            ' visibility of the update button. This needs the child view models created above.
            Me.RafraichitCatégorie()
            ' From this point on, button clicks are handled.
            _occupation = EnumsApplication.Occupation.Libre
        End Sub

        ' -------------------------------------------
        '    Propriétés publiques
        ' -------------------------------------------
        Private WithEvents _nomProduitViewModel As NomProduitViewModel
        Public ReadOnly Property NomProduitViewModel As NomProduitViewModel
            Get
                Return _nomProduitViewModel
            End Get
        End Property

        Private WithEvents _proprietesRationViewModel As ProprietesRationViewModel
        Public ReadOnly Property ProprietesRationViewModel As ProprietesRationViewModel
            Get
                Return _proprietesRationViewModel
            End Get
        End Property

        Private WithEvents _paramMineralViewModel As ParamMineralViewModel
        Public ReadOnly Property ParamMineralViewModel As ParamMineralViewModel
            Get
                Return _paramMineralViewModel
            End Get
        End Property

        ''' <summary>
        ''' Stays Nothing until DemandeParametresMineral creates it on demand.
        ''' </summary>
        Private WithEvents _ParametresMinerauxRationViewModel As ParametresMinerauxRationViewModel
        Public ReadOnly Property ParametresMinerauxRationViewModel As ParametresMinerauxRationViewModel
            Get
                Return _ParametresMinerauxRationViewModel
            End Get
        End Property

        ''' <summary>
        ''' Created inline so that it already exists when the constructor calls
        ''' MiseAJourAffichageBouton. WithEvents binds every Btn…Click handler below to it, and
        ''' assigning a new instance through the setter rebinds them.
        ''' </summary>
        Private WithEvents _boutonsViewModel As New ProduitBoutonsViewModel()
        Public Property BoutonsViewModel As ProduitBoutonsViewModel
            Get
                Return _boutonsViewModel
            End Get
            Set(value As ProduitBoutonsViewModel)
                _boutonsViewModel = value
                ' Each setter in this class passes its own method info to the base
                ' OnPropertyChanged overload rather than a literal property name.
                Me.OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod)
            End Set
        End Property

        Private _verrouxViewModel As VerrouxProduitsVM
        Public Property VerrouxViewModel As VerrouxProduitsVM
            Get
                Return _verrouxViewModel
            End Get
            Set(value As VerrouxProduitsVM)
                _verrouxViewModel = value
                Me.OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod)
            End Set
        End Property


        ''' <summary>
        ''' Replaced each time a copy or origin change starts. Its Valider and Fermer events are
        ''' handled below, and each of them hides the dialog again.
        ''' </summary>
        Private WithEvents _copieProduitExistantViewModel As CopieProduitExistantViewModel
        Public Property CopieProduitExistantViewModel As CopieProduitExistantViewModel
            Get
                Return _copieProduitExistantViewModel
            End Get
            Set(value As CopieProduitExistantViewModel)
                _copieProduitExistantViewModel = value
                Me.OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod)
            End Set
        End Property

        Private WithEvents _proprietesTechnicienViewModel As ProprietesTechnicienViewModel
        Public Property ProprietesTechnicienViewModel As ProprietesTechnicienViewModel
            Get
                Return _proprietesTechnicienViewModel
            End Get
            Set(value As ProprietesTechnicienViewModel)
                _proprietesTechnicienViewModel = value
                Me.OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod)
            End Set
        End Property

        Private WithEvents _envoieProduitViewModel As EnvoieProduitViewModel
        Public Property EnvoieProduitViewModel As EnvoieProduitViewModel
            Get
                Return _envoieProduitViewModel
            End Get
            Set(value As EnvoieProduitViewModel)
                _envoieProduitViewModel = value
                Me.OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod)
            End Set
        End Property

        ''' <summary>
        ''' Filled once from the controller. As an auto-property it raises no change notification.
        ''' </summary>
        Public Property ListeLocations As List(Of ElementMondial)

        ''' <summary>
        ''' The catalogue that the CodeCategorie setter searches. It must be loaded before a code is
        ''' set.
        ''' </summary>
        Private _listeCategories As List(Of Model.Categorie)
        Public Property ListeCategories As List(Of Model.Categorie)
            Get
                Return _listeCategories
            End Get
            Set(value As List(Of Model.Categorie))
                _listeCategories = value
                Me.OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod)
                ' CodeCategorie is also announced, because the code shown in the selector can only
                ' resolve once the list exists.
                OnPropertyChanged("CodeCategorie")
            End Set
        End Property

        ''' <summary>
        ''' Loaded once in the constructor. The setter raises no change notification, so replacing
        ''' the list later would not refresh a bound view.
        ''' </summary>
        Private _listeMarques As List(Of ElementMondial)
        Public Property ListeMarques As List(Of ElementMondial)
            Get
                Return _listeMarques
            End Get
            Set(value As List(Of ElementMondial))
                _listeMarques = value
            End Set
        End Property

        Private _listeNutriments As List(Of ElementMondial)
        ''' <summary>
        ''' Reads and writes the product's own nutrient list. There is no copy held in this view
        ''' model.
        ''' </summary>
        Public Property ListeNutriments As List(Of Model.NutrimentProduit)
            Get
                Return _produit.ListeNutriments
            End Get
            Set(value As List(Of Model.NutrimentProduit))
                _produit.SetNutriments(value)
                Me.OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod)
            End Set
        End Property

        ''' <summary>
        ''' The getter yields the product's category code, or 0 when the product has none, by
        ''' assigning to the property name. The setter raises no notification of its own; when the
        ''' product raises CategorieChanged, the handler below refreshes the dependent views.
        ''' </summary>
        Public Property CodeCategorie As Integer
            Get
                Dim categorie As Model.Categorie = _produit.GetCategorie()
                If Not IsNothing(categorie) Then
                    CodeCategorie = categorie.Code
                Else
                    CodeCategorie = 0
                End If
            End Get
            Set(value As Integer)
                ' Looks up the code in the loaded catalogue. For example, a value of 12 selects
                ' the first category whose Code is 12. A code with no match yields Nothing, and
                ' passing Nothing to SetCategorie clears the product's category.
                Dim categories As IEnumerable(Of Model.Categorie) = From cat In _listeCategories Where cat.Code = value
                Dim categorie As Model.Categorie = (From cat In categories Select cat).FirstOrDefault()
                _produit.SetCategorie(categorie)
            End Set
        End Property

        Private _LocationSelectionne As ElementMondial
        Public Property LocationSelectionne As ElementMondial
            Get
                Return _LocationSelectionne
            End Get
            Set(value As ElementMondial)
                _LocationSelectionne = value
                Me.OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod)
            End Set
        End Property

        ''' <summary>
        ''' Like Conseil_incorporation and Code_gescom, the setter writes into the product,
        ''' notifies, and then re-evaluates Save visibility against the baseline.
        ''' </summary>
        Public Property Code_formulation As String
            Get
                Return _produit.GetCodeFormulation()
            End Get
            Set(value As String)
                _produit.SetCodeFormulation(value)
                Me.OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod)
                Me.ValiderModifications()
            End Set
        End Property

        Public Property Conseil_incorporation As String
            Get
                Return _produit.GetConseilIncorporation()
            End Get
            Set(value As String)
                _produit.SetConseilIncorporation(value)
                Me.OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod)
                Me.ValiderModifications()
            End Set
        End Property

        ''' <summary>
        ''' Follows the same lookup as CodeCategorie, but searches _listeMarques by CodeElement. The
        ''' setter also notifies and re-evaluates Save visibility. A product with no brand reads
        ''' back as 0.
        ''' </summary>
        Public Property CodeMarque As Integer
            Get
                Dim marque As ElementMondial = _produit.GetMarque()
                If Not IsNothing(marque) Then
                    CodeMarque = marque.CodeElement
                Else
                    CodeMarque = 0
                End If

            End Get
            Set(value As Integer)
                ' An unmatched code gives Nothing, which is handed to SetMarque as the new brand.
                Dim marques As IEnumerable(Of ElementMondial) = From mar In _listeMarques Where mar.CodeElement = value
                Dim marque As ElementMondial = (From mar In marques Select mar).FirstOrDefault()
                _produit.SetMarque(marque)
                Me.OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod)
                Me.ValiderModifications()
            End Set
        End Property

        ''' <summary>
        ''' Returns the product's name by assigning to the property name.
        ''' </summary>
        Public ReadOnly Property NomProduit As String
            Get
                NomProduit = _produit.GetNom()
            End Get
        End Property

        Public ReadOnly Property NomOrigine As String
            Get
                Return _produit.GetNomProduitOrigine()
            End Get
        End Property

        Public Property Code_gescom As String
            Get
                Return _produit.GetCodeGescom()
            End Get
            Set(value As String)
                _produit.SetCodeGescom(value)
                Me.OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod)
                Me.ValiderModifications()
            End Set
        End Property

        Private _copieDepuisActif As Boolean = False
        ''' <summary>
        ''' Set True whenever a CopieProduitExistantViewModel is prepared. Set False again once that
        ''' dialog reports Valider or Fermer.
        ''' </summary>
        Public Property CopierDepuisActif As Boolean
            Get
                Return _copieDepuisActif
            End Get
            Set(value As Boolean)
                _copieDepuisActif = value
                Me.OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod)
            End Set
        End Property

        Private _envoieProduitActif As Boolean = False
        ''' <summary>
        ''' Turned on by the Libra and Export buttons. Either event from EnvoieProduitViewModel
        ''' turns it off again.
        ''' </summary>
        Public Property EnvoieProduitActif As Boolean
            Get
                Return _envoieProduitActif
            End Get
            Set(value As Boolean)
                _envoieProduitActif = value
                Me.OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod)
            End Set
        End Property

        ''' <summary>
        ''' Builds the window title in two steps: three translated texts are picked by location,
        ''' then one of them is picked by state. For example, REGIONAL with Modifier gives
        ''' "Modification produit client". ModifierPrix, ModifierParamRation and Rien fall to
        ''' "Gestion des produits". A location outside the four cases leaves the three texts empty,
        ''' so Ajouter would then give an empty title.
        ''' </summary>
        Public ReadOnly Property Titre As String
            Get
                Dim texteTitre As String
                Dim texteFicheProduitEleveur As String = ""
                Dim texteModifProduitEleveur As String = ""
                Dim texteAjoutProduitEleveur As String = ""


                Select Case _location
                    Case EnumsApplication.Location.ELEVEUR
                        texteFicheProduitEleveur = Traduire("Fiche produit éleveur")
                        texteModifProduitEleveur = Traduire("Modification produit éleveur")
                        texteAjoutProduitEleveur = Traduire("Ajout produit éleveur")
                    Case EnumsApplication.Location.REGIONAL
                        texteFicheProduitEleveur = Traduire("Fiche produit client")
                        texteModifProduitEleveur = Traduire("Modification produit client")
                        texteAjoutProduitEleveur = Traduire("Ajout produit client")
                    Case EnumsApplication.Location.NATIONAL
                        texteFicheProduitEleveur = Traduire("Fiche produit national")
                        texteModifProduitEleveur = Traduire("Modification produit national")
                        texteAjoutProduitEleveur = Traduire("Ajout produit national")
                    Case EnumsApplication.Location.MONDIAL
                        texteFicheProduitEleveur = Traduire("Fiche produit mondial")
                        texteModifProduitEleveur = Traduire("Modification produit mondial")
                        texteAjoutProduitEleveur = Traduire("Ajout produit mondial")
                End Select
                Select Case _etat
                    Case EnumsApplication.EtatFiche.Ajouter
                        texteTitre = texteAjoutProduitEleveur
                    Case EnumsApplication.EtatFiche.Modifier
                        texteTitre = texteModifProduitEleveur
                    Case EnumsApplication.EtatFiche.Visualiser
                        texteTitre = texteFicheProduitEleveur
                    Case Else
                        texteTitre = Traduire("Gestion des produits")
                End Select
                Return texteTitre
            End Get
        End Property

        ''' <summary>
        ''' The header reads "Modifier origine" when the product has no origin and "Détacher" once
        ''' it has one.
        ''' </summary>
        Public ReadOnly Property EnteteOrigine As String
            Get
                If IsNothing(_produit.Origine) Then
                    Return Traduire("Modifier origine")
                Else
                    Return Traduire("Détacher")
                End If
            End Get
        End Property

        Public ReadOnly Property AfficheModifierOrigine As Boolean
            Get
                ' Simply mirrors _origineRequise, which is only set for breeder products.
                If _origineRequise Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        Public ReadOnly Property AfficheDetacher As Boolean
            Get
                ' Detaching is offered only when the origin is optional and the product is
                ' actually linked to one. After Detacher clears the link, this property is
                ' announced again and turns False.
                If Not _origineRequise And Not IsNothing(_produit.Origine) Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        ''' <summary>
        ''' Détermine l'affichage du bouton 'Copier' en fonction location et état.
        ''' </summary>
        ''' <returns></returns>
        Public ReadOnly Property ButtonCopierDisponible As Boolean
            Get
                ' All four conditions must hold: breeder location, the VERSION_TEST flag, and a
                ' state that is neither Rien nor Visualiser. ModifierPrix still qualifies.
                If _location = EnumsApplication.Location.ELEVEUR And VERSION_TEST And _etat <> EnumsApplication.EtatFiche.Rien And _etat <> EnumsApplication.EtatFiche.Visualiser Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        Public ReadOnly Property CopieDepuisDisponible As Boolean
            Get
                ' Every location except ELEVEUR may copy from another product.
                If _location = EnumsApplication.Location.ELEVEUR Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property

        Public ReadOnly Property AfficheGescom As Boolean
            Get
                ' Uses the product's own Location, not the _location taken from the controller.
                ' Gescom is hidden for breeder and world products.
                Select Case _produit.Location
                    Case EnumsApplication.Location.ELEVEUR, EnumsApplication.Location.MONDIAL
                        Return False
                    Case Else
                        Return True
                End Select
            End Get
        End Property

        Public ReadOnly Property AfficheFormulation As Boolean
            Get
                ' Only world products hide the formulation code.
                Select Case _produit.Location
                    Case EnumsApplication.Location.MONDIAL
                        Return False
                    Case Else
                        Return True
                End Select
            End Get
        End Property

        Public ReadOnly Property AfficheOrigine As Boolean
            Get
                If Not IsNothing(_produit.Origine) Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property


        ''' <summary>
        ''' Stored and announced only; nothing in this class reads it.
        ''' </summary>
        Private _etatEcran As Etat
        Public Property EtatEcran As Etat
            Get
                Return _etatEcran
            End Get
            Set(value As Etat)
                _etatEcran = value
                Me.OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod)
            End Set
        End Property


        Private _estObjectifMineralDisponible As Boolean
        Public Property EstObjectifMineralDisponible As Boolean
            Get
                Return _estObjectifMineralDisponible
            End Get
            Set(value As Boolean)
                _estObjectifMineralDisponible = value
                OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod)
            End Set
        End Property

        Public ReadOnly Property EstProduitModifiable As Boolean
            Get
                ' Three states lock the product fields: Visualiser, ModifierPrix and
                ' ModifierParamRation. For example, a sheet downgraded to ModifierPrix by
                ' RenvoieEtatMineral shows its fields read-only.
                If _etat = EnumsApplication.EtatFiche.Visualiser Or _etat = EnumsApplication.EtatFiche.ModifierPrix Or _etat = EnumsApplication.EtatFiche.ModifierParamRation Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property

        Public ReadOnly Property EstParamRationModifiable As Boolean
            Get
                ' Unlike EstProduitModifiable, this leaves ModifierParamRation editable, so in
                ' that state only the ration parameters can change.
                If _etat = EnumsApplication.EtatFiche.Visualiser Or _etat = EnumsApplication.EtatFiche.ModifierPrix Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property

        Public ReadOnly Property PeutAjouterCategorie As Boolean
            Get
                ' Always False while DEMARRAGE_EN_COURS is set. Otherwise it requires
                ' ADMINISTRATEUR and a False GestionInterfaces.ApplicationJalveLio.Icownic.
                If DEMARRAGE_EN_COURS Then Return False
                If (ADMINISTRATEUR And Not GestionInterfaces.ApplicationJalveLio.Icownic) Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        ''' <summary>
        ''' L'affichage des paramètres minéreaux.
        ''' </summary>
        ''' <returns>Le visisbility de l'affichage.</returns>
        Private _AfficheParametresMineral As Visibility = Visibility.Collapsed
        ''' <summary>
        ''' Collapsed by default. DemandeParametresMineral makes it Visible, and both handlers of
        ''' the mineral parameters dialog collapse it again.
        ''' </summary>
        Public Property AfficheParametresMineral As Visibility
            Get
                Return _AfficheParametresMineral
            End Get
            Set(value As Visibility)
                _AfficheParametresMineral = value
                Me.OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod)
            End Set
        End Property


        ' -------------------------------------------
        '    Méthodes publiques
        ' -------------------------------------------
        Public Sub MettreAJourAffichageNutriments()
            ' Does nothing when no product is attached.
            If IsNothing(_produit) Then Exit Sub
            _produit.MettreAJourAffichageNutriments()
        End Sub

        ' -------------------------------------------
        '    Méthodes publiques privées
        ' -------------------------------------------

        Private Sub ChargerListeElements()
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' ChargerOrigineRequise comes last and reads _location and _produit, which the
            ' constructor has already set by the time this runs.
            ChargerListeCategories()
            ChargerListeMarques()
            ChargerListeLocations()
            ChargerOrigineRequise()
        End Sub

        Friend Sub ChargerListeCategories()
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' Goes through the ListeCategories setter, so CodeCategorie is announced as well.
            ListeCategories = CategorieViewModel.GetListeElementsEntite
        End Sub

        Private Sub ChargerListeMarques()
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ListeMarques = MarqueRepository.GetListeElementsEntite
        End Sub

        Private Sub ChargerListeLocations()
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ListeLocations = _produitController.ChargerListeLocations()
        End Sub

        ''' <summary>
        ''' Renvoie une valeur indiquant si l'origine est requise à la création du produit.
        ''' </summary>
        Private Sub ChargerOrigineRequise()
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' Non-breeder locations never require an origin. A breeder product requires one by
            ' default, and unless PROJET_DATA is set its region's Origine_produit_requise
            ' overrides that default. For example, a breeder product whose region code is not
            ' found keeps True.
            If _location <> EnumsApplication.Location.ELEVEUR Then
                _origineRequise = False
            Else
                _origineRequise = True
                If Not PROJET_DATA Then
                    Dim region As Region = RegionModel.GetElementByCode(_produit.CodeProduit.CodeRegion)
                    If Not IsNothing(region) Then _origineRequise = region.Origine_produit_requise
                End If
            End If
        End Sub

        ''' <summary>
        ''' With no argument the current product is used as the baseline. CreeUnProduitDepuis passes
        ''' the freshly created product instead.
        ''' </summary>
        Private Sub SauvegarderEtatInitial(Optional produit As ProduitMetier = Nothing)
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            If IsNothing(produit) Then
                _produitInitiaState = _produitController.SauvegarderStatutMineral(_produit)
            Else
                _produitInitiaState = _produitController.SauvegarderStatutMineral(produit)
            End If
        End Sub

        Friend Sub Rafraichit()
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' Calls the base notification with no name, then asks each child to refresh. All three
            ' children must already exist, so this must not run before the constructor has built
            ' the technician view model.
            Me.OnPropertyChanged()
            _paramMineralViewModel.Rafraichit()
            _proprietesRationViewModel.Rafraichit()
            _proprietesTechnicienViewModel.Rafraichit()
        End Sub

        Private Sub RafraichitCatégorie()
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' The update button is hidden first. It only reappears when the sheet is editable and
            ' the product reports that nutrients can be loaded from a file.
            BoutonsViewModel.AfficheBtnMiseAJour = Visibility.Collapsed
            If _etat <> EnumsApplication.EtatFiche.Visualiser Then
                If _produit.ChargementNutrimentsDepuisFichierPossible() Then
                    BoutonsViewModel.AfficheBtnMiseAJour = Visibility.Visible
                End If
            End If
            ' The mineral view model receives the numeric code, while the ration view model
            ' receives the category object itself, which may be Nothing.
            _paramMineralViewModel.SetCodeCategorie(CodeCategorie)
            _proprietesRationViewModel.SetCategorie(_produit.GetCategorie())
            MettreAJourAffichageMinéraux()
        End Sub

        Private Sub MettreAJourAffichageMinéraux()
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' Assigning through the property raises the notification for the view.
            EstObjectifMineralDisponible = _produit.EstObjectifMineralDisponible
        End Sub

        Private Function RenvoieEtatMineral(etatFiche As EnumsApplication.EtatFiche) As EnumsApplication.EtatFiche
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' Only Modifier is re-evaluated; every other state passes through unchanged, so
            ' Ajouter stays Ajouter. For Modifier: without write rights for _location the result
            ' is Visualiser. With write rights and a modifiable product it stays Modifier. With
            ' write rights on a locked product, the result is ModifierPrix if its price can still
            ' change and Visualiser otherwise.
            Select Case etatFiche
                Case EnumsApplication.EtatFiche.Modifier
                    Dim droitsDAccessBuilder As New Produits.DroitsDAccess.DroitsDAccessBuilder
                    Dim droits As Produits.DroitsDAccess.IDroitsAccess = droitsDAccessBuilder.RenvoieDroitsDAccess
                    If droits.PeutEcrire(_location) Then
                        If Not _produit.EstProduitModifiable() Then
                            If _produit.EstPrixProduitModifiable Then
                                Return EnumsApplication.EtatFiche.ModifierPrix
                            Else
                                Return EnumsApplication.EtatFiche.Visualiser
                            End If
                        Else
                            Return EnumsApplication.EtatFiche.Modifier
                        End If
                    Else
                        Return EnumsApplication.EtatFiche.Visualiser
                    End If
                Case Else
                    Return etatFiche
            End Select
        End Function

        ''' <summary>
        ''' Serves as the CanExecute test for every command below. Only Visualiser disables them.
        ''' </summary>
        Private Function ModificationPossible() As Boolean
            If _etat <> EnumsApplication.EtatFiche.Visualiser Then
                Return True
            Else
                Return False
            End If
        End Function

        Private Sub CopieDepuis()
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' Does nothing until a location is selected. Otherwise the copy dialog opens scoped to
            ' that location's code.
            If Not IsNothing(LocationSelectionne) Then
                Me.CopieProduitExistantViewModel = New CopieProduitExistantViewModel(LocationSelectionne.CodeElement)
                Me.CopierDepuisActif = True
            End If
        End Sub

        Private Sub CreeUnProduitDepuis()
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' Switches the sheet to adding before anything is copied, and tells the technician
            ' view model before it is rebuilt.
            _etat = EnumsApplication.EtatFiche.Ajouter
            _proprietesTechnicienViewModel.SetEtat(_etat)
            Dim produit As ProduitMetier = _produitController.CreerProduit
            ' The baseline is the blank new product, so the copied content counts as a
            ' modification and Save becomes available.
            SauvegarderEtatInitial(produit)
            ' Describes the product currently shown as the copy source: its code, name, regional
            ' flag and obsolete flag.
            Dim produitSource As New ProduitSnapshot(_produit.CodeProduit, _produit.Nom, _produit.TechniciensProprietes.Regional, _produit.TechniciensProprietes.Obsolete.EstObsolete, False, Nothing)
            ' EstOrigineAAttribuer may ask the user whether to link the new product to this
            ' source.
            produit.CopierDepuis(_produitController.ParamDB, produitSource, EstOrigineAAttribuer())
            ' Replacing this WithEvents field moves the ProduitChanged and CategorieChanged
            ' handlers to the new product.
            _produit = produit
            _produit.NettoyerCodeProduit()
            ' The child view models wrap parts of the old product, so they are rebuilt on the new
            ' one. These three fields are assigned directly, without notification, hence the
            ' explicit announcements below.
            _paramMineralViewModel = New ParamMineralViewModel(_produit.MineralProprietes, _produit.DatesProduit, Me.CodeCategorie, _produitController)
            _proprietesRationViewModel = New ProprietesRationViewModel(_produit.ProprietesRation, _etat, _location)
            _nomProduitViewModel = New NomProduitViewModel(_produit.ProduitPropriete.Nom)
            Dim etatTechnicien As Boolean = IsNothing(_produit.Origine) And _origineRequise
            ' Goes through the property setter, which announces the change itself.
            Me.ProprietesTechnicienViewModel = New ProprietesTechnicienViewModel(_produit.TechniciensProprietes, _location, _etat, etatTechnicien, _produitController.ParamDB)
            Me.OnPropertyChanged("ParamMineralViewModel")
            Me.OnPropertyChanged("ProprietesRationViewModel")
            Me.OnPropertyChanged("NomProduitViewModel")
            ' Refreshes the category, then Save visibility, then every child, so the rebuilt
            ' screen reflects the copy.
            Me.RafraichitCatégorie()
            Me.ValiderModifications()
            Me.Rafraichit()
        End Sub

        Private Function OrigineADemander() As Boolean
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' True only for adding a breeder product whose origin is required. The location test
            ' repeats what ChargerOrigineRequise already implies.
            If _origineRequise And _location = EnumsApplication.Location.ELEVEUR And _etat = EnumsApplication.EtatFiche.Ajouter Then
                Return True
            Else
                Return False
            End If
        End Function

        Private Sub DemandeParametresMineral()
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' The dialog edits a clone, so the product is left untouched until Valider hands back
            ' the edited properties. Fermer discards them.
            _ParametresMinerauxRationViewModel = New ParametresMinerauxRationViewModel(_produit.MineralProprietes.Clone, _etat, _location)
            Me.OnPropertyChanged("ParametresMinerauxRationViewModel")
            Me.AfficheParametresMineral = Visibility.Visible
        End Sub

        Private Sub AjouterCategorie()
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' The event is raised only when pending changes were saved or discarded, or when there
            ' were none.
            If Me.DemandeEnregistrement Then
                RaiseEvent AjouterCatégorieCalled()
            End If
        End Sub

        Private Sub ChangerOrigine()
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' Unlike CopieDepuis, this needs no selected location and builds the dialog with its
            ' default constructor.
            Me.CopieProduitExistantViewModel = New CopieProduitExistantViewModel
            Me.CopierDepuisActif = True
        End Sub

        Private Sub Detacher()
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Dim retour As MsgBoxResult = _messenger.Demander(Traduire("Attention, vous allez perdre le lien entre ce produit et son produit d'origine, ") &
                                                        Traduire("il ne sera plus mis à jour automatiquement. ") &
                                                        Traduire(" Voulez-vous vraiment faire cela  ?"), MsgBoxStyle.YesNo)
            ' The link is only cleared on Yes. Both origin visibilities are then announced and
            ' Save visibility is re-evaluated.
            If retour = MsgBoxResult.Yes Then
                _produit.Detacher()
                OnPropertyChanged("AfficheDetacher")
                OnPropertyChanged("AfficheOrigine")
                Me.ValiderModifications()
            End If
        End Sub

        Friend Function RenvoiePageRevenir() As View.ListeProduits
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' Returns a fresh list page with a new view model built from the parameters the sheet
            ' was opened with.
            Dim pageListe As New View.ListeProduits
            Dim model As New ListeProduitsViewModel(_paramPageParent)
            pageListe.DataContext = model
            Return pageListe
        End Function

        Friend Sub ValiderModifications()
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' Save is shown whenever the controller sees a difference from the baseline, and
            ' hidden again once edits return the product to it.
            If _produitController.ModificationApportee(_produit, _produitInitiaState) Then
                BoutonsViewModel.AfficherBtnEnregistrer()
            Else
                BoutonsViewModel.CacherBtnEnregistrer()
            End If
        End Sub

        ''' <summary>
        ''' True means the caller may go on. With no changes it returns True without asking. Yes
        ''' saves, and on success re-baselines and hides Save; a failed save returns False. No
        ''' returns True and leaves the unsaved edits in the product. Cancel returns False. Any
        ''' other result leaves the Select and the function returns False by default.
        ''' </summary>
        Friend Function DemandeEnregistrement() As Boolean
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            If _produitController.ModificationApportee(_produit, _produitInitiaState) Then
                Dim retourActionEnregistrement As MessageBoxResult = MessageBox.Show(Traduire("Voulez-vous enregistrer les modifications apportées  ?"), NOM_APPLI_AFFICHAGE, MessageBoxButton.YesNoCancel)
                Select Case retourActionEnregistrement
                    Case MessageBoxResult.Yes
                        Dim enregistre As Boolean = EnregistreProduit()
                        If enregistre Then
                            Me.SauvegarderEtatInitial()
                            Me.ValiderModifications()
                        End If
                        Return enregistre
                    Case MessageBoxResult.No
                        Return True
                    Case MessageBoxResult.Cancel
                        Return False
                End Select
            Else
                Return True
            End If
        End Function

        Friend Function DemandeFermeture() As Boolean
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' Fermer is raised only when DemandeEnregistrement lets the sheet go. The result tells
            ' the caller whether it closed.
            If Me.DemandeEnregistrement = True Then
                RaiseEvent Fermer()
                Return True
            Else
                Return False
            End If
        End Function

        Private Function EstOrigineAAttribuer() As Boolean
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' Defaults to linking. Regional products, and breeder products that already have an
            ' origin, are asked with the automatic-update explanation. National products get the
            ' recommended-yes wording. World products, and breeder products without an origin, are
            ' linked without a question. For example, a NATIONAL user answering No gets False.
            Dim attribuerOrigine As Boolean = True
            If _location = EnumsApplication.Location.REGIONAL Or (_location = EnumsApplication.Location.ELEVEUR And Not IsNothing(_produit.Origine)) Then
                Dim saisie As String = Traduire("Voulez-vous associer ce produit à son origine ? ") &
                                    GestionTraduction.Traduire("(en répondant oui, ce produit sera mis à jour automatiquement si le produit origine l'est)")
                If _messenger.Demander(saisie, MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                    attribuerOrigine = False
                End If
            ElseIf _location = EnumsApplication.Location.NATIONAL Then
                Dim saisie As String = Traduire("Voulez-vous associer ce produit à son origine ? ") &
                                    Traduire("(<oui> recommandé)")
                If _messenger.Demander(saisie, MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                    attribuerOrigine = False
                End If
            End If
            Return attribuerOrigine
        End Function

        ' -------------------------------------------
        '    Gestionnaires d'Evènements privés
        ' -------------------------------------------
        Private Sub CopieProduitExistantViewModelValider(produitCopieSnapshot As ProduitSnapshot) Handles _copieProduitExistantViewModel.Valider
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' A Nothing snapshot skips the copy but still hides the dialog.
            If Not IsNothing(produitCopieSnapshot) Then
                Dim attribuerOrigine As Boolean = EstOrigineAAttribuer()
                _produit.CopierDepuis(_produitController.ParamDB, produitCopieSnapshot, attribuerOrigine)
                Me.Rafraichit()
            End If
            CopierDepuisActif = False
        End Sub

        Private Sub CopieProduitExistantViewModelFermer() Handles _copieProduitExistantViewModel.Fermer
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' The dialog opened for a required origin cannot be skipped: closing it while the
            ' product still has no origin closes the whole sheet.
            If _origineRequise And IsNothing(_produit.Origine) Then
                RaiseEvent Fermer()
            End If
            Me.CopierDepuisActif = False
        End Sub

        ' Gestio nde l'occupation
        Private Sub BoutonsViewModel_BtnImprimerClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles _boutonsViewModel.BtnImprimerClick
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            If _occupation = EnumsApplication.Occupation.Occupe Then Exit Sub
            _occupation = EnumsApplication.Occupation.Occupe
            _produit.Imprimer()
            _occupation = EnumsApplication.Occupation.Libre
        End Sub

        Private Sub BoutonsViewModel_BtnFermerClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles _boutonsViewModel.BtnFermerClick
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            If _occupation = EnumsApplication.Occupation.Occupe Then Exit Sub
            _occupation = EnumsApplication.Occupation.Occupe
            Me.DemandeFermeture()
            _occupation = EnumsApplication.Occupation.Libre
        End Sub

        Private Sub BoutonsViewModel_BtnEnregistrerClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles _boutonsViewModel.BtnEnregistrerClick
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            If _occupation = EnumsApplication.Occupation.Occupe Then Exit Sub
            _occupation = EnumsApplication.Occupation.Occupe
            Dim produitEnregistre As Boolean = EnregistreProduit()
            ' The busy flag is released before Fermer is raised, so the host's close handling runs
            ' with the sheet already free.
            _occupation = EnumsApplication.Occupation.Libre
            If produitEnregistre Then RaiseEvent Fermer
        End Sub

        Private Function EnregistreProduit() As Boolean
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Dim retour As Reponse
            ' The product's own checks run first. Any answer other than Reponse.Ok is shown
            ' through MessagesService and nothing is written.
            retour = _produit.Valider()
            If retour <> Reponse.Ok Then
                retour = MessagesService.AfficherMessageErreur(retour, _messenger)
            Else
                Dim sauvegarderRation As Boolean = EstSauvegardeRation()
                Dim changerNom As Boolean = False
                ' The name question is only asked when the ration values are kept for the current
                ' calculation only. Otherwise changerNom stays False.
                If sauvegarderRation Then changerNom = EstNomAChange()
                If _produitController.EnregistreProduit(_produit, sauvegarderRation, changerNom) Then
                    Return True
                End If
            End If
            Return False
        End Function

        Private Function EstSauvegardeRation() As Boolean
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Dim sauvegarderRation As Boolean = False
            ' Only ration products are concerned. A regional product is always saved for the
            ' current calculation and the user is only informed. Any other ration product asks:
            ' Yes gives True (current calculation only), while No or Cancel give False.
            If _produit.ProduitRation Then
                If Not _produit.TechniciensProprietes.Regional Then
                    Dim sauvegarder As MessageBoxResult = MessageBox.Show(Traduire("Voulez-vous ne valider ces valeurs que pour le calcul en cours (OUI)") &
                                                                                   Traduire(" ou définitivement (NON) ?"), Declarations.NOM_APPLI_AFFICHAGE, MessageBoxButton.YesNoCancel)
                    If sauvegarder = MessageBoxResult.Yes Then
                        sauvegarderRation = True
                    End If
                Else
                    _messenger.AfficherMessage(Traduire("Ce produit est issu d'un produit client, les modifications ne seront enregistrées que pour le calcul en cours."))
                    sauvegarderRation = True
                End If
            End If
            Return sauvegarderRation
        End Function


        Private Function EstNomAChange() As Boolean
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' Compares against the baseline name. When the name changed and the product is used in
            ' a calculation, answering No returns True and Yes returns False. An unchanged name,
            ' or a product not used in a calculation, also returns True.
            If _produit.Nom <> _produitInitiaState.Nom Then
                If _produit.EstProduitUtiliseCalcul() Then
                    Dim sauvegarderGlobal As MessageBoxResult = MessageBox.Show(Traduire("Voulez-vous ne prendre en compte le changement de nom qu'à partir de maintenant ? (sinon, les rations enregistrées qui contiennent ce produit seront aussi modifiées) "), NOM_APPLI_AFFICHAGE, MessageBoxButton.YesNo)
                    If sauvegarderGlobal = MessageBoxResult.No Then Return True
                    Return False
                End If
            End If
            Return True
        End Function

        Private Sub BoutonsViewModel_BtnLibraClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles _boutonsViewModel.BtnLibraClick
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            If _occupation = EnumsApplication.Occupation.Occupe Then Exit Sub
            _occupation = EnumsApplication.Occupation.Occupe
            ' The export produces a file, which is handed to the sending view model before its
            ' panel is shown.
            Dim fichier As String = _produit.ExporterMineral()
            Me.EnvoieProduitViewModel = New EnvoieProduitViewModel(_produit, fichier)
            Me.EnvoieProduitActif = True
            _occupation = EnumsApplication.Occupation.Libre
        End Sub

        Private Sub BoutonsViewModel_BtnMiseAJourClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles _boutonsViewModel.BtnMiseAJourClick
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            If _occupation = EnumsApplication.Occupation.Occupe Then Exit Sub
            _occupation = EnumsApplication.Occupation.Occupe
            _occupation = EnumsApplication.Occupation.Libre
        End Sub

        Private Sub BoutonsViewModel_BtnNouveauPrixClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles _boutonsViewModel.BtnNouveauPrixClick
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            If _occupation = EnumsApplication.Occupation.Occupe Then Exit Sub
            _occupation = EnumsApplication.Occupation.Occupe
            ' The product recomputes its price, the children refresh to show it, and the button is
            ' hidden until the buttons view model shows it again.
            _produit.CalculerNouveauPrix()
            Me.Rafraichit()
            _boutonsViewModel.CacherBtnNouveauPrix()
            _occupation = EnumsApplication.Occupation.Libre
        End Sub

        Private Sub BoutonsViewModel_BtnExcelClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles _boutonsViewModel.BtnExcelClick
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            If _occupation = EnumsApplication.Occupation.Occupe Then Exit Sub
            _occupation = EnumsApplication.Occupation.Occupe
            _produit.ExporterMineralVersExcel()
            _occupation = EnumsApplication.Occupation.Libre
        End Sub

        Private Sub BoutonsViewModel_BtnExportClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles _boutonsViewModel.BtnExportClick
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            If _occupation = EnumsApplication.Occupation.Occupe Then Exit Sub
            _occupation = EnumsApplication.Occupation.Occupe
            ' Exporting waits until pending changes have been saved or discarded. A Cancel or a
            ' failed save leaves the panel closed.
            If Me.DemandeEnregistrement Then
                Me.EnvoieProduitViewModel = New EnvoieProduitViewModel(_produit)
                Me.EnvoieProduitActif = True
            End If
            _occupation = EnumsApplication.Occupation.Libre
        End Sub

        Private Sub BoutonsViewModel_BtnSupprimerClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles _boutonsViewModel.BtnSupprimerClick
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            If _occupation = EnumsApplication.Occupation.Occupe Then Exit Sub
            _occupation = EnumsApplication.Occupation.Occupe
            ' The sheet closes only when the controller reports that the product was deleted.
            If _produitController.SupprimerProduit(_produit.Snapshot) Then RaiseEvent Fermer()
            _occupation = EnumsApplication.Occupation.Libre
        End Sub

        ''' <summary>
        ''' Modifie l'affichage pour que le bouton 'Enregistrer' soit visible.
        ''' </summary>
        Private Sub ProduitProduitChanged() Handles _produit.ProduitChanged, _nomProduitViewModel.ProduitChanged, _proprietesRationViewModel.ProduitChanged, _paramMineralViewModel.ProduitChanged, _proprietesTechnicienViewModel.ProduitChanged
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Me.ValiderModifications()
        End Sub

        Private Sub _parametresMineralViewModel_Valider(mineral As MineralProprietes) Handles _ParametresMinerauxRationViewModel.Valider
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' Replaces the product's mineral properties with the edited clone, then re-evaluates
            ' Save and hides the dialog.
            _produit.MineralProprietes = mineral
            ValiderModifications()
            AfficheParametresMineral = Visibility.Collapsed
        End Sub

        Private Sub _parametresMineralViewModel_Fermer() Handles _ParametresMinerauxRationViewModel.Fermer
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            AfficheParametresMineral = Visibility.Collapsed
        End Sub

        Private Sub _produit_CategorieChanged() Handles _produit.CategorieChanged
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' Category-dependent children are updated first, then everything refreshes, and Save
            ' visibility is checked last.
            RafraichitCatégorie()
            Me.Rafraichit()
            ValiderModifications()
        End Sub

        Private Sub _envoieProduitViewModel_Valider() Handles _envoieProduitViewModel.Valider
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            EnvoieProduitActif = False
        End Sub

        Private Sub _envoieProduitViewModel_Fermer() Handles _envoieProduitViewModel.Fermer
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            EnvoieProduitActif = False
        End Sub

        Private Sub _model_AfficheVerrou(produit As ProduitSnapshot) Handles _produitController.AfficheVerrou
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' A new lock view model is built for the reported product's code each time, and then
            ' shown.
            VerrouxViewModel = New VerrouxProduitsVM(produit.CodeProduit)
            VerrouxViewModel.Afficher()
        End Sub

        Private Sub _boutonsViewModel_BtnAjouterNutrimentClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles _boutonsViewModel.BtnAjouterNutrimentClick
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' Unlike the other button handlers, this one does not take the busy flag. The event is
            ' raised only after DemandeEnregistrement allows it.
            If DemandeEnregistrement() Then
                RaiseEvent AjouterNutrimentCalled()
            End If
        End Sub


        ''' <summary>
        ''' Each command below is created on first read and cached, and each uses
        ''' ModificationPossible as its enabling test.
        ''' </summary>
        Private _copieDepuis As ICommand

        Public ReadOnly Property CopieDepuisCommand() As ICommand
            Get
                If IsNothing(_copieDepuis) Then
                    _copieDepuis = New RelayCommand(AddressOf CopieDepuis, AddressOf ModificationPossible)
                End If
                Return _copieDepuis
            End Get
        End Property


        Private _creeUnProduitDepuis As ICommand

        Public ReadOnly Property CreeUnProduitDepuisCommand() As ICommand
            Get
                If IsNothing(_creeUnProduitDepuis) Then
                    _creeUnProduitDepuis = New RelayCommand(AddressOf CreeUnProduitDepuis, AddressOf ModificationPossible)
                End If
                Return _creeUnProduitDepuis
            End Get
        End Property

        Private _parametres As ICommand

        Public ReadOnly Property ParametresCommand() As ICommand
            Get
                If IsNothing(_parametres) Then
                    _parametres = New RelayCommand(AddressOf DemandeParametresMineral, AddressOf ModificationPossible)
                End If
                Return _parametres
            End Get
        End Property

        Private _categorie As ICommand

        Public ReadOnly Property AjouterCategorieCommand() As ICommand
            Get
                If IsNothing(_categorie) Then
                    _categorie = New RelayCommand(AddressOf AjouterCategorie, AddressOf ModificationPossible)
                End If
                Return _categorie
            End Get
        End Property

        Private _changerOrigine As ICommand
        Public ReadOnly Property ChangerOrigineCommand() As ICommand
            Get
                If IsNothing(_changerOrigine) Then
                    _changerOrigine = New RelayCommand(AddressOf ChangerOrigine, AddressOf ModificationPossible)
                End If
                Return _changerOrigine
            End Get
        End Property


        Private _detacher As ICommand
        Public ReadOnly Property DetacherCommand() As ICommand
            Get
                If IsNothing(_detacher) Then
                    _detacher = New RelayCommand(AddressOf Detacher, AddressOf ModificationPossible)
                End If
                Return _detacher
            End Get
        End Property
    End Class
End Namespace
