' Drives a list-and-entry screen for EvremexConditionnementRegional elements. The list is loaded
' from the model at construction. Ajouter or Modifier then obtain a working element from the model
' and switch EcranEnCours to the entry screen. EcranEnCours is the one state that AffichageListe,
' AffichageFiche and Entete are computed from, so its setter re-notifies all of them. Fermer
' either closes the view from the list or, from the entry screen, asks whether to save pending
' model changes before going back to the list. Enregistrer and Supprimer reload the list after a
' successful model call, which also puts the screen back in list mode.
Imports System.Windows
Imports System.Collections.Generic
Public Class ConditionnementRegionalViewModel
    Inherits BaseModeleParametrage


#Region " Evènements "

    ''' <summary>
    ''' Raised whenever the element being edited reports a property change, so the view can react to
    ''' edits as they happen.
    ''' </summary>
    Public Event ViewModelChanged()

    ''' <summary>
    ''' Raised by Fermer only when the screen is in list mode, after FormClosed has been set.
    ''' </summary>
    Public Event ViewModelClose()

#End Region

#Region " Déclarations "

    ''' <summary>
    ''' Modèle associé
    ''' </summary>
    Private _model As New EvremexConditionnementRegionalModel

    ''' <summary>
    ''' Starts in list mode, which is also the state ChargerListeElements leaves during
    ''' construction.
    ''' </summary>
    Private _ecranEnCours As Declarations.EtatEcran = Declarations.EtatEcran.CONSULTATION_LISTE
    ''' <summary>
    ''' Ecran en cours
    ''' </summary>
    Public Property EcranEnCours As Declarations.EtatEcran
        Get
            Return _ecranEnCours
        End Get
        Set(value As Declarations.EtatEcran)
            _ecranEnCours = value
            ' The three display properties below have no backing field and are computed from
            ' _ecranEnCours, so they must be re-notified here or the bound visibility and header
            ' would stay stale.
            OnPropertyChanged("EcranEnCours")
            OnPropertyChanged("AffichageListe")
            OnPropertyChanged("AffichageFiche")
            OnPropertyChanged("Entete")
        End Set
    End Property

    ''' <summary>
    ''' Set to True by Fermer just before ViewModelClose is raised, so listeners already see the
    ''' view as closed.
    ''' </summary>
    Private _formClosed As Boolean = False
    ''' <summary>
    ''' Indique qu'il a été fermé et que l'on ne doit plus exécuter les traitements des propriétés
    ''' </summary>
    Public Property FormClosed As Boolean
        Get
            Return _formClosed
        End Get
        Set(value As Boolean)
            _formClosed = value
        End Set
    End Property

    Private _listeElements As List(Of EvremexConditionnementRegional)
    ''' <summary>
    ''' Liste des éléments
    ''' </summary>
    Public Property ListeElements As List(Of EvremexConditionnementRegional)
        Get
            Return _listeElements
        End Get
        Set(value As List(Of EvremexConditionnementRegional))
            _listeElements = value
            OnPropertyChanged("ListeElements")
        End Set
    End Property

    ''' <summary>
    ''' Row chosen in the list; Modifier and Supprimer act on it, and reloading the list does not
    ''' reset it.
    ''' </summary>
    Private WithEvents _elementSelectionne As EvremexConditionnementRegional
    ''' <summary>
    ''' Elément sélectionné
    ''' </summary>
    Public Property ElementSelectionne As EvremexConditionnementRegional
        Get
            Return _elementSelectionne
        End Get
        Set(value As EvremexConditionnementRegional)
            _elementSelectionne = value
            OnPropertyChanged("ElementSelectionne")
        End Set
    End Property

    ''' <summary>
    ''' Working element bound to the entry form; as a WithEvents field, assigning a new element
    ''' moves the PropertyChanged handler to it, and assigning Nothing detaches it.
    ''' </summary>
    Private WithEvents _elementEnCours As EvremexConditionnementRegional
    ''' <summary>
    ''' Elément en cours
    ''' </summary>
    Public Property ElementEnCours As EvremexConditionnementRegional
        Get
            Return _elementEnCours
        End Get
        Set(value As EvremexConditionnementRegional)
            _elementEnCours = value
            OnPropertyChanged("ElementEnCours")
        End Set
    End Property

    ''' <summary>
    ''' Définir l'élément en cours de modification
    ''' </summary>
    Friend Sub Modifier()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' The model builds the element to edit from the selection; it is assigned before the
        ' screen switch so the form already holds its data when it becomes visible.
        ElementEnCours = _model.Modifier(_elementSelectionne)

        EcranEnCours = Declarations.EtatEcran.MODIFICATION

    End Sub

    ''' <summary>
    ''' Ajouter un élément en cours
    ''' </summary>
    Friend Sub Ajouter()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Same order as Modifier: the fresh element from the model is in place before the entry
        ' screen appears.
        ElementEnCours = _model.Ajouter()

        EcranEnCours = Declarations.EtatEcran.AJOUT

    End Sub

    ''' <summary>
    ''' Affichage de la liste
    ''' </summary>
    Public ReadOnly Property AffichageListe As Visibility
        Get
            If _ecranEnCours = Declarations.EtatEcran.CONSULTATION_LISTE Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    ''' <summary>
    ''' fermer le form
    ''' </summary>
    Friend Function Fermer() As Boolean

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Par défaut, on ferme l'écran 
        If _ecranEnCours = Declarations.EtatEcran.CONSULTATION_LISTE Then

            ' From the list there is nothing to save, so the view closes at once.
            FormClosed = True : RaiseEvent ViewModelClose()

        Else

            If ModificationApportee() Then

                ' Yes saves and returns to the list only if saving succeeded; No discards the
                ' working element; Cancel or dismissing the dialog returns False so the caller
                ' keeps the screen open.
                Select Case MessageBox.Show(
                    TraitementChaines.Traduire("Voulez-vous enregistrer les modifications apportées  ?"),
                    Declarations.NOM_APPLI_AFFICHAGE,
                    MessageBoxButton.YesNoCancel)

                    Case MessageBoxResult.Yes
                        ' When Enregistrer returns False, EcranEnCours is left unchanged and
                        ' execution still reaches Return True.
                        If Enregistrer() Then EcranEnCours = Declarations.EtatEcran.CONSULTATION_LISTE

                    Case MessageBoxResult.No
                        ElementEnCours = Nothing : EcranEnCours = Declarations.EtatEcran.CONSULTATION_LISTE

                    Case Else
                        Return False

                End Select

            Else

                ' With no pending changes the working element is dropped without asking and the
                ' list is shown again; the view itself stays open.
                ElementEnCours = Nothing : EcranEnCours = Declarations.EtatEcran.CONSULTATION_LISTE

            End If

        End If

        ' True means the request was handled, not that the view closed: from the entry screen it
        ' only goes back to the list.
        Return True

    End Function

    ''' <summary>
    ''' Supprimer l'élément sélectionné
    ''' </summary>
    Friend Sub Supprimer()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' ElementSelectionne must be set before this call, since its Nom is appended under the
        ' question after a blank line.
        Dim msg As String = TraitementChaines.Traduire("Voulez-vous supprimer l'élément sélectionné ?") & ControlChars.NewLine & ControlChars.NewLine & ElementSelectionne.Nom

        If MsgBox(msg, MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then

            ' Only a successful deletion reloads the list; a False from the model leaves the list
            ' and screen as they were.
            If _model.Supprmer(_elementSelectionne) Then

                ChargerListeElements()

            End If

        End If

    End Sub

    ''' <summary>
    ''' Affichage de l'écran de saisie
    ''' </summary>
    Public ReadOnly Property AffichageFiche As Visibility
        Get
            If _ecranEnCours = Declarations.EtatEcran.CONSULTATION_LISTE Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        End Get
    End Property

    ''' <summary>
    ''' Entête
    ''' </summary>
    Public ReadOnly Property Entete As String
        Get
            ' Header text per state; any state other than the three listed gets the generic title.
            Select Case _ecranEnCours

                Case Declarations.EtatEcran.AJOUT
                    Return TraitementChaines.Traduire("Ajout conditionnement")

                Case Declarations.EtatEcran.MODIFICATION
                    Return TraitementChaines.Traduire("Modification conditionnement")

                Case Declarations.EtatEcran.CONSULTATION_LISTE
                    Return TraitementChaines.Traduire("Gestion des conditionnement")

                Case Else
                    Return TraitementChaines.Traduire("Conditionnement")

            End Select
        End Get
    End Property

#End Region


#Region " Contructeur "

    Public Sub New()

        ' Loads the list as soon as the view model is created, so it is ready before the view
        ' binds to it.
        Init()

    End Sub

#End Region

    ''' <summary>
    ''' Initialise la vue
    ''' </summary>
    Public Sub Init()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Charger les éléments 
        ChargerListeElements()

    End Sub

#Region " Contrôles ecran "

    ''' <summary>
    ''' Vérifie s'il y a eu modification
    ''' </summary>
    Public Function ModificationApportee()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' In list mode no element is being edited, so the model is not consulted.
        If EcranEnCours = Declarations.EtatEcran.CONSULTATION_LISTE Then
            Return False
        Else
            Return _model.ModificationsApportee()
        End If

    End Function

#End Region

#Region " Enregistrement "

    ''' <summary>
    ''' Enregistre l'élément en cours de modification ou d'ajout
    ''' </summary>
    Public Function Enregistrer() As Boolean

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Enregistrer les données
        If _model.Enregistrer() Then
            ' Charger les nouvelles données 
            ChargerListeElements()
            ' The reload has already set EcranEnCours back to list mode by this point.
            Return True
        End If

        Return False

    End Function


#End Region

#Region " Contrôles "

    ''' <summary>
    ''' Valide la saisie
    ''' </summary>
    Public Function Valider() As Boolean

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' The result comes straight from the model; this class checks nothing itself.
        Return _model.Valider()

    End Function

#End Region

#Region " Chargement des éléments "

    Public Sub ChargerListeElements()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Charger les éléments 
        ListeElements = _model.ChargerListeConditionnement()

        ' Every reload ends in list mode, which is how Enregistrer and Supprimer return the user
        ' to the list.
        EcranEnCours = Declarations.EtatEcran.CONSULTATION_LISTE

    End Sub

#End Region

#Region " Gestion des événements "

    ''' <summary>
    ''' Wired to _elementEnCours, so it fires only for edits to the working element and is
    ''' reattached each time ElementEnCours is assigned.
    ''' </summary>
    Private Sub ElementSelectionneElementChanged() Handles _elementEnCours.PropertyChanged

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        RaiseEvent ViewModelChanged()

    End Sub

#End Region

End Class
