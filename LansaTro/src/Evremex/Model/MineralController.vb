' Keeps one mineral under edit in step with the reference lists and with the user's mix and
' formula choices. The constructors attach handlers to the mineral's formula, breeder and volume
' events and fill the lists through the repository. A formula change is routed by its kind: a base
' change reloads the formula list, filters the mixes and rebuilds the mix choice controls, and a
' mix change comes back through OnMixChanged. Two flags gate the flow: _statutChargement
' suppresses price updates until a constructor finishes, and _recuperationMineral makes the list
' loaders return early while GetEvremexByID fills the mineral. Shared functions create and delete
' minerals, and instance methods insert or update the mineral and its nutrients through the
' repository.
Imports System.Collections.Generic
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Forms
Imports LansaTro.Evremex.DAO
Imports LansaTro.Evremex.Model

Namespace Evremex.Model
''' <summary>
''' Controller for one MineralEvremex under edit. It loads the reference lists, keeps the mix
''' choices, formula, name and price in step with the mineral, and reports each change by name
''' through MineralChanged.
''' </summary>
Public Class MineralController

#Region "Declaration"

    ''' <summary>
    ''' The argument is a property name. Setters pass their own method name with "set_" removed, so
    ''' set_ListeBases gives "ListeBases". Other methods raise literal names such as "Prix",
    ''' "NbAnimaux", "ListeMixes" and "Presentation".
    ''' </summary>
    Public Event MineralChanged(name As String)
    ''' <summary>
    ''' Never replaced. GetEvremexByID and GetEvremexByFormule overwrite its fields, so the
    ''' handlers attached in the constructors stay on the edited object.
    ''' </summary>
    Private ReadOnly _mineralEvremex As MineralEvremex
    ''' <summary>
    ''' Compared by ModificationApportee to the current mineral. Only SauvegarderStatutMineral
    ''' assigns it.
    ''' </summary>
    Private _mineralEvremexInitialState As MineralEvremex
    ''' <summary>
    ''' Instance members use this repository for list loads, lookups and saves. Shared members use
    ''' their repository argument or the shared repositories instead.
    ''' </summary>
    Private ReadOnly _repository As LansaTro.Evremex.Repository.IEvremexRepository

    ''' <summary>
    ''' Kept in a field so both constructors attach the same delegate to Combinaison.FormuleChanged.
    ''' OnFormuleChanged receives the TypeChangement that the combination reports.
    ''' </summary>
    Dim propertyHandler As New Combinaison.FormuleChangedEventHandler(
           AddressOf OnFormuleChanged)

#End Region

#Region "Constructeurs"

    ''' <summary>
    ''' Constructeur par défaut pour les mineraux standards
    ''' </summary>
    ''' <param name="repository"></param>
    ''' <remarks></remarks>
    Sub New(repository As LansaTro.Evremex.Repository.IEvremexRepository)
        ' Only the base references are loaded here. The other lists stay Nothing and no snapshot
        ' is taken, so _mineralEvremexInitialState stays Nothing until SauvegarderStatutMineral
        ' is called.
        MyBase.New()

        Me._repository = repository
        ' The handlers below attach to this instance. Because the field is read-only, they stay
        ' attached for the controller's lifetime.
        Me._mineralEvremex = New MineralEvremex(repository)

        AddHandler Me._mineralEvremex.Combinaison.FormuleChanged, propertyHandler
        AddHandler Me._mineralEvremex.EleveurChanged, AddressOf OnEleveurChanged
        AddHandler Me._mineralEvremex.VolumeChanged, AddressOf OnVolumeChanged

        ' ListeFormules stays Nothing after this constructor. A later Mix1 formula change
        ' therefore returns at once, and other change kinds clear the formula before continuing.
        GetListeEvremexBaseReference()

        ' _statutChargement starts True from its field initializer, so MettreAJoursPrix does
        ' nothing until this point; after it, formula and volume changes recompute the price.
        Me._statutChargement = False
    End Sub

    ''' <summary>
    ''' Constructeur par défaut pour les mineraux standards
    ''' </summary>
    ''' <param name="mineralEvremex"></param>
    ''' <param name="repository"></param>
    ''' <remarks></remarks>
    Sub New(mineralEvremex As MineralEvremex, repository As LansaTro.Evremex.Repository.IEvremexRepository)
        MyBase.New()

        ' Or evaluates both tests, and either argument being Nothing throws before any handler is
        ' attached or list loaded.
        If IsNothing(mineralEvremex) Or IsNothing(repository) Then
            Throw New NullReferenceException()
        End If

        ' Set before the handlers are attached, so any formula or volume event raised by the loads
        ' below skips the price recomputation in MettreAJoursPrix.
        Me._statutChargement = True

        Me._mineralEvremex = mineralEvremex

        AddHandler Me._mineralEvremex.Combinaison.FormuleChanged, propertyHandler
        AddHandler Me._mineralEvremex.EleveurChanged, AddressOf OnEleveurChanged
        AddHandler Me._mineralEvremex.VolumeChanged, AddressOf OnVolumeChanged

        Me._repository = repository
        ' The load order matters. The mix list must exist before InitialiserChoixMixes passes
        ' _listeMixes to each ChoixMix. ChargerListeAteliers returns early without an Eleveur, and
        ' ChargerListeBases returns early without an Atelier. ChargerFormule needs the
        ' presentation list.
        ChargerListeMixes()
        ChargerListeEleveurs()
        ChargerListeAteliers()
        ChargerListeBases()
        ChargerVolume()
        ChargerListeConditionnement()
        ChargerListePresentation()
        GetListeEvremexBaseReference()

        ' Called directly with Base so that the formula list for the current base and atelier is
        ' loaded, the mixes are filtered against it, the choice controls are built and the formula
        ' is chosen, all before the snapshot.
        OnFormuleChanged(TypeChangement.Base)
        ' The snapshot is taken after the lists and formula are applied, so ModificationApportee
        ' compares later edits against this loaded state.
        SauvegarderStatutMineral()
        ' Sets the column count from the number of mixes, then reselects the formula.
        MettreAJoursMixes()

        Me._statutChargement = False
    End Sub

#End Region

#Region "Accesseurs"
    ''' <summary>
    ''' True from construction until the end of a constructor; while True, MettreAJoursPrix returns
    ''' without changing the price or raising "Prix".
    ''' </summary>
    Private _statutChargement As Boolean = True
    ''' <summary>
    ''' True only while GetEvremexByFormule assigns the formula's mixes; during that time
    ''' InitialiserChoixMixes returns without rebuilding the choice controls.
    ''' </summary>
    Private _chargementRegional As Boolean = False
    ''' <summary>
    ''' While set, every Charger method and GetListeEvremexBaseReference return without touching
    ''' the lists.
    ''' </summary>
    Private _recuperationMineral As Boolean = False

    Private _listeBases As List(Of Base)
    Public Property ListeBases() As List(Of Base)
        Get
            Return Me._listeBases
        End Get
        Set(value As List(Of Base))
            ' MineralChanged is raised only when FunctionsApplication.IsEquals reports a different
            ' value, so reassigning an equal list stays silent.
            If Not FunctionsApplication.IsEquals(Me._listeBases, value) Then
                Me._listeBases = value
                ' GetCurrentMethod inside the setter returns the accessor set_ListeBases, which
                ' RenvoieNomMethode turns into "ListeBases".
                OnMineralChanged(System.Reflection.MethodBase.GetCurrentMethod())
            End If
        End Set
    End Property

    Private _listeConditionnements As List(Of Conditionnement)
    Public Property ListeConditionnements() As List(Of Conditionnement)
        Get
            Return Me._listeConditionnements
        End Get
        Set(value As List(Of Conditionnement))
            If Not FunctionsApplication.IsEquals(Me._listeConditionnements, value) Then
                Me._listeConditionnements = value
                OnMineralChanged(System.Reflection.MethodBase.GetCurrentMethod())
            End If
        End Set
    End Property

    Private _listeEleveurs As List(Of Eleveur)
    Public Property ListeEleveurs() As List(Of Eleveur)
        Get
            Return Me._listeEleveurs
        End Get
        Set(value As List(Of Eleveur))
            ' No equality guard here, so every assignment raises MineralChanged, even one that
            ' repeats the current list. The same holds for ListeAteliers, ChoixMixes and
            ' ListeBasesReference.
            Me._listeEleveurs = value
            OnMineralChanged(System.Reflection.MethodBase.GetCurrentMethod())
        End Set
    End Property

    Private _listeAteliers As List(Of Atelier)
    Public Property ListeAteliers() As List(Of Atelier)
        Get
            Return Me._listeAteliers
        End Get
        Set(value As List(Of Atelier))
            Me._listeAteliers = value
            OnMineralChanged(System.Reflection.MethodBase.GetCurrentMethod())
        End Set
    End Property

    Private _choixMixes As List(Of ChoixMix)
    Public Property ChoixMixes() As List(Of ChoixMix)
        Get
            Return Me._choixMixes
        End Get
        Set(value As List(Of ChoixMix))
            ' Assigned by InitialiserChoixMixes. That method removes the SelectionChanged handlers
            ' from the previous controls before calling this setter.
            Me._choixMixes = value
            OnMineralChanged(System.Reflection.MethodBase.GetCurrentMethod())
        End Set
    End Property


    Private _listeBasesReference As List(Of EvremexBaseReference)
    Public Property ListeBasesReference() As List(Of EvremexBaseReference)
        Get
            Return Me._listeBasesReference
        End Get
        Set(value As List(Of EvremexBaseReference))
            Me._listeBasesReference = value
            OnMineralChanged(System.Reflection.MethodBase.GetCurrentMethod())
        End Set
    End Property


    Private _listeUsines As List(Of EvremexUsine)
    Public Property ListeUsines() As List(Of EvremexUsine)
        Get
            Return Me._listeUsines
        End Get
        Set(value As List(Of EvremexUsine))
            If Not FunctionsApplication.IsEquals(Me._listeUsines, value) Then
                Me._listeUsines = value
                OnMineralChanged(System.Reflection.MethodBase.GetCurrentMethod())
            End If
        End Set
    End Property

    Private _ListeVolume As List(Of Volume)
    Public Property ListeVolume() As List(Of Volume)
        Get
            Return Me._ListeVolume
        End Get
        Set(value As List(Of Volume))
            If Not FunctionsApplication.IsEquals(Me._ListeVolume, value) Then
                Me._ListeVolume = value
                OnMineralChanged(System.Reflection.MethodBase.GetCurrentMethod())
            End If
        End Set
    End Property

    Private _listePresentations As List(Of Presentation)
    Public Property ListePresentations() As List(Of Presentation)
        Get
            Return Me._listePresentations
        End Get
        Set(value As List(Of Presentation))
            If Not FunctionsApplication.IsEquals(Me._listePresentations, value) Then
                Me._listePresentations = value
                OnMineralChanged(System.Reflection.MethodBase.GetCurrentMethod())
            End If
        End Set
    End Property


    Private _listeFormules As List(Of Formule)
    Public Property ListeFormules() As List(Of Formule)
        Get
            Return Me._listeFormules
        End Get
        Set(value As List(Of Formule))
            If Not FunctionsApplication.IsEquals(Me._listeFormules, value) Then
                Me._listeFormules = value
                OnMineralChanged(System.Reflection.MethodBase.GetCurrentMethod())
            End If
        End Set
    End Property


    Private _listeMixes As List(Of Mix)
    Public Property ListeMixes() As List(Of Mix)
        Get
            Return Me._listeMixes
        End Get
        Set(value As List(Of Mix))
            If Not FunctionsApplication.IsEquals(Me._listeMixes, value) Then
                Me._listeMixes = value
                OnMineralChanged(System.Reflection.MethodBase.GetCurrentMethod())
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set to 2 when the mineral has more than three mixes and to 1 otherwise, then passed to each
    ''' Mix through SetQuantite.
    ''' </summary>
    Private _QuantiteColonnes As Integer
    Public Property QuantiteColonnes() As Integer
        Get
            Return Me._QuantiteColonnes
        End Get
        Set(value As Integer)
            If Not FunctionsApplication.IsEquals(Me._QuantiteColonnes, value) Then
                Me._QuantiteColonnes = value
                OnMineralChanged(System.Reflection.MethodBase.GetCurrentMethod())
            End If
        End Set
    End Property
#End Region

#Region "Fonctions Propres"
    ''' <summary>
    ''' Lance la création d'un nouveau mineral standard
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function CreerMineralEvremex(repository As LansaTro.Evremex.Repository.IEvremexRepository) As MineralEvremex
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' Returns a standalone mineral. No controller handlers are attached to it, and no lists
        ' are loaded for it.
        Return New MineralEvremex(repository) With {.IsEleveurPredefini = False}
    End Function

    ''' <summary>
    ''' Lance la création d'un nouveau mineral spécifique à chaque éleveur
    ''' </summary>
    ''' <param name="eleveur"></param>
    ''' <param name="atelier"></param>
    ''' <param name="codeRation"></param>
    ''' <remarks></remarks>
    Public Shared Function CreerMineralEvremex(repository As LansaTro.Evremex.Repository.IEvremexRepository, eleveur As Eleveur, atelier As Atelier,
                                    Optional codeRation As Integer? = Nothing) As MineralEvremex
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' CreeDepuisEleveur is True only when no ration code is given. For example, a codeRation
        ' of 12 gives False.
        Dim mineral = New MineralEvremex(repository) With {.CreeDepuisEleveur = IsNothing(codeRation),
                                                        .IsEleveurPredefini = True,
                                                        .Eleveur = eleveur}
        ' Atelier is set before the lookup below, which uses the same breeder and atelier pair to
        ' read the animal count.
        mineral.Combinaison.Atelier = atelier
        mineral.CodeRation = codeRation
        mineral.NbAnimaux = repository.EleveurRepository.GetNBAnimaux(eleveur, atelier)
        Return mineral
    End Function

    ''' <summary>
    ''' Renvois la liste des noms des images disponibles pour les presentations
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared Function RenvoieListeImage(repository As LansaTro.Evremex.Repository.IEvremexRepository) As List(Of String)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' Uses the repository argument, so it can be called without a controller instance.
        Return repository.FormuleRepository.RenvoieListeImage
    End Function

    ''' <summary>
    ''' Permet de quelle est la quantité de CDC du produit selectionné via Code_evremex_production
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared Function RenvoieQteCDCParProduction(code_production As Integer?) As Integer
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Try
            ' Any exception from the lookup returns 0, the same result as a production with an
            ' empty list.
            Return Repository.FormuleRegionalRepository.GetListeCDCParProduction(Val(code_production)).Count
        Catch ex As System.Exception
            Return 0
        End Try
    End Function

#End Region

#Region "Implementations"

    Public ReadOnly Property MineralEnCours() As MineralEvremex
        Get
            Return Me._mineralEvremex
        End Get
    End Property

    ''' <summary>
    ''' Fills the held mineral in place from the stored recipe parameters and returns it. When no
    ''' record is found, nothing is changed and the mineral comes back as it was. The flag makes
    ''' every list loader return early while the properties are overwritten.
    ''' </summary>
    Friend Function GetEvremexByID(codeRecetteParametres As Integer, Optional codeRation As Integer? = Nothing) As MineralEvremex
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        _recuperationMineral = True
        Dim mineral = Me._repository.RecetteRepository.GetElementById(codeRecetteParametres)

        If Not IsNothing(mineral) Then
            Me._mineralEvremex.IsNew = False
            Me._mineralEvremex.CodeParametre = mineral.Code_evremex_recette_parametres
            ' The recipe code comes from the standard recipe when it is set and from the regional
            ' recipe otherwise.
            If Not IsNothing(mineral.Code_evremex_recette) Then
                Me._mineralEvremex.CodeRecette = mineral.Code_evremex_recette
            Else
                Me._mineralEvremex.CodeRecette = mineral.Code_evremex_recette_regional
            End If
            Me._mineralEvremex.CreeDepuisEleveur = mineral.Cree_depuis_eleveur
            Me._mineralEvremex.CodeRation = codeRation
            Me._mineralEvremex.Affiche_produit = mineral.Affiche_produit
            Me._mineralEvremex.Commentaire = mineral.Commentaire
            ' Val converts the stored price into a number before it is assigned.
            Me._mineralEvremex.Prix = Val(mineral.Prix)
            Me._mineralEvremex.Nom = mineral.Nom

            ' récupération de l'éleveur et de l'atelier
            Me._mineralEvremex.Eleveur = BaseRepository.EleveurRepository.GetElementByCode(mineral.Code_eleveur, Declarations.CODE_TECHNICIEN_BASE, Declarations.CODE_REGION_BASE)
            ' The atelier must be set before ModeEmploi is read below, because that lookup uses
            ' Code_atelier.
            Me._mineralEvremex.Combinaison.Atelier = AtelierRepository.GetElementByCode(mineral.Code_atelier)
            Me._mineralEvremex.DateCalculPrix = mineral.Date_calcul_prix

            ' Both blocks can run. When both records are present, the regional values assigned
            ' second replace the standard ones.
            If Not IsNothing(mineral.EvremexRecetteX) Then
                Me._mineralEvremex.DateCreation = mineral.EvremexRecetteX.Date_creation
                Me._mineralEvremex.Combinaison.Base = Me._repository.BaseRepository.GetBaseByCode(mineral.EvremexRecetteX.Code_evremex_base)
                Me._mineralEvremex.Combinaison.Conditionnement = Me._repository.ConditionnementRepository.GetConditionnementByCode(mineral.EvremexRecetteX.Code_evremex_conditionnement)
                ' The standard path finds the volume by the record's Volume value. The regional
                ' path below finds it by the regional tonnage code.
                Me._mineralEvremex.Volume = Me._repository.VolumeRepository.GetVolumeByValeur(mineral.Volume)
            End If

            If Not IsNothing(mineral.EvremexRecetteRegionalX) Then
                Me._mineralEvremex.DateCreation = mineral.EvremexRecetteRegionalX.Date_creation
                Me._mineralEvremex.Combinaison.Base = Me._repository.BaseRepository.GetBaseByCode(mineral.EvremexRecetteRegionalX.Code_evremex_base_regional)
                Me._mineralEvremex.Combinaison.Conditionnement = Me._repository.ConditionnementRepository.GetConditionnementByCode(mineral.EvremexRecetteRegionalX.Code_evremex_conditionnement_regional)
                Me._mineralEvremex.Volume = Me._repository.VolumeRepository.GetVolumeByValeur(mineral.Code_evremex_tonnage_regional)
            End If
            ' Mixes are loaded by recipe code, encoded into a formula code by ListeMixesToCode,
            ' and that code plus the base code selects the formula.
            Me._mineralEvremex.Combinaison.Mixes = Me._repository.RecetteRepository.GetListMixesById(Me._mineralEvremex.CodeRecette)
            Dim codeFormule As Integer = EvremexFormulesModel.ListeMixesToCode(Me.MineralEnCours.Combinaison.Mixes)
            Me._mineralEvremex.Combinaison.Formule = Me._repository.FormuleRepository.GetFormule(_mineralEvremex.Combinaison.CodeBase, codeFormule)

            If Not IsNothing(Me._mineralEvremex.Combinaison.Formule) Then
                Me._mineralEvremex.Combinaison.Formule.Presentation = Me._repository.PresentationRepository.GetPresentation(Me._mineralEvremex.Combinaison.Formule.CodePresentation)
                ' The usage text depends on the atelier, the base and the formula code together.
                Me._mineralEvremex.Combinaison.Formule.ModeEmploi = Me._repository.FormuleRepository.GetModeEmploi(Me._mineralEvremex.Combinaison.Atelier.Code_atelier, Me._mineralEvremex.Combinaison.CodeBase, codeFormule).Valeur
            End If

            ' The name is rebuilt only after the base, mixes and formula are in place, because
            ' MettreAJourNom runs on the mineral with them set.
            Me._mineralEvremex.MettreAJourNom()
            ' récupération nbAnimaux
            Me.ChargerNbAnimaux()

            'Récupération des nutriments
            Me._mineralEvremex.Combinaison.ChargerListeNutriments()
        End If
        ' Cleared only after the animal count and nutrients are loaded, so no list loader runs at
        ' any point during the fill.
        _recuperationMineral = False
        Return Me._mineralEvremex
    End Function

    Friend Function GetEvremexByFormule(codeBase As Integer?, codeFormule As Integer?) As MineralEvremex
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' Either code missing returns Nothing without touching the held mineral.
        If IsNothing(codeBase) Or IsNothing(codeFormule) Then
            Return Nothing
        End If

        Dim formule = Me._repository.FormuleRepository.GetFormule(CInt(codeBase), CInt(codeFormule))

        If Not IsNothing(formule) Then
            Me._mineralEvremex.IsNew = False
            Me._mineralEvremex.Nom = formule.Nom
            ' A formula-based mineral gets the first common breeder, a blank atelier, a blank
            ' conditionnement and a blank volume, with both dates set to now.
            Me._mineralEvremex.Eleveur = BaseRepository.EleveurRepository.GetEleveurCommun().FirstOrDefault()
            Me._mineralEvremex.Combinaison.Atelier = New Atelier()
            Me._mineralEvremex.DateCreation = Date.Now
            Me._mineralEvremex.DateCalculPrix = Date.Now

            Me._mineralEvremex.Combinaison.Base = Me._repository.BaseRepository.GetBaseByCode(CInt(codeBase))
            Me._mineralEvremex.Combinaison.Formule = formule
            ' The presentation is fetched by code for the formula object just assigned. This needs
            ' a formula, which the enclosing test guarantees.
            Me._mineralEvremex.Combinaison.Formule.Presentation = Me._repository.PresentationRepository.GetPresentation(Me._mineralEvremex.Combinaison.Formule.CodePresentation)
            Me._mineralEvremex.Combinaison.Conditionnement = New Conditionnement()

            ' Keeps InitialiserChoixMixes from rebuilding the choice controls while the formula's
            ' own mixes are assigned.
            _chargementRegional = True
            Me._mineralEvremex.Combinaison.Mixes = Me._repository.FormuleRepository.GetListMixesFormule(CInt(codeBase), CInt(codeFormule))
            _chargementRegional = False
            Me._mineralEvremex.Volume = New Volume()
            Me._mineralEvremex.Combinaison.ChargerListeNutriments()
        End If

        Return Me._mineralEvremex
    End Function

    ''' <summary>
    ''' Permet de capturer les changements qui ont été fait lorsque l'on passe par une autre fenetre et que l'on veut sauvegarder
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ValiderChoixAtelier()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' Run after the atelier changes on an existing mineral: bases are reloaded, and the animal
        ' count is read again for the new breeder and atelier pair.
        ChargerListeBases()
        GetListeUsine()
        ChargerNbAnimaux()
    End Sub

    ''' <summary>
    ''' Permet de garder chargé le statut initial pour voir s'il y a eu modification avant enregistrement
    ''' à utiliser surtout pour le renommage au niveau de la page principale
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub SauvegarderStatutMineral()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' Takes the snapshot through the mineral's Clone method.
        Me._mineralEvremexInitialState = CType(Me._mineralEvremex.Clone(), MineralEvremex)
    End Sub

    ''' <summary>
    ''' Verifie si le statut est différent de l'instance chargée jusqu'à présent
    ''' </summary>
    ''' <remarks></remarks>
    Public Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' Returns True when EstIdentique finds the mineral different from the last snapshot.
        Return Not Me._mineralEvremex.EstIdentique(Me._mineralEvremexInitialState)
    End Function

    ''' <summary>
    ''' Permet d'ajouter un mineral dans les tables
    ''' </summary>
    ''' <remarks></remarks>
    Public Function AjouterElement() As Boolean
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' Nothing is written unless Valider passes. When RemplacerRecette is set, the insert
        ' becomes an update of the existing recipe.
        If Me._mineralEvremex.Valider Then
            If Me._mineralEvremex.RemplacerRecette Then
                Return Me.ModifierElement
            Else
                ' Nutrients are saved only after the recipe insert succeeds. Their result is not
                ' checked, and True is returned either way.
                If Me._repository.RecetteRepository.AjouterElement(Me._mineralEvremex) Then
                    'Sauvegarde nutriments
                    Me._repository.NutrimentsRepository.SauvegarderNutriments(Me._mineralEvremex)
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Permet de modifier un minéral existant
    ''' </summary>
    ''' <remarks></remarks>
    Public Function ModifierElement() As Boolean
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' AndAlso keeps the update from running when Valider fails. This path also saves the
        ' product, which the insert path does not.
        If Me._mineralEvremex.Valider AndAlso Me._repository.RecetteRepository.ModifierElement(Me._mineralEvremex) Then
            'Sauvegarde nutriments
            Me._repository.NutrimentsRepository.SauvegarderNutriments(Me._mineralEvremex)
            Me._repository.ProduitRepository.SauvegarderProduit(Me._mineralEvremex)
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Supprime un evremex
    ''' </summary>
    ''' <param name="codeParametres"></param>
    ''' <remarks></remarks>
    Public Shared Function SupprimerElement(codeParametres As Integer, Optional silence As Boolean = False, Optional supressionCalcul As Boolean = False, Optional codeRation As Integer? = Nothing) As Boolean
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Try
            Dim evremexRepository As LansaTro.Evremex.Repository.IEvremexRepository = EvremexService.RenvoieRepository
            ' Read through the shared Repository before anything is deleted. An exception here
            ' goes to the Catch and returns False.
            Dim mineralEvremex = Repository.RecetteMondialRepository.GetParametresByCode(codeParametres)

            ' With a ration code of 0 or more and a displayed product, True is returned and
            ' nothing is deleted. With codeRation Nothing, the comparison yields Nothing, which If
            ' treats as False, so this shortcut is skipped.
            If codeRation >= 0 AndAlso mineralEvremex.Affiche_produit Then
                Return True
            End If


            ' From here on, -1 stands for "no ration", both for the silence rule below and for
            ' IsEvremexSupprimable.
            If IsNothing(codeRation) Then
                codeRation = -1
            End If
            ' Any ration code of 0 or more forces silence, so deleting through a ration shows no
            ' success or refusal message.
            If codeRation >= 0 Then
                silence = True
            End If

            ' True is returned only when the nutrients and the recipe were deleted. False is
            ' returned for a mineral refused because a calculation uses it, for a failed nutrient
            ' or recipe delete, or when an exception was caught and pending inserts and deletes
            ' were discarded.
            Dim supprime As Boolean = False
            ' The ration code is passed as the calculation code, and -1 stands for none.
            If IsEvremexSupprimable(codeParametres, codeRation) Then
                ' Nutrients are deleted before the recipe. If the nutrient delete fails, the
                ' method shows no message and returns False.
                If Repository.NutrimentsMondialRepository.SupprimerNutriments(mineralEvremex.Code_evremex_recette_parametres) Then
                    If evremexRepository.RecetteRepository.SupprimerRecetteParID(codeParametres, codeRation) Then
                        supprime = True
                        If Not silence Then
                            FunctionsApplication.MsgBox((GestionTraduction.Traduire("Suppression effectuée.", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant)), MsgBoxStyle.OkOnly, Nothing)
                        End If
                    Else
                        ' This failure message is shown even in silent mode.
                        FunctionsApplication.MsgBox(GestionTraduction.Traduire("Impossible de supprimer ", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant), MsgBoxStyle.OkOnly, Nothing)
                    End If
                End If
            Else
                If Not silence Then
                    ' The refusal wording depends on which application is running.
                    If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic() Then
                        FunctionsApplication.MsgBox(GestionTraduction.TraduireIcownic("Impossible de supprimer ce minéral, ") & vbNewLine & GestionTraduction.Traduire("un calcul au moins en fait partie !", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant), MsgBoxStyle.OkOnly, Nothing)
                    Else
                        FunctionsApplication.MsgBox(GestionTraduction.TraduireCaltalin("Impossible de supprimer ce EvreMex, ") & vbNewLine & GestionTraduction.Traduire("un calcul au moins en fait partie !", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant), MsgBoxStyle.OkOnly, Nothing)
                    End If
                End If
            End If

            Return supprime
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodInfo.GetCurrentMethod)
            ' The exception is logged, pending inserts and deletes are discarded, and the method
            ' falls through to return False.
            GestionBase.DiscardInsertsAndDeletes()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Renvois si le evremex est supprimable ( aucun calcul le concernant )
    ''' </summary>
    ''' <param name="codeParametres"></param>
    ''' <param name="codeCalcul"></param>
    ''' <remarks></remarks>
    Private Shared Function IsEvremexSupprimable(codeParametres As Integer, Optional codeCalcul As Integer = -1) As Boolean
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' Delegates the check to the shared calculation repository.
        Return LansaTro.CalculRepository.IsEvremexSupprimable(codeParametres, codeCalcul)
    End Function

    ''' <summary>
    ''' Permet de charger le nb_animaux dans le paramètre
    ''' </summary>
    ''' <remarks></remarks>
    Public Function ChargerNbAnimaux() As Boolean
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' Reads the count for the current breeder and atelier. It raises "NbAnimaux" and returns
        ' True whenever it completes.
        Me._mineralEvremex.NbAnimaux = _repository.EleveurRepository.GetNBAnimaux(_mineralEvremex.Eleveur, _mineralEvremex.Combinaison.Atelier)
        RaiseEvent MineralChanged("NbAnimaux")
        Return True
    End Function

    ''' <summary>
    ''' Sauvegarde nb_animaux
    ''' </summary>
    ''' <remarks></remarks>
    Public Function SauvegarderNbAnimaux() As Boolean
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' SetNBAnimaux logs a failed save and passes it on; False then tells the caller.
        Try
            ' The count saved is whatever NbAnimaux holds now, whether it was loaded by
            ' ChargerNbAnimaux or edited since.
            Me._repository.EleveurRepository.SetNBAnimaux(Me._mineralEvremex.Eleveur, Me._mineralEvremex.Combinaison.Atelier, _mineralEvremex.NbAnimaux)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Private Sub ChargerListeConditionnement()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        If _recuperationMineral Then
            Exit Sub
        End If
        ' Shared loader pattern, also used for bases, volumes, breeders and ateliers. The current
        ' selection's code is remembered, or -1 when there is none, and the list is reloaded. A
        ' single-entry list selects that entry. Otherwise, a code of 0 or more reselects the
        ' matching object from the new list, so the mineral holds an instance from the list. An
        ' empty list or no match leaves the selection unchanged.
        Dim code = -1
        If Not IsNothing(Me._mineralEvremex.Combinaison.Conditionnement) Then
            code = Me._mineralEvremex.Combinaison.Conditionnement.Code
        End If
        Me.ListeConditionnements = Me._repository.ConditionnementRepository.GetListeConditionnement
        If Me.ListeConditionnements.Count = 1 Then
            Me._mineralEvremex.Combinaison.Conditionnement = Me.ListeConditionnements.FirstOrDefault
        ElseIf code >= 0 Then
            For Each cdt As Conditionnement In Me.ListeConditionnements
                If cdt.Code = code Then
                    Me._mineralEvremex.Combinaison.Conditionnement = cdt
                    Exit Sub
                End If
            Next
        End If
    End Sub

    Private Sub ChargerListeBases()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' Without an Atelier the base list is not loaded at all, which is why the constructor
        ' loads ateliers first.
        If IsNothing(Me._mineralEvremex.Combinaison.Atelier) OrElse _recuperationMineral Then
            Exit Sub
        End If
        Dim code = -1
        If Not IsNothing(Me._mineralEvremex.Combinaison.Base) Then
            code = Me._mineralEvremex.Combinaison.Base.Code
        End If
        ' Uses the same reselection rule as ChargerListeConditionnement, matching on Base.Code.
        Me.ListeBases = Me._repository.BaseRepository.GetListeBasesUtilise()
        If Me.ListeBases.Count = 1 Then
            Me._mineralEvremex.Combinaison.Base = Me.ListeBases.FirstOrDefault
        ElseIf code >= 0 Then
            For Each bs As Base In Me.ListeBases
                If bs.Code = code Then
                    Me._mineralEvremex.Combinaison.Base = bs
                    Exit Sub
                End If
            Next
        End If
    End Sub

    Private Sub ChargerListeMixes()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        If _recuperationMineral Then
            Exit Sub
        End If
        ' No reselection here; the mineral's own mixes are left untouched.
        Me.ListeMixes = Me._repository.FormuleRepository.GetListMixes
    End Sub

    Private Sub GetListeUsine()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
    End Sub

    Private Sub ChargerVolume()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        If _recuperationMineral Then
            Exit Sub
        End If
        Dim code = -1
        If Not IsNothing(Me._mineralEvremex.Volume) Then
            code = Me._mineralEvremex.Volume.Code
        End If
        ' Volumes are reselected by Volume.Code.
        Me.ListeVolume = Me._repository.VolumeRepository.GetListeVolumes
        If Me.ListeVolume.Count = 1 Then
            Me._mineralEvremex.Volume = Me.ListeVolume.FirstOrDefault
        ElseIf code >= 0 Then
            For Each vl As Volume In Me.ListeVolume
                If vl.Code = code Then
                    Me._mineralEvremex.Volume = vl
                    Exit Sub
                End If
            Next
        End If
    End Sub

    Private Sub ChargerListeEleveurs()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        If _recuperationMineral Then
            Exit Sub
        End If
        Dim code = -1
        If Not IsNothing(Me._mineralEvremex.Eleveur) Then
            code = Me._mineralEvremex.Eleveur.Code_eleveur
        End If
        ' Breeders are reselected by Code_eleveur.
        Me.ListeEleveurs = Me._repository.EleveurRepository.ChargerListeEleveursEvremex()
        If Me.ListeEleveurs.Count = 1 Then
            Me._mineralEvremex.Eleveur = Me.ListeEleveurs.FirstOrDefault
        ElseIf code >= 0 Then
            For Each eleveur As Eleveur In Me.ListeEleveurs
                If eleveur.Code_eleveur = code Then
                    Me._mineralEvremex.Eleveur = eleveur
                    Exit Sub
                End If
            Next
        End If
    End Sub

    Private Sub ChargerListeAteliers()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' The atelier list depends on the breeder code, so it cannot be loaded without an Eleveur.
        If IsNothing(Me._mineralEvremex.Eleveur) OrElse _recuperationMineral Then
            Exit Sub
        End If
        Dim code = -1
        If Not IsNothing(Me._mineralEvremex.Combinaison.Atelier) Then
            code = Me._mineralEvremex.Combinaison.Atelier.Code_atelier
        End If
        ' Called again by OnEleveurChanged whenever the breeder changes, and the previous atelier
        ' is kept only if its code is in the new breeder's list.
        Me.ListeAteliers = Me._repository.EleveurRepository.ChargerListeAteliers(Me._mineralEvremex.Eleveur.Code_eleveur)
        If Me.ListeAteliers.Count = 1 Then
            Me._mineralEvremex.Combinaison.Atelier = Me.ListeAteliers.FirstOrDefault
        ElseIf code >= 0 Then
            For Each atlr As Atelier In Me.ListeAteliers
                If atlr.Code_atelier = code Then
                    Me._mineralEvremex.Combinaison.Atelier = atlr
                    Exit Sub
                End If
            Next
        End If
    End Sub

    Public Sub GetListeEvremexBaseReference()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        If _recuperationMineral Then
            Exit Sub
        End If
        ' The only list loaded by both constructors.
        Me.ListeBasesReference = Me._repository.NutrimentsRepository.GetListBaseReference()
    End Sub

    Private Sub ChargerListePresentation()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        If _recuperationMineral Then
            Exit Sub
        End If
        ' ChargerFormule needs this list as well as the formula list before it assigns a formula.
        Me.ListePresentations = Me._repository.PresentationRepository.GetListePresentation()
    End Sub

    Private Sub ChargerListeFormules()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        If _recuperationMineral Then
            Exit Sub
        End If
        ' The formula list depends on the current base and atelier, and InitialiserBase reloads it
        ' after a base change.
        ListeFormules = _repository.FormuleRepository.GetListeFormules(_mineralEvremex.Combinaison.Base, _mineralEvremex.Combinaison.Atelier)
    End Sub

    ''' <summary>
    ''' Runs for each FormuleChanged event of the combination, and once directly from the second
    ''' constructor with Base.
    ''' </summary>
    Private Sub OnFormuleChanged(typeChangement As TypeChangement)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Dim formule As Formule
        ' With no formula list, a Mix1 change stops here. Any other kind clears the formula and
        ' still goes on to the dispatch below.
        If IsNothing(ListeFormules) = True Then
            If typeChangement = TypeChangement.Mix1 Then
                Exit Sub
            End If
            _mineralEvremex.Combinaison.Formule = Nothing
        Else 'Formule est choisie selon sa base et la liste de ses mix
            ' The loop does not stop at a match, so the last formula whose CodeFormule equals
            ' RenvoieNomFormule wins. RenvoieNomFormule is evaluated again on each pass.
            For Each formule In ListeFormules
                If FunctionsApplication.IsEquals(formule.CodeFormule, RenvoieNomFormule()) Then
                    _mineralEvremex.Combinaison.Formule = formule
                End If
            Next
        End If

        ' On an existing mineral, an atelier change reloads bases and the animal count. A base
        ' change reloads formulas, filters mixes and rebuilds the choices. Every other kind only
        ' rebuilds the choices and the formula.
        Select Case typeChangement
            Case TypeChangement.Atelier
                If _mineralEvremex.IsNew = False Then
                    Me.ValiderChoixAtelier()
                End If
            Case TypeChangement.Base
                InitialiserBase()
            Case Else
                InitialiserMixes()
        End Select


        ' Name and price are refreshed for every change kind that reaches this point; the price
        ' step does nothing during construction.
        _mineralEvremex.MettreAJourNom()
        MettreAJoursPrix()
    End Sub

    Private Sub OnVolumeChanged()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' A volume change affects only the price, not the formula or the mix choices.
        MettreAJoursPrix()
    End Sub

    ''' <summary>
    ''' Permet de savoir quelle formule est choisie selon sa base et la liste de ses mix
    ''' </summary>
    ''' <remarks></remarks>
    Private Function RenvoieNomFormule() As Long
        ' Builds a Long by appending the sorted mix codes as text and padding with zeros up to
        ' MaxMixes positions. With MaxMixes at 4 and mixes 7 and 3, sorting gives 3, 7 and the
        ' value grows 3, 37, 370, 3700. The leading zero from the start value disappears when the
        ' text converts back to a number.
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Dim listCodeMix As New List(Of Integer)
        Dim CodeFormule As Long = Nothing

        If IsNothing(Me._mineralEvremex.Combinaison.Mixes) Then
            ' Returning Nothing from a Long function gives 0.
            Return Nothing
        End If

        For Each mix As Mix In Me._mineralEvremex.Combinaison.Mixes
            If Not IsNothing(mix) Then
                ' Empty mix slots are skipped, so only real mixes take positions before the zero
                ' padding.
                listCodeMix.Add(mix.Code)
            End If
        Next

        'Tri par code_mix : Croissant
        listCodeMix.Sort()

        For index = 0 To ConfigMineral.MaxMixes - 1
            If listCodeMix.Count > index Then
                ' Codes are appended as text, so a multi-digit code takes several digits. With 4
                ' positions, mixes 3 and 12 give 3, 312, 3120, 31200.
                CodeFormule = CodeFormule & listCodeMix(CInt(index))
            Else
                CodeFormule = CodeFormule & 0
            End If
        Next

        Return CodeFormule
    End Function

    Private Sub MettreAJoursPrix()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' During construction the stored price is kept as loaded instead of being recalculated.
        If _statutChargement Then
            Exit Sub
        End If
        ' The price is recomputed from the mineral's current state, and "Prix" is raised after the
        ' assignment.
        Me._mineralEvremex.Prix = Me._mineralEvremex.RenvoiePrix()
        RaiseEvent MineralChanged("Prix")
    End Sub

    Private Sub OnEleveurChanged()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' The atelier list is reloaded for the new breeder so the atelier choice matches that
        ' breeder.
        Me.ChargerListeAteliers()
    End Sub

    Private Sub OnMineralChanged(nomMethode As System.Reflection.MethodBase)
        RaiseEvent MineralChanged(RenvoieNomMethode(nomMethode.Name))
    End Sub

    Private Function RenvoieNomMethode(nomMethode As String) As String
        ' Only the "set_" prefix of accessor names is removed; any other name passes through
        ' unchanged.
        nomMethode = Strings.Replace(nomMethode, "set_", "")
        Return nomMethode
    End Function


#Region "Manipulation DesChoixMixes"
    Private Sub InitialiserBase()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' Nothing is rebuilt without a base, because ChoixMix and ChargerFormule both use it.
        If IsNothing(Me.MineralEnCours.Combinaison.Base) Then
            Exit Sub
        End If

        'chargement Formules de l'eleveur concernés.
        'chargement Formules présentes dans la table nutrition.
        'Intersection des deux par base & version.
        Me.ChargerListeFormules()

        'Validation des choix A Savoir Cohérence avec la base
        Me.ValiderChoixMixes()
        'Affectation de la liste des mix possible aux ChoixMix à disposition ( 4 mix a distribuer en 3 colonne )
        Me.InitialiserChoixMixes()
        'Charge la formule enregistré en DB pour ces choix de base et de mix.
        Me.ChargerFormule()
    End Sub
    Private Sub InitialiserMixes()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        If IsNothing(Me.MineralEnCours.Combinaison.Base) Then
            Exit Sub
        End If
        'Affectation de la liste des mix possible aux ChoixMix à disposition ( 4 mix a distribuer en 3 colonne )
        Me.InitialiserChoixMixes()
        'Charge la formule enregistré en DB pour ces choix de base et de mix.
        Me.ChargerFormule()
    End Sub

    ''' <summary>
    ''' Keeps a mix only if its code appears in at least one formula of ListeFormules, and keeps the
    ''' mixes in their original order. This runs after ChargerListeFormules, so the check uses the
    ''' formulas for the new base.
    ''' </summary>
    Private Sub ValiderChoixMixes()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        'On regarde s'il a eu des changements qui demande une suppression d'un choix de mixes
        'A Savoir Cohérence avec la base

        'Liste des Mix au niveau de la base de donnée (tables nutrition)
        If Not IsNothing(Me.MineralEnCours.Combinaison.Mixes) Then
            Dim codeMix As New List(Of Mix)
            ' Les mix du evremex
            For Each mix As Mix In Me.MineralEnCours.Combinaison.Mixes
                Dim valide = False
                ' Toutes les formules
                For Each formule As Formule In Me.ListeFormules
                    ' Toutes les mix de chaque formule
                    For Each m In formule.ListeMixes
                        If m.Code = mix.Code Then
                            valide = True
                            Exit For
                        End If
                    Next
                    If valide Then
                        Exit For
                    End If
                Next
                If valide Then
                    codeMix.Add(mix)
                End If
            Next
            ' A new list replaces the old one, even when every mix was kept.
            Me.MineralEnCours.Combinaison.Mixes = codeMix
        End If
    End Sub

    Private Sub InitialiserChoixMixes()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' Skipped while GetEvremexByFormule assigns mixes, so the controls are not rebuilt against
        ' the formula list then in place.
        If (_chargementRegional = True) Then
            Exit Sub
        End If
        '4 contrôles ChoixMix permettant de choisir 1 Mix max chacun
        Try
            Dim choixMixes As New List(Of ChoixMix)

            If Not IsNothing(Me.ListeFormules) Then
                ' Holds the codes of the mixes chosen in earlier controls, appended as digits. For
                ' example, 3 then 7 gives 37. Each ChoixMix uses it to offer only choices that
                ' continue a possible formula.
                Dim codeCombinationPrecedente As Integer = 0
                Dim quantiteMixesSelectionne As Integer = 0
                Dim mixesInitiaux As List(Of Mix) = Nothing

                If Not IsNothing(Me.MineralEnCours.Combinaison.Mixes) Then
                    quantiteMixesSelectionne = Me.MineralEnCours.Combinaison.Mixes.Count
                    ' A copy is iterated because the Remove below changes Combinaison.Mixes during
                    ' the loop.
                    mixesInitiaux = New List(Of Mix)(Me.MineralEnCours.Combinaison.Mixes)
                End If
                ' The loop stops once the index reaches the number of selected mixes. One empty
                ' control therefore follows the last chosen one: two selected mixes give controls
                ' at positions 0, 1 and 2, and no selection gives a single control.
                For boucle = 0 To ConfigMineral.MaxMixes - 1
                    Dim mixChoisi As Mix = Nothing
                    If Not IsNothing(mixesInitiaux) AndAlso mixesInitiaux.Count > boucle Then
                        mixChoisi = mixesInitiaux.Item(boucle)
                    End If

                    ' Chargement ChoixMix n
                    Dim c As New ChoixMix(Me.MineralEnCours.Combinaison.Base, ListeFormules, Me._listeMixes, codeCombinationPrecedente, boucle, mixChoisi)
                    choixMixes.Add(c)
                    ' A mix its control cannot offer at this position is dropped from the
                    ' mineral's mixes.
                    If c.ChoixDisponible = False AndAlso Not IsNothing(mixChoisi) Then
                        Me.MineralEnCours.Combinaison.Mixes.Remove(mixChoisi)
                    End If

                    'préparation combination Formule Possible
                    If Not IsNothing(mixChoisi) Then
                        ' Integer concatenation through text. From 0, appending code 3 gives 3,
                        ' and then appending code 7 gives 37.
                        codeCombinationPrecedente = codeCombinationPrecedente & mixChoisi.Code
                    End If
                    If quantiteMixesSelectionne <= boucle Then
                        Exit For
                    End If
                Next
            End If
            ' Old controls lose their handler before the list is replaced, so a discarded control
            ' no longer triggers OnMixChanged.
            If Not IsNothing(Me.ChoixMixes) Then
                For Each choixMix As ChoixMix In Me.ChoixMixes
                    RemoveHandler choixMix.SelectionChanged, AddressOf OnMixChanged
                Next
            End If
            Me.ChoixMixes = choixMixes
            For Each choixMix As ChoixMix In Me.ChoixMixes
                AddHandler choixMix.SelectionChanged, AddressOf OnMixChanged
            Next

            ' Raised after the setter's "ChoixMixes" notice, so a view can refresh its mix display
            ' from the rebuilt list.
            RaiseEvent MineralChanged("ListeMixes")
        Catch ex As System.Exception
            ' Errors are logged and not rethrown. If the failure happens before the assignment,
            ' ChoixMixes keeps the previous controls.
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Runs when any choice control changes its selection. It rebuilds the mineral's mixes from the
    ''' controls' chosen mixes in control order, then rebuilds the controls and the formula for the
    ''' new combination.
    ''' </summary>
    Private Sub OnMixChanged()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Try
            If Not IsNothing(Me.ChoixMixes) Then
                Dim mixes As New List(Of Mix)
                For Each choixMix As ChoixMix In Me.ChoixMixes
                    If Not IsNothing(choixMix) AndAlso Not IsNothing(choixMix.MixChoisi) Then
                        mixes.Add(choixMix.MixChoisi)
                    End If
                Next
                Me.MineralEnCours.Combinaison.Mixes = mixes
                ' Four or more mixes use two columns, and up to three use one; each mix then gets
                ' that count through SetQuantite.
                If Me.MineralEnCours.Combinaison.Mixes.Count > 3 Then
                    Me.QuantiteColonnes = 2
                Else
                    Me.QuantiteColonnes = 1
                End If
                For Each mix As Mix In Me.MineralEnCours.Combinaison.Mixes
                    mix.SetQuantite(Me.QuantiteColonnes)
                Next

            Else
                Me.MineralEnCours.Combinaison.Mixes = New List(Of Mix)
            End If
            ' Rebuilding here can add the next empty control, or drop a mix that its position no
            ' longer allows.
            InitialiserChoixMixes()
            ChargerFormule()
            RaiseEvent MineralChanged("ListeMixes")
        Catch ex As System.Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
        End Try
    End Sub

    Private Sub MettreAJoursMixes()
        ' Same column rule as OnMixChanged, applied without rebuilding the choice controls.
        If Not IsNothing(Me.MineralEnCours.Combinaison.Mixes) Then
            If Me.MineralEnCours.Combinaison.Mixes.Count > 3 Then
                Me.QuantiteColonnes = 2
            Else
                Me.QuantiteColonnes = 1
            End If
            For Each mix As Mix In Me.MineralEnCours.Combinaison.Mixes
                mix.SetQuantite(Me.QuantiteColonnes)
            Next
        End If
        ChargerFormule()
    End Sub

    Private Sub ChargerFormule()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' Does nothing until both the formula list and the presentation list are loaded. The
        ' base's Code is read below, so a base must be set by then.
        If Not IsNothing(Me._listeFormules) AndAlso Not IsNothing(Me._listePresentations) Then
            ' ListeMixesToCode converts the current mixes into the formula code searched for in
            ' the loaded list.
            Dim codeFormule As Integer = EvremexFormulesModel.ListeMixesToCode(Me.MineralEnCours.Combinaison.Mixes)

            'Recuperation de la formule dans la liste déjà chargée
            Me.MineralEnCours.Combinaison.Formule = Nothing
            ' The formula is cleared first, so when no formula matches both the base code and the
            ' formula code, the mineral ends up with no formula.
            For Each fml As Formule In Me._listeFormules
                If (fml.CodeBase = Me.MineralEnCours.Combinaison.Base.Code) And (fml.CodeFormule = codeFormule) Then
                    Me.MineralEnCours.Combinaison.Formule = fml
                    Exit For
                End If
            Next

            'chargement du code présentation
            If Not (IsNothing(Me.MineralEnCours.Combinaison.Formule)) Then
                ' The presentation is looked up in the loaded list rather than in the repository.
                ' If no code matches, the formula keeps its previous Presentation.
                For Each prs As Presentation In Me._listePresentations
                    If (prs.Code = Me.MineralEnCours.Combinaison.Formule.CodePresentation) Then
                        Me.MineralEnCours.Combinaison.Formule.Presentation = prs
                        Exit For
                    End If
                Next


                ' "Presentation" is raised whenever a formula was found, even if no presentation
                ' code matched.
                RaiseEvent MineralChanged("Presentation")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Renvois le produit correspondant au evremex créé
    ''' </summary>
    ''' <remarks></remarks>
    Friend Function GetProduitCree() As Produit
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Try
            Dim listeProduitEvremex = ProduitRepository.GetListeElementsMinerauxEvremex()
            ' The stored parameters are read again by CodeParametre, so the advice text and
            ' product price come from the saved record and not from the edited mineral.
            Dim evremexParam = Me._repository.RecetteRepository.GetElementById(MineralEnCours.CodeParametre)
            Dim produit = New Produit()
            For Each produitevremex As Produit In listeProduitEvremex
                ' Matches on base code and formula code. If no product matches, an empty new
                ' Produit is returned. An exception, for instance with no formula set, is logged
                ' and gives Nothing.
                If produitevremex.Code_evremex_base = Me.MineralEnCours.Combinaison.CodeBase And produitevremex.Code_evremex_formule = Me.MineralEnCours.Combinaison.Formule.CodeFormule Then
                    produit.CopyFrom(produitevremex)
                    produit.Nom = MineralEnCours.Nom
                    produit.Conseil_incorporation = evremexParam.Commentaire
                    produit.Prix_kg = evremexParam.PrixProduit
                    produit.PrixMs = False
                    ' The product keeps a reference to the stored parameters record it was built
                    ' from.
                    produit.EvremexEnCours = evremexParam
                    Exit For
                End If
            Next
            Return produit
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodInfo.GetCurrentMethod)
            Return Nothing
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Sauvegarde le prix calculé précedemment
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub SauvegarderPrixCalculer()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' Saves the mineral's current price through the recipe repository; the price is not
        ' recomputed first.
        Me._repository.RecetteRepository.SauvegarderPrixCalculer(MineralEnCours)
    End Sub

#End Region


End Class
End Namespace
