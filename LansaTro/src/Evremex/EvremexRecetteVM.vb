' Drives a recipe editing screen for one mineral: property setters write straight into the
' MineralController's current mineral, and change events from both the mineral and the controller
' come back through OnMineralChanged to refresh bindings and the Save button. The constructor
' builds the controller and calls InitialiserModel, which picks add or edit mode from IsNew; that
' mode sets the header and decides whether a save calls AjouterElement or ModifierElement. Clicks
' from the button bar lead to save, delete, price refresh, printing, PDF export and email, and the
' email sub-screen is shown and hidden through AfficheEcranEnvoie. Closing goes through
' BtnFermerClick or FermerurePossible, which may prompt to save, and ends in FermerViewModel
' raising Fermer. The Icownic flag switches headers, print layouts, visibility and whether a
' breeder-choice first step exists.
Imports System.Windows
Imports System.Windows.Input

Namespace Evremex
''' <summary>
''' View model of the Evremex recipe screen. Edits go to the controller's current mineral, and
''' _EcranEnCours (add or edit) decides the header, which save call is made and how closing prompts.
''' </summary>
Public Class EvremexRecetteVM
        Inherits MyBaseViewModel

#Region "Variables"

    ''' <summary>
    ''' Raised only by FermerViewModel, after the mineral's change handler has been detached.
    ''' </summary>
    Public Event Fermer()
    ''' <summary>
    ''' Raised at the end of ValiderAtelier, once the lists that depend on the chosen workshop have
    ''' been re-announced.
    ''' </summary>
    Public Event AtelierValider()
    ''' <summary>
    ''' Raised after a successful save in Icownic mode when the mineral's breeder is not predefined.
    ''' </summary>
    Public Event ViewModelOpenProduit()

    ''' <summary>
    ''' Set only through AfficherEcran, so the header always follows it; a successful add switches
    ''' it to MODIFICATION so that the next save updates instead of adding again.
    ''' </summary>
    Private _EcranEnCours As EnumsApplication.EtatEcran
    ''' <summary>
    ''' Holds the mineral being edited and all lookup lists; most properties below are thin
    ''' pass-throughs to it and keep no copy of their own.
    ''' </summary>
    Private ReadOnly _mineralController As Model.MineralController
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses in the action region bind its clicks; assigning a
    ''' new instance through BoutonsViewModel moves those handlers to the new object.
    ''' </summary>
    Private WithEvents _boutonsViewModel As New ButtonsAjoutEvremex
    ''' <summary>
    ''' WithEvents lets the Valider and Fermer handlers hide the email sub-screen whichever way it
    ''' ends.
    ''' </summary>
    Private WithEvents _envoieEmailViewModel As EnvoieEmailViewModel = New EnvoieEmailViewModel
    ''' <summary>
    ''' Raises no change notification; set to MineralASauvegarder after a save and to
    ''' MineralASupprimer after a delete, and FermerurePossible skips its prompt when the value is
    ''' MineralASauvegarder.
    ''' </summary>
    Private _statutMineral As StatutMineral
    Private _modificationPossible As Boolean
    Private _nbAnimauxDefini As Boolean
    ''' <summary>
    ''' Stays False until ValiderAtelier runs; while False, ModificationApportee reports no change,
    ''' so the Save button and close prompts stay quiet.
    ''' </summary>
    Private _estAtelierChoisi As Boolean = False
    Private _listeNutriments As List(Of DAO.EvremexRecetteParametresNutriment)
    Private _entete As String
    Private _afficheEcranEnvoie As Boolean = False

#End Region

#Region "Constructeur"
    ''' <summary>
    ''' The wait cursor covers the whole setup, including any controller work triggered by the
    ''' automatic workshop validation in InitialiserModel.
    ''' </summary>
    Public Sub New(ByVal mineralEvremex As Model.MineralEvremex, ByVal repository As Repository.IEvremexRepository)
        Mouse.OverrideCursor = Cursors.Wait
        _mineralController = New Model.MineralController(mineralEvremex, repository)
        ' Both handlers are attached before InitialiserModel, so any change event raised while
        ' initializing already reaches OnMineralChanged and updates the Save button.
        AddHandler _mineralController.MineralEnCours.MineralChanged, handler
        AddHandler _mineralController.MineralChanged, propertyHandler
        InitialiserModel()
        Mouse.OverrideCursor = Cursors.Arrow

    End Sub

#End Region

#Region "Propriétés"

    Public Property BoutonsViewModel As ButtonsAjoutEvremex
        Get
            Return _boutonsViewModel
        End Get
        Set(value As ButtonsAjoutEvremex)
            _boutonsViewModel = value
            OnPropertyChanged("BoutonsViewModel")
        End Set
    End Property

    Public Property EnvoieEmailViewModel As EnvoieEmailViewModel
        Get
            Return _envoieEmailViewModel
        End Get
        Set(value As EnvoieEmailViewModel)
            _envoieEmailViewModel = value
            OnPropertyChanged("EnvoieEmailViewModel")
        End Set
    End Property

    ''' <summary>
    ''' The equality check avoids a needless notification; EstEleveurChoisi is derived from this
    ''' value, so it is announced as well.
    ''' </summary>
    Public Property Eleveur() As Eleveur
        Get
            Return _mineralController.MineralEnCours.Eleveur
        End Get
        Set(ByVal value As Eleveur)
            If Not IsEquals(_mineralController.MineralEnCours.Eleveur, value) Then
                _mineralController.MineralEnCours.Eleveur = value
                OnPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod)
                OnPropertyChanged("EstEleveurChoisi")
            End If
        End Set
    End Property

    ''' <summary>
    ''' ValiderAtelierCommand can only execute while this value is set, so clearing it disables
    ''' workshop validation.
    ''' </summary>
    Public Property Atelier() As Atelier
        Get
            Return _mineralController.MineralEnCours.Combinaison.Atelier
        End Get
        Set(ByVal value As Atelier)
            If Not IsEquals(_mineralController.MineralEnCours.Combinaison.Atelier, value) Then

                _mineralController.MineralEnCours.Combinaison.Atelier = value
                OnPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod)
            End If

        End Set
    End Property

    ''' <summary>
    ''' No equality check here: every assignment raises a notification, even when the same base is
    ''' set again.
    ''' </summary>
    Public Property Base() As Model.Base
        Get
            Return _mineralController.MineralEnCours.Combinaison.Base
        End Get
        Set(ByVal value As Model.Base)
            _mineralController.MineralEnCours.Combinaison.Base = value
            OnPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod)
        End Set
    End Property

    Public Property Conditionnement() As Model.Conditionnement
        Get
            Return _mineralController.MineralEnCours.Combinaison.Conditionnement
        End Get
        Set(ByVal value As Model.Conditionnement)
            _mineralController.MineralEnCours.Combinaison.Conditionnement = value
            OnPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod)
        End Set
    End Property

    Public Property StatutMineral As StatutMineral
        Get
            Return _statutMineral
        End Get
        Set(value As StatutMineral)
            _statutMineral = value
        End Set
    End Property

    Public Property ModificationPossible As Boolean
        Get
            Return _modificationPossible
        End Get
        Set(value As Boolean)
            _modificationPossible = value
            OnPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod)
        End Set
    End Property

    Public Property NbAnimauxDefini As Boolean
        Get
            Return _nbAnimauxDefini
        End Get
        Set(value As Boolean)
            _nbAnimauxDefini = value
            OnPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod)
        End Set
    End Property

    ''' <summary>
    ''' True only in Icownic mode for a mineral not created from a breeder, meaning the screen has a
    ''' breeder-choice step before the recipe; the close logic uses it to decide between closing and
    ''' stepping back.
    ''' </summary>
    Public ReadOnly Property AfficheChoixEleveur As Boolean
        Get
            If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic AndAlso Not _mineralController.MineralEnCours.CreeDepuisEleveur Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' AfficheIcownic and AfficheCaltalin always return opposite visibilities, so exactly one of
    ''' the two variant areas is shown.
    ''' </summary>
    Public ReadOnly Property AfficheIcownic As Visibility
        Get
            If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property AfficheCaltalin As Visibility
        Get
            If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        End Get
    End Property

    Public ReadOnly Property EstEleveurChoisi() As Boolean
        Get
            Return Not IsNothing(Eleveur)
        End Get
    End Property

    ''' <summary>
    ''' Clearing the flag sends the user back to the workshop step: base, mixes, formula, name,
    ''' price, packaging, volume and the controller's mix choices are reset, while breeder and
    ''' workshop are kept. The button bar is refreshed in both directions so it matches the new
    ''' step.
    ''' </summary>
    Public Property EstAtelierChoisi As Boolean
        Get
            Return _estAtelierChoisi
        End Get
        Set(value As Boolean)
            If Not IsEquals(_estAtelierChoisi, value) Then
                _estAtelierChoisi = value
                If Not _estAtelierChoisi Then
                    _mineralController.MineralEnCours.Combinaison.Base = Nothing
                    _mineralController.MineralEnCours.Combinaison.Mixes = New List(Of Model.Mix)
                    _mineralController.MineralEnCours.Combinaison.Formule = Nothing
                    _mineralController.MineralEnCours.Nom = ""
                    _mineralController.MineralEnCours.Prix = 0
                    _mineralController.MineralEnCours.Combinaison.Conditionnement = Nothing
                    _mineralController.MineralEnCours.Volume = Nothing
                    _mineralController.ChoixMixes = New List(Of Model.ChoixMix)
                End If

                ' Runs on every real change of the flag, with the current mode, so the buttons
                ' follow both entering and leaving the recipe step.
                BoutonsViewModel.MiseAJourAffichageBoutonEvremex(_EcranEnCours, 0, EnumsApplication.Location.ELEVEUR, EstAtelierChoisi)
                OnPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod)
            End If
        End Set
    End Property

    Public ReadOnly Property EstBaseChoisi As Boolean
        Get
            Return Not IsNothing(_mineralController.MineralEnCours.Combinaison.Base)
        End Get
    End Property

    Public Property ListeNutriments As List(Of DAO.EvremexRecetteParametresNutriment)
        Get
            Return _listeNutriments
        End Get
        Set(value As List(Of DAO.EvremexRecetteParametresNutriment))
            _listeNutriments = value
            OnPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod)
        End Set
    End Property

    Public Property Entete As String
        Get
            Return _entete
        End Get
        Set(value As String)
            _entete = value
            OnPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod)
        End Set
    End Property

    ''' <summary>
    ''' Propriété permettant d'afficher l'écran d'envoi de pdf paar email.
    ''' </summary>
    Public Property AfficheEcranEnvoie As Boolean
        Get
            Return _afficheEcranEnvoie
        End Get
        Set(value As Boolean)
            _afficheEcranEnvoie = value
            OnPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod)
        End Set
    End Property

#End Region

#Region "Partie Mineral"

    ''' <summary>
    ''' Volume, Nom, Commentaire and NbAnimaux all call VerifierModifications before notifying, so
    ''' the Save button reflects the edit as soon as it is written; Prix and the combination
    ''' properties do not make that call themselves.
    ''' </summary>
    Public Property Volume As Model.Volume
        Get
            Return _mineralController.MineralEnCours.Volume
        End Get
        Set(value As Model.Volume)
            _mineralController.MineralEnCours.Volume = value
            VerifierModifications()
            OnPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod)
        End Set
    End Property

    Public Property Nom As String
        Get
            Return _mineralController.MineralEnCours.Nom
        End Get
        Set(value As String)
            _mineralController.MineralEnCours.Nom = value
            VerifierModifications()
            OnPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod)
        End Set
    End Property

    Public Property Commentaire As String
        Get
            Return _mineralController.MineralEnCours.Commentaire
        End Get
        Set(value As String)
            _mineralController.MineralEnCours.Commentaire = value
            VerifierModifications()
            OnPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod)
        End Set
    End Property

    Public Property NbAnimaux As Int32
        Get
            Return _mineralController.MineralEnCours.NbAnimaux
        End Get
        Set(value As Int32)
            _mineralController.MineralEnCours.NbAnimaux = value
            VerifierModifications()
            OnPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod)
        End Set
    End Property

    Public Property Prix As Single
        Get
            Return _mineralController.MineralEnCours.Prix

        End Get
        Set(value As Single)
            _mineralController.MineralEnCours.Prix = value
            OnPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod)
        End Set
    End Property

#End Region

#Region "Partie Combinaison"

    ''' <summary>
    ''' Stored on the controller, not on the mineral, and replaced by an empty list when the
    ''' workshop choice is cleared.
    ''' </summary>
    Public Property ChoixMixes As List(Of Model.ChoixMix)
        Get
            Return _mineralController.ChoixMixes
        End Get
        Set(value As List(Of Model.ChoixMix))
            _mineralController.ChoixMixes = value
            OnPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod)
        End Set
    End Property

    Public Property ListeMixes As List(Of Model.Mix)
        Get
            Return _mineralController.MineralEnCours.Combinaison.Mixes
        End Get
        Set(value As List(Of Model.Mix))
            _mineralController.MineralEnCours.Combinaison.Mixes = value
            OnPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod)
        End Set
    End Property

    Public Property ListeBasesReference As List(Of Model.EvremexBaseReference)
        Get
            Return _mineralController.ListeBasesReference
        End Get
        Set(value As List(Of Model.EvremexBaseReference))
            _mineralController.ListeBasesReference = value
            OnPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod)
        End Set
    End Property

    Public Property ListeBases As List(Of Model.Base)
        Get
            Return _mineralController.ListeBases
        End Get
        Set(value As List(Of Model.Base))
            _mineralController.ListeBases = value
            OnPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod)
        End Set
    End Property

    Public Property ListeUsines As List(Of DAO.EvremexUsine)
        Get
            Return _mineralController.ListeUsines
        End Get
        Set(value As List(Of DAO.EvremexUsine))
            _mineralController.ListeUsines = value
            OnPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod)
        End Set
    End Property

    Public Property ListeConditionnements As List(Of Model.Conditionnement)
        Get
            Return _mineralController.ListeConditionnements
        End Get
        Set(value As List(Of Model.Conditionnement))
            _mineralController.ListeConditionnements = value
            OnPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod)
        End Set
    End Property

    Public Property ListePresentations As List(Of Model.Presentation)
        Get
            Return _mineralController.ListePresentations
        End Get
        Set(value As List(Of Model.Presentation))
            _mineralController.ListePresentations = value
            OnPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod)
        End Set
    End Property

    Public Property ListeEleveurs As List(Of Eleveur)
        Get
            Return _mineralController.ListeEleveurs
        End Get
        Set(ByVal value As List(Of Eleveur))
            _mineralController.ListeEleveurs = value
            OnPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod)
        End Set
    End Property

    Public Property ListeAteliers As List(Of Atelier)
        Get
            Return _mineralController.ListeAteliers
        End Get
        Set(ByVal value As List(Of Atelier))
            _mineralController.ListeAteliers = value
            OnPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod)
        End Set
    End Property

    Public Property ListeVolume As List(Of Model.Volume)
        Get
            Return _mineralController.ListeVolume
        End Get
        Set(ByVal value As List(Of Model.Volume))
            _mineralController.ListeVolume = value
            OnPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod)
        End Set
    End Property

    Public Property QuantiteColonnes As Int32
        Get
            Return _mineralController.QuantiteColonnes
        End Get
        Set(ByVal value As Int32)
            _mineralController.QuantiteColonnes = value
            OnPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod)
        End Set
    End Property

#End Region

#Region "Partie Formule"

    ''' <summary>
    ''' Read-only and derived: Nothing whenever no formula has been chosen yet.
    ''' </summary>
    Public ReadOnly Property Presentation As Model.Presentation
        Get
            If Not IsNothing(_mineralController.MineralEnCours.Combinaison.Formule) Then
                Return _mineralController.MineralEnCours.Combinaison.Formule.Presentation
            Else
                Return Nothing
            End If
        End Get
    End Property

    Private _validerAtelierCommand As System.Windows.Input.ICommand
    ''' <summary>
    ''' Built on first read and reused afterwards; CanExecute is ValidationAtelierPossible, so the
    ''' command is only enabled once a workshop is set.
    ''' </summary>
    Public ReadOnly Property ValiderAtelierCommand As System.Windows.Input.ICommand
        Get
            If IsNothing(_validerAtelierCommand) Then
                _validerAtelierCommand = New RelayCommand(AddressOf ValiderAtelier, AddressOf ValidationAtelierPossible)
            End If
            Return _validerAtelierCommand
        End Get
    End Property

#End Region

#Region "Mehodes Publiques"

    ''' <summary>
    ''' Hands out the same mineral object the controller edits, so later changes made through this
    ''' view model are visible to the caller.
    ''' </summary>
    Public Function RenvoieMineral() As Model.MineralEvremex
        Return _mineralController.MineralEnCours
    End Function

    ''' <summary>
    ''' Tells a host whether the screen may close. Unlike BtnFermerClick, it never calls
    ''' FermerViewModel itself; it only saves or asks. Example: in Icownic mode for a mineral not
    ''' created from a breeder, answering No returns False because AfficheChoixEleveur is True.
    ''' </summary>
    Public Function FermerurePossible() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim result As Boolean = False


        ' result starts False, so any answer not matched below keeps the screen open.
        Select Case _EcranEnCours

            Case EnumsApplication.EtatEcran.CONSULTATION_LISTE
                'On peut fermer
                result = True

            Case EnumsApplication.EtatEcran.AJOUT, EnumsApplication.EtatEcran.MODIFICATION

                'Si l'origine n'est pas une sauvegarde
                If Me.StatutMineral <> StatutMineral.MineralASauvegarder Then

                    'Si une modification à été faite
                    If ModificationApportee() Then
                        Dim reponse = MessageBox.Show(GestionTraduction.Traduire("Voulez-vous enregistrer les modifications apportées  ?"), Declarations.NOM_APPLI_AFFICHAGE, MessageBoxButton.YesNoCancel)

                        Select Case reponse

                                'Ok, on enregistre puis on ferme
                            Case MessageBoxResult.Yes
                                If Not EnregistrerModifications() Then
                                    'Problème d'enregistrement
                                    result = False
                                Else
                                    result = True
                                End If

                            Case MessageBoxResult.Cancel
                                result = False

                                'Si modif apportée, si "No", on demande si l'on veut abandonner le minéral
                            Case MessageBoxResult.No
                                ' With a breeder-choice step, No keeps the screen open; without
                                ' one, No allows closing without saving.
                                result = Not AfficheChoixEleveur
                        End Select

                    Else
                        result = True

                    End If

                Else
                    'Si statut eleveurdièse on ferme automatiquement
                    result = True
                End If


            ' Any other screen mode closes without a prompt.
            Case Else
                result = True


        End Select

        Return result
    End Function
#End Region

#Region "Méthodes Privées"

    ''' <summary>
    ''' Both model events end here; the Save button is re-evaluated first, then the model's property
    ''' name is forwarded unchanged, so only view-model properties bearing that exact name are
    ''' refreshed.
    ''' </summary>
    Private Sub OnMineralChanged(name As String)
        VerifierModifications()
        Me.OnPropertyChanged(name)
    End Sub

    Private Sub OpenPageProduit()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        RaiseEvent ViewModelOpenProduit()
    End Sub

    ''' <summary>
    ''' Order matters: the mode is set first because the header and the button refresh read
    ''' _EcranEnCours, then the workshop is validated automatically when one is already set, as when
    ''' an existing mineral is opened.
    ''' </summary>
    Private Sub InitialiserModel()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        If _mineralController.MineralEnCours.IsNew Then
            AfficherEcran(EnumsApplication.EtatEcran.AJOUT)
            ' ModificationPossible is assigned again from the model's IsEvremexModifiable a few
            ' steps below, and that value is the one kept.
            Me.ModificationPossible = True
        Else
            AfficherEcran(EnumsApplication.EtatEcran.MODIFICATION)
        End If

        'Choix des mixes
        'Initialise les données relatives au choix du mineral à une nouvelle recette
        If Me.ValiderAtelierCommand.CanExecute(Nothing) Then Me.ValiderAtelierCommand.Execute(Nothing)

        Me.ModificationPossible = Me.IsEvremexModifiable

        BoutonsViewModel.MiseAJourAffichageBoutonEvremex(_EcranEnCours, 0, EnumsApplication.Location.ELEVEUR, EstAtelierChoisi)

        ' The new-price button appears only when CreeDepuisEleveur is not Nothing and the mineral
        ' already carries a price calculation date.
        If Not IsNothing(_mineralController.MineralEnCours.CreeDepuisEleveur) AndAlso Me.PrixARecalculer Then BoutonsViewModel.AfficherBtnNouveauPrix()

    End Sub

    ''' <summary>
    ''' Example: NbAnimaux 12 outside Icownic gives True; 0 gives False; in Icownic mode the result
    ''' is always False, whatever the count. Or evaluates both sides.
    ''' </summary>
    Private Sub InitNbAnimaux()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If Val(_mineralController.MineralEnCours.NbAnimaux) = 0 Or Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
            Me.NbAnimauxDefini = False
        Else
            Me.NbAnimauxDefini = True
        End If
    End Sub

    ''' <summary>
    ''' Only MODIFICATION and AJOUT set a header; for any other mode the previous header stays. The
    ''' wording and translation helper come from the Icownic or Caltalin variant.
    ''' </summary>
    Private Sub AfficherEcran(newEcran As EnumsApplication.EtatEcran)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Me._EcranEnCours = newEcran
        If Not Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
            Select Case _EcranEnCours
                Case EnumsApplication.EtatEcran.MODIFICATION
                    Entete = GestionTraduction.TraduireCaltalin("Modification EvreMex")
                Case EnumsApplication.EtatEcran.AJOUT
                    Entete = GestionTraduction.TraduireCaltalin("Ajout EvreMex")

            End Select
        Else
            Select Case _EcranEnCours

                Case EnumsApplication.EtatEcran.MODIFICATION
                    Entete = GestionTraduction.TraduireIcownic("Modification d'un minéral via options")

                Case EnumsApplication.EtatEcran.AJOUT
                    Entete = GestionTraduction.TraduireIcownic("Ajout un minéral via options")


            End Select

        End If
    End Sub

    ''' <summary>
    ''' True as soon as a calculation date exists, whatever that date is.
    ''' </summary>
    Private Function PrixARecalculer() As Boolean
        If Not IsNothing(_mineralController.MineralEnCours.DateCalculPrix) Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Function IsEvremexModifiable() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Return _mineralController.MineralEnCours.IsEvremexModifiable
    End Function

    ''' <summary>
    ''' Returns the controller's success flag; EnregistrerModifications stops on False.
    ''' </summary>
    Private Function ModifierElement() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Return _mineralController.ModifierElement
    End Function

    Private Function AjouterElement() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Return _mineralController.AjouterElement

    End Function

    ''' <summary>
    ''' Recomputes the price on the model, then hides the button so it cannot be pressed again until
    ''' InitialiserModel shows it.
    ''' </summary>
    Private Sub MettreAJourPrix()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        _mineralController.MineralEnCours.MettreAJourPrix()
        BoutonsViewModel.CacherBtnNouveauPrix()
    End Sub

    ''' <summary>
    ''' Gate shared by the print, PDF and email handlers; on False none of them builds a document.
    ''' </summary>
    Private Function ValiderPourImpression() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Return _mineralController.MineralEnCours.ValiderPourImpression
    End Function

    Private Function RenvoieDateCalcul() As Date?
        Return _mineralController.MineralEnCours.DateCalculPrix
    End Function

    ''' <summary>
    ''' Before the workshop is validated there is nothing to save, so this answers False without
    ''' asking the controller.
    ''' </summary>
    Private Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If Not EstAtelierChoisi Then
            Return False
        Else
            Return _mineralController.ModificationApportee
        End If
    End Function

    ''' <summary>
    ''' The animal-count flag is recomputed only when the controller reports a successful save.
    ''' </summary>
    Private Sub SauvegarderNbAnimaux()
        If _mineralController.SauvegarderNbAnimaux Then
            InitNbAnimaux()

        End If

    End Sub

    ''' <summary>
    ''' Nothing changes unless the user answers Yes; then the mineral is deleted by its
    ''' CodeParametre and CodeRation, marked MineralASupprimer and the screen closes.
    ''' </summary>
    Private Sub Supprimer()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim message = GestionTraduction.Traduire("Voulez-vous supprimer l'élément sélectionné ?")
        Select Case FunctionsApplication.MsgBox(message, MsgBoxStyle.YesNo, Nothing)
            Case MsgBoxResult.Yes

                Model.MineralController.SupprimerElement(_mineralController.MineralEnCours.CodeParametre, False, False, _mineralController.MineralEnCours.CodeRation)

                Me.StatutMineral = LansaTro.Evremex.StatutMineral.MineralASupprimer

                FermerViewModel()

            Case Else
                Return
        End Select
    End Sub

    ''' <summary>
    ''' The mineral handler is removed before Fermer is raised, since RenvoieMineral gives the same
    ''' mineral object to callers and it should no longer call back into this view model.
    ''' </summary>
    Private Sub FermerViewModel()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        RemoveHandler _mineralController.MineralEnCours.MineralChanged, handler
        RaiseEvent Fermer()
    End Sub

    ''' <summary>
    ''' Add or modify is chosen from the mode; on failure it returns False at once, so the animal
    ''' count, status and StatutMineral stay untouched. After a successful add the mode becomes
    ''' MODIFICATION, so a second save goes through ModifierElement.
    ''' </summary>
    Private Function EnregistrerModifications() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Select Case _EcranEnCours

            Case EnumsApplication.EtatEcran.MODIFICATION
                If ModifierElement() Then
                    BoutonsViewModel.CacherBtnEnregistrer()
                Else
                    Return False
                End If

            Case EnumsApplication.EtatEcran.AJOUT
                If AjouterElement() Then
                    AfficherEcran(EnumsApplication.EtatEcran.MODIFICATION)
                    BoutonsViewModel.CacherBtnEnregistrer()

                Else
                    Return False
                End If
        End Select
        SauvegarderNbAnimaux()
        _mineralController.SauvegarderStatutMineral()


        ' FermerurePossible reads this value to close right after a save without asking again.
        Me.StatutMineral = LansaTro.Evremex.StatutMineral.MineralASauvegarder

        If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic AndAlso Not _mineralController.MineralEnCours.IsEleveurPredefini Then
            OpenPageProduit()
        End If

        Return True
    End Function

    ''' <summary>
    ''' Acts only when a breeder-choice step exists: after confirmation, or with silence True, it
    ''' clears the workshop choice and resets the buttons, returning True while the screen stays
    ''' open at the workshop step. Otherwise it returns False and changes nothing.
    ''' </summary>
    Private Function ValiderFermeture(silence As Boolean) As Boolean

        If AfficheChoixEleveur Then

            If silence OrElse FunctionsApplication.MsgBox(GestionTraduction.Traduire("Etes-vous sûr de vouloir abandonner le minéral en cours ?"), MsgBoxStyle.YesNo, Declarations.NOM_APPLI_AFFICHAGE) = MsgBoxResult.Yes Then

                'Revenir au choix de l'éleveur
                EstAtelierChoisi = False

                BoutonsViewModel.MiseAJourAffichageBoutonAction(_EcranEnCours, 0, EnumsApplication.Location.ELEVEUR)

                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Setting EstAtelierChoisi first refreshes the buttons and enables change tracking; only new
    ''' minerals ask the controller to prepare the recipe choice, since an existing one already has
    ''' its combination.
    ''' </summary>
    Private Sub ValiderAtelier()

        'Dans le cas d'une modification on oblige le passage par le menu déroulant
        EstAtelierChoisi = True

        'Pour déclencher fonctions de controller pour initialiser le choix du mineral à une nouvelle recette
        If _mineralController.MineralEnCours.IsNew Then
            _mineralController.ValiderChoixAtelier()
        End If

        InitNbAnimaux()

        ' The controller may have refilled these lists while validating, so the view is told to
        ' read them again.
        OnPropertyChanged("ListeBases")
        OnPropertyChanged("ListeUsines")
        OnPropertyChanged("ListeVolume")
        OnPropertyChanged("ListeMixes")

        RaiseEvent AtelierValider()

    End Sub

    Private Function ValidationAtelierPossible() As Boolean
        If IsNothing(Atelier) Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Called after each tracked edit and after each model change event, so the Save button follows
    ''' ModificationApportee.
    ''' </summary>
    Private Sub VerifierModifications()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If ModificationApportee() Then
            BoutonsViewModel.AfficherBtnEnregistrer()

        Else
            BoutonsViewModel.CacherBtnEnregistrer()
        End If
    End Sub

#End Region

#Region "API email param produit"

    ''' <summary>
    ''' Both outcomes of the email sub-screen hide it; the PDF already built stays where it was
    ''' written.
    ''' </summary>
    Private Sub optEnvoieProduit_Valider() Handles _envoieEmailViewModel.Valider
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        AfficheEcranEnvoie = False

    End Sub

    'Bouton Fermer d'un producteur
    Private Sub OptEnvoieProduitFermer() Handles _envoieEmailViewModel.Fermer
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        AfficheEcranEnvoie = False

    End Sub

#End Region

#Region "Bouton d'action"

    ''' <summary>
    ''' Deletion asks for confirmation inside Supprimer and closes the screen only on Yes.
    ''' </summary>
    Private Sub _boutonsViewModel_BtnSupprimerClick(sender As Object, e As RoutedEventArgs) Handles _boutonsViewModel.BtnSupprimerClick
        Supprimer()

    End Sub

    Private Sub _boutonsViewModel_BtnNouveauPrixClick(sender As Object, e As RoutedEventArgs) Handles _boutonsViewModel.BtnNouveauPrixClick
        MettreAJourPrix()

    End Sub

    ''' <summary>
    ''' Nothing happens unless the mineral passes ValiderPourImpression; cancelling the dialog makes
    ''' ShowDialog return False, so no file is written. A printing exception is logged and no
    ''' confirmation is shown.
    ''' </summary>
    Private Sub _boutonsViewModel_BtnPdfClick(sender As Object, e As RoutedEventArgs) Handles _boutonsViewModel.BtnPdfClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        If ValiderPourImpression() Then

            Dim ofd As New Microsoft.Win32.SaveFileDialog
            Dim titreFichier As String

            If Not Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
                titreFichier = GestionTraduction.TraduireCaltalin("Enregistrer le fichier EvreMex")
            Else
                titreFichier = GestionTraduction.TraduireIcownic("Enregistrer le fichier 'minéral via options'")
            End If

            ofd.Filter = "Fichiers PDF (*.pdf)|*.pdf"

            ofd.FilterIndex = 0
            ofd.Title = titreFichier
            ofd.RestoreDirectory = True
            ' The desktop folder is suggested only when it is known; otherwise the dialog keeps
            ' its own default.
            If REP_BUREAU <> "" Then
                ofd.InitialDirectory = IO.Path.GetFullPath(REP_BUREAU)
            End If

            If ofd.ShowDialog Then
                If ofd.CheckPathExists Then
                    ' Ok on confirme l'enregistrement
                    Dim nomFichier As String = ofd.SafeFileName
                    ' Folder for the confirmation message: the full path minus the file name and
                    ' its separator. Example: "C:\Docs\recette.pdf" has length 19 and
                    ' "recette.pdf" length 11, so Left keeps 19 - 11 - 1 = 7 characters,
                    ' "C:\Docs".
                    Dim cheminFichier As String = Microsoft.VisualBasic.Left(ofd.FileName, ofd.FileName.Length - ofd.SafeFileName.Length - 1)

                    Try

                        'Impression du PDF
                        Dim impression As Model.IImpression = RenvoieImpresssion()


                        ' A new printer object is set up for each click, so no document state
                        ' carries over between exports.
                        impression.SetEvremexRecette(_mineralController.MineralEnCours, Nothing, Nothing)

                        impression.Imprimer(ofd.FileName, False)

                        FunctionsApplication.MsgBox(nomFichier & " : " & GestionTraduction.Traduire("Fichier copié dans ") & cheminFichier & " !", MsgBoxStyle.OkOnly, Nothing)


                    Catch ex As Exception
                        Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)

                    End Try
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Same build steps as the PDF export, but with an empty path and True; the email handler makes
    ''' the same call with False when it only needs the file.
    ''' </summary>
    Private Sub _boutonsViewModel_BtnImprimerClick(sender As Object, e As RoutedEventArgs) Handles _boutonsViewModel.BtnImprimerClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        If ValiderPourImpression() Then

            Dim impression As Model.IImpression = RenvoieImpresssion()
            impression.SetEvremexRecette(_mineralController.MineralEnCours, Nothing, Nothing)
            impression.Imprimer("", True)

        End If

    End Sub

    ''' <summary>
    ''' Builds the PDF, passes its file name to the email view model and then shows the email
    ''' sub-screen; the send itself happens in that sub-screen.
    ''' </summary>
    Private Sub _boutonsViewModel_BtnEmailClick(sender As Object, e As RoutedEventArgs) Handles _boutonsViewModel.BtnEmailClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If ValiderPourImpression() Then

            Dim impression As Model.IImpression = RenvoieImpresssion()
            impression.SetEvremexRecette(_mineralController.MineralEnCours, Nothing, Nothing)

            'On créer le PDF sans l'imprimer pour l'enoyé par email
            impression.Imprimer("", False)

            Dim nomFichier = impression.GetNomFichier

            'on affiche l'écran de formulaire d'email pas adele
            _envoieEmailViewModel.NomFichier = nomFichier
            AfficheEcranEnvoie = True


        End If
    End Sub

    ''' <summary>
    ''' A new printer object is made per call. Icownic mode uses the mineral layout, otherwise the
    ''' Evremex one is used.
    ''' </summary>
    Private Function RenvoieImpresssion() As Model.IImpression
        If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
            Return New Model.ImpressionMineral
        Else
            Return New Model.ImpressionEvremex
        End If
    End Function


    ''' <summary>
    ''' The screen closes only after a successful save; on failure it stays open with the edits
    ''' intact.
    ''' </summary>
    Private Sub BtnEnregistrerClick(sender As Object, e As RoutedEventArgs) Handles _boutonsViewModel.BtnEnregistrerClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        If EnregistrerModifications() Then
            FermerViewModel()
        End If
    End Sub

    ''' <summary>
    ''' With changes pending, Yes saves and closes, Cancel stays, and No closes an existing mineral
    ''' or one with a predefined breeder, otherwise silently returns to the workshop step when a
    ''' breeder step exists. Without changes, a new mineral with no breeder step and no predefined
    ''' breeder asks before abandoning. CONSULTATION_LISTE closes directly.
    ''' </summary>
    Private Function BtnFermerClick(sender As Object, e As RoutedEventArgs) Handles _boutonsViewModel.BtnFermerClick

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Select Case _EcranEnCours

            Case EnumsApplication.EtatEcran.CONSULTATION_LISTE
                FermerViewModel()

            Case EnumsApplication.EtatEcran.AJOUT, EnumsApplication.EtatEcran.MODIFICATION
                'Si première ouverture demande confirmation
                If ModificationApportee() Then
                    Dim reponse = MessageBox.Show(GestionTraduction.Traduire("Voulez-vous enregistrer les modifications apportées  ?"), Declarations.NOM_APPLI_AFFICHAGE, MessageBoxButton.YesNoCancel)


                    Select Case reponse


                            'OK on enregistre puis on ferme
                        Case MessageBoxResult.Yes
                            If Not EnregistrerModifications() Then
                                'Probleme d'enregistrement
                                Return False
                            End If
                            ' A successful save closes the screen.
                            FermerViewModel()


                        Case MessageBoxResult.Cancel
                            Return False

                        Case MessageBoxResult.No
                            'Si statut eleveurdièse on ferme automatiquement
                            If Not _mineralController.MineralEnCours.IsNew Or _mineralController.MineralEnCours.IsEleveurPredefini Then
                                FermerViewModel()
                            Else
                                'On ferme le mineral sans enregistrer
                                Return ValiderFermeture(True)
                            End If

                    End Select
                Else
                    'Si une première etape existe, on demande si l'on veut abandonner le minéral
                    If AfficheChoixEleveur Then
                        FermerViewModel()

                        'Si pas de première étape on en ferme automatiquement
                    ElseIf Not _mineralController.MineralEnCours.IsNew Or _mineralController.MineralEnCours.IsEleveurPredefini Then
                        FermerViewModel()

                    Else

                        'Ou a choix eleveur dans icownic on demande si l'on veut abandonner le minéral en cours
                        Return ValiderFermeture(False)

                    End If

                End If


        End Select

        Return True

    End Function


#End Region

#Region "Gestion des Events"

    ''' <summary>
    ''' Kept in fields so the exact same delegate can be passed to RemoveHandler later; field
    ''' initializers run before the constructor body, so both exist when AddHandler is called.
    ''' </summary>
    Private handler As Model.MineralEvremex.MineralChangedEventHandler = (Sub(name As String) OnMineralChanged(name))
    Private propertyHandler As Model.MineralController.MineralChangedEventHandler = (Sub(name As String) OnMineralChanged(name))

#End Region

#Region "Méthodes Friendly"

    ''' <summary>
    ''' Permet de renvoyer un produit créé ou modifié pour 
    ''' l'affiche à l'utilisateur et le sélectionner si besoin.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetProduitCree() As Produit
        ' Hands back the controller's product created or modified by the last save, for a caller
        ' that wants to select it.
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Return _mineralController.GetProduitCree()
    End Function

#End Region


End Class
End Namespace
