''' <summary>
''' Drives a list-and-form screen for regional presentation entries and hands loading, creation,
''' editing, saving, validation and deletion to an EvremexPresentationRegionalModel. EcranEnCours
''' switches between the list and the edit form, and its setter notifies the visibility and header
''' properties so bound views refresh together. Modifier and Ajouter get an element from the model,
''' put it in ElementEnCours and open the form. Enregistrer and Supprimer reload the list on
''' success, which also returns the screen to the list state. Fermer closes the whole view from the
''' list, or leaves the form after asking to save when the model reports changes.
''' </summary>
Public Class PresentationRegionalViewModel
    Inherits BaseModeleParametrage

    ''' <summary>
    ''' Raised each time the element being edited reports a property change, through the handler at
    ''' the end of the class.
    ''' </summary>
    Public Event ViewModelChanged()
    ''' <summary>
    ''' Raised only by Fermer in the list state, after FormClosed has been set.
    ''' </summary>
    Public Event ViewModelClose()

    ''' <summary>
    ''' Created with the view model; all data access goes through it.
    ''' </summary>
    Private _model As New EvremexPresentationRegionalModel

    ''' <summary>
    ''' Starts in the list state, and ChargerListeElements sets it back to the list after each load.
    ''' </summary>
    Private _ecranEnCours As Declarations.EtatEcran = Declarations.EtatEcran.CONSULTATION_LISTE

    ''' <summary>
    ''' Set only by Fermer in the list state; nothing in this class sets it back to False.
    ''' </summary>
    Private _formClosed As Boolean = False
    ''' <summary>
    ''' The setter also notifies AffichageListe, AffichageFiche and Entete because those read-only
    ''' properties are computed from this state.
    ''' </summary>
    Public Property EcranEnCours() As Declarations.EtatEcran
        Get
            Return _ecranEnCours
        End Get
        Set
            _ecranEnCours = Value
            OnPropertyChanged("EcranEnCours")
            OnPropertyChanged("AffichageListe")
            OnPropertyChanged("AffichageFiche")
            OnPropertyChanged("Entete")
        End Set
    End Property

    Public Property FormClosed() As Boolean
        Get
            Return _formClosed
        End Get
        Set
            _formClosed = Value
        End Set
    End Property

    Private _listeElements As List(Of EvremexPresentationRegional)
    Public Property ListeElements() As List(Of EvremexPresentationRegional)
        Get
            Return _listeElements
        End Get
        Set(value As List(Of EvremexPresentationRegional))
            _listeElements = value
            OnPropertyChanged("ListeElements")
        End Set
    End Property

    ''' <summary>
    ''' Row picked in the list; Modifier and Supprimer act on it.
    ''' </summary>
    Private WithEvents _elementSelectionne As EvremexPresentationRegional
    Public Property ElementSelectionne() As EvremexPresentationRegional
        Get
            Return _elementSelectionne
        End Get
        Set(value As EvremexPresentationRegional)
            _elementSelectionne = value
            OnPropertyChanged("ElementSelectionne")
        End Set
    End Property

    ''' <summary>
    ''' Element shown in the form, as returned by the model's Modifier or Ajouter; WithEvents lets
    ''' its PropertyChanged reach the handler at the end of the class.
    ''' </summary>
    Private WithEvents _elementEnCours As EvremexPresentationRegional
    Public Property ElementEnCours() As EvremexPresentationRegional
        Get
            Return _elementEnCours
        End Get
        Set(value As EvremexPresentationRegional)
            _elementEnCours = value
            OnPropertyChanged("ElementEnCours")
        End Set
    End Property

    ''' <summary>
    ''' Gets the element to edit from the model using the current selection, then switches to the
    ''' modification state.
    ''' </summary>
    Friend Sub Modifier()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ElementEnCours = _model.Modifier(_elementSelectionne)
        EcranEnCours = Declarations.EtatEcran.MODIFICATION
    End Sub

    ''' <summary>
    ''' Same flow as Modifier, but the model supplies a new element and the state becomes AJOUT.
    ''' </summary>
    Friend Sub Ajouter()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ElementEnCours = _model.Ajouter
        EcranEnCours = Declarations.EtatEcran.AJOUT
    End Sub

    ''' <summary>
    ''' Visible only in the list state; AffichageFiche returns the opposite, so exactly one of the
    ''' two panes shows.
    ''' </summary>
    Public ReadOnly Property AffichageListe() As System.Windows.Visibility
        Get
            If _ecranEnCours = Declarations.EtatEcran.CONSULTATION_LISTE Then
                Return System.Windows.Visibility.Visible
            Else
                Return System.Windows.Visibility.Collapsed
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns False only when the user answers neither Yes nor No to the save prompt, so the
    ''' caller can keep the window open; every other path returns True.
    ''' </summary>
    Friend Function Fermer() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If _ecranEnCours = Declarations.EtatEcran.CONSULTATION_LISTE Then
            FormClosed = True
            RaiseEvent ViewModelClose()
        Else

            ' With no pending changes, the form is left without a prompt and the edited element is
            ' cleared.
            If ModificationApportee() Then
                Dim res As Integer
                res = MessageBox.Show(TraitementChaines.Traduire("Voulez-vous enregistrer les modifications apportées  ?"), Declarations.NOM_APPLI_AFFICHAGE, MessageBoxButton.YesNoCancel)
                If res = MessageBoxResult.Yes Then
                    ' On success, Enregistrer has already reloaded the list and set the list
                    ' state; this assignment repeats that.
                    If Enregistrer() Then
                        EcranEnCours = Declarations.EtatEcran.CONSULTATION_LISTE
                    End If
                ElseIf res = MessageBoxResult.No Then
                    ' Clearing the edited element before switching back drops the abandoned entry.
                    ElementEnCours = Nothing
                    EcranEnCours = Declarations.EtatEcran.CONSULTATION_LISTE
                Else
                    Return False
                End If
            Else
                ElementEnCours = Nothing
                EcranEnCours = Declarations.EtatEcran.CONSULTATION_LISTE
            End If


        End If
        Return True
    End Function

    Friend Sub Supprimer()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' The message is the translated question, a blank line, then the selected element's Nom.
        Dim msg = TraitementChaines.Traduire("Voulez-vous supprimer l'élément sélectionné ?") & vbCrLf & vbCrLf & ElementSelectionne.Nom
        If FunctionsApplication.MsgBox(msg, vbYesNo) = vbYes Then
            ' The list is reloaded only when the model reports success; otherwise the list and the
            ' selection stay as they are.
            If _model.Supprmer(_elementSelectionne) Then
                ChargerListeElements()
            End If
        End If
    End Sub

    Public ReadOnly Property AffichageFiche() As System.Windows.Visibility
        Get
            If _ecranEnCours = Declarations.EtatEcran.CONSULTATION_LISTE Then
                Return System.Windows.Visibility.Collapsed
            Else
                Return System.Windows.Visibility.Visible
            End If
        End Get
    End Property
    ''' <summary>
    ''' EcranEnCours notifies this property, so the header follows the screen state.
    ''' </summary>
    Public ReadOnly Property Entete() As String
        Get
            ' Any state other than these three falls back to a generic translated title.
            Select Case _ecranEnCours
                Case Declarations.EtatEcran.AJOUT
                    Return TraitementChaines.Traduire("Ajout présentation")
                Case Declarations.EtatEcran.MODIFICATION
                    Return TraitementChaines.Traduire("Modification présentation")
                Case Declarations.EtatEcran.CONSULTATION_LISTE
                    Return TraitementChaines.Traduire("Gestion des présentation")
                Case Else
                    Return TraitementChaines.Traduire("Présentation")
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Loading at construction means ListeElements is filled and the screen is in the list state as
    ''' soon as the object exists.
    ''' </summary>
    Public Sub New()
        Init()
    End Sub

    Public Sub Init()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ChargerListeElements()
    End Sub

    ''' <summary>
    ''' In the list state nothing is being edited, so it answers False without asking the model.
    ''' </summary>
    Function ModificationApportee()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If EcranEnCours = Declarations.EtatEcran.CONSULTATION_LISTE Then
            Return False
        End If
        Return _model.ModificationsApportee()
    End Function
    ''' <summary>
    ''' On success it reloads the list, which also returns the screen to the list state; on failure
    ''' nothing here changes.
    ''' </summary>
    Public Function Enregistrer() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If _model.Enregistrer() Then
            ChargerListeElements()
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Only asks the model; it neither saves nor changes the screen state.
    ''' </summary>
    Public Function Valider() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Return _model.Valider()

    End Function

    ''' <summary>
    ''' Replaces the whole list with a fresh one from the model and resets the state; saving and
    ''' deleting return the user to the list through this method.
    ''' </summary>
    Sub ChargerListeElements()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ListeElements = _model.ChargerListePresentation()
        EcranEnCours = Declarations.EtatEcran.CONSULTATION_LISTE

    End Sub


    ''' <summary>
    ''' Handles ElementEnCours despite its name, so edits made in the form surface as
    ''' ViewModelChanged.
    ''' </summary>
    Private Sub ElementSelectionneElementChanged() Handles _elementEnCours.PropertyChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        RaiseEvent ViewModelChanged()
    End Sub

End Class
