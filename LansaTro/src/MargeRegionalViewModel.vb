' Drives the edit screen for a single EvremexMargeRegional element rather than a list:
' ChargerListeElements loads one element from the model into ElementSelectionne. During
' construction Init loads it, then opens the entry screen in AJOUT when the model returns nothing,
' or in MODIFICATION on that element otherwise. EcranEnCours re-notifies Entete and the display
' property names on each change. Fermer asks whether to save pending changes and raises
' ViewModelClose when the user declines or when there is nothing to save.
Imports System.Windows
Public Class MargeRegionalViewModel
    Inherits BaseModeleParametrage


#Region " Evènements "

    ''' <summary>
    ''' Raised when the working element signals ElementChanged.
    ''' </summary>
    Public Event ViewModelChanged()

    Public Event ViewModelClose()

#End Region

#Region " Déclarations "

    ''' <summary>
    ''' Modèle associé
    ''' </summary>
    Private _model As New EvremexMargeRegionalModel

    ''' <summary>
    ''' Starts as AJOUT, but construction passes through list mode and ends in AJOUT or
    ''' MODIFICATION, so this value is overwritten before the view sees it.
    ''' </summary>
    Private _ecranEnCours As Declarations.EtatEcran = Declarations.EtatEcran.AJOUT
    ''' <summary>
    ''' Ecran en cours
    ''' </summary>
    Public Property EcranEnCours As Declarations.EtatEcran
        Get
            Return _ecranEnCours
        End Get
        Set(value As Declarations.EtatEcran)
            _ecranEnCours = value
            OnPropertyChanged("EcranEnCours")
            OnPropertyChanged("AffichageListe")
            OnPropertyChanged("AffichageFiche")
            OnPropertyChanged("Entete")
        End Set
    End Property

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

    ''' <summary>
    ''' Holds the one element the model returns; Nothing means none exists yet, which Init uses to
    ''' choose adding over editing.
    ''' </summary>
    Private WithEvents _elementSelectionne As EvremexMargeRegional
    ''' <summary>
    ''' Elément sélectionné
    ''' </summary>
    Public Property ElementSelectionne As EvremexMargeRegional
        Get
            Return _elementSelectionne
        End Get
        Set(value As EvremexMargeRegional)
            _elementSelectionne = value
            OnPropertyChanged("ElementSelectionne")
        End Set
    End Property

    ''' <summary>
    ''' Working element; as a WithEvents field, its ElementChanged handler follows each new
    ''' assignment.
    ''' </summary>
    Private WithEvents _elementEnCours As EvremexMargeRegional
    ''' <summary>
    ''' Elément en cours
    ''' </summary>
    Public Property ElementEnCours As EvremexMargeRegional
        Get
            Return _elementEnCours
        End Get
        Set(value As EvremexMargeRegional)
            _elementEnCours = value
            OnPropertyChanged("ElementEnCours")
        End Set
    End Property

    ''' <summary>
    ''' Définir l'élément en cours de modification
    ''' </summary>
    Friend Sub Modifier()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Editing starts from the loaded element; Init calls this after loading, and only when
        ' that element is not Nothing.
        ElementEnCours = _model.Modifier(_elementSelectionne)

        EcranEnCours = Declarations.EtatEcran.MODIFICATION

    End Sub

    ''' <summary>
    ''' Ajouter un élément en cours
    ''' </summary>
    Friend Sub Ajouter()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ElementEnCours = _model.Ajouter()

        EcranEnCours = Declarations.EtatEcran.AJOUT

    End Sub


    ''' <summary>
    ''' fermer le form
    ''' </summary>
    Friend Function Fermer() As Boolean

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Yes saves and keeps the view open in list mode; No closes without saving; Cancel or
        ' dismissing the dialog returns False.
        If ModificationApportee() Then

            Select Case MessageBox.Show(
                TraitementChaines.Traduire("Voulez-vous enregistrer les modifications apportées  ?"),
                Declarations.NOM_APPLI_AFFICHAGE,
                MessageBoxButton.YesNoCancel)

                Case MessageBoxResult.Yes

                    ' A successful save reloads the element and switches to list mode but does not
                    ' raise ViewModelClose; a failed save leaves the entry screen as it was.
                    If Enregistrer() Then EcranEnCours = Declarations.EtatEcran.CONSULTATION_LISTE

                Case MessageBoxResult.No

                    ' Unsaved changes are dropped by closing the view; ElementEnCours is not reset
                    ' first.
                    FormClosed = True : RaiseEvent ViewModelClose()

                Case Else

                    Return False

            End Select

        Else

            ' Par défaut, on ferme l'écran 
            FormClosed = True : RaiseEvent ViewModelClose()

        End If

        ' Also reached after Yes, whether or not the save worked; only Cancel returns False.
        Return True

    End Function


    ''' <summary>
    ''' Entête
    ''' </summary>
    Public ReadOnly Property Entete As String
        Get
            ' Header per state; after a successful save from Fermer it shows the list title.
            Select Case _ecranEnCours

                Case Declarations.EtatEcran.AJOUT
                    Return TraitementChaines.Traduire("Ajout marge")

                Case Declarations.EtatEcran.MODIFICATION
                    Return TraitementChaines.Traduire("Modification marge")

                Case Declarations.EtatEcran.CONSULTATION_LISTE
                    Return TraitementChaines.Traduire("Gestion des marges")

                Case Else
                    Return TraitementChaines.Traduire("Marge")

            End Select
        End Get
    End Property

#End Region


#Region " Contructeur "

    Public Sub New()

        ' Init runs the whole load-then-edit sequence, so a new instance is already in AJOUT or
        ' MODIFICATION.
        Init()

    End Sub

#End Region

    ''' <summary>
    ''' Initialise la vue
    ''' </summary>
    Public Sub Init()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Fills ElementSelectionne and leaves EcranEnCours in list mode; the steps below depend on
        ' both.
        ChargerListeElements()

        ' Si pas de marge générale, on affiche Ajout
        If IsNothing(ElementSelectionne) Then
            ' Return stops Modifier from being called when there is no element.
            Ajouter() : Return
        End If

        ' Par défaut, on affiche en modification
        Modifier()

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
            ' By here ChargerListeElements has replaced ElementSelectionne with the reloaded
            ' element and set list mode, while ElementEnCours still holds the edited one.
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

        ' Validation is left entirely to the model.
        Return _model.Valider()

    End Function

#End Region

#Region " Chargement des éléments "

    Public Sub ChargerListeElements()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Charger les éléments 
        ElementSelectionne = _model.ChargerMarge()

        ' Always ends in list mode even though this screen shows a single element; Init then moves
        ' on to an entry screen.
        EcranEnCours = Declarations.EtatEcran.CONSULTATION_LISTE

    End Sub

#End Region

#Region " Gestion des événements "

    ''' <summary>
    ''' Listens to ElementChanged rather than PropertyChanged on the working element and forwards it
    ''' as ViewModelChanged.
    ''' </summary>
    Private Sub ElementSelectionneElementChanged() Handles _elementEnCours.ElementChanged

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        RaiseEvent ViewModelChanged()

    End Sub

#End Region

End Class
