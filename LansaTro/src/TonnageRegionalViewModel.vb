''' <summary>
''' Drives a list-and-form screen for regional tonnage entries and hands all data work to an
''' EvremexTonnageRegionalModel. EcranEnCours switches between the list and the edit form, and its
''' setter notifies the derived visibility and header properties so bound views change together.
''' Modifier and Ajouter load an element into ElementEnCours and open the form. Enregistrer and
''' Supprimer reload the list after success, which puts the screen back in the list state. Fermer
''' closes the view from the list, or leaves the form after an optional save prompt.
''' </summary>
Public Class TonnageRegionalViewModel
    Inherits BaseModeleParametrage

    ''' <summary>
    ''' Forwarded from PropertyChanged on the element being edited.
    ''' </summary>
    Public Event ViewModelChanged()
    ''' <summary>
    ''' Raised only from Fermer in the list state, right after FormClosed becomes True.
    ''' </summary>
    Public Event ViewModelClose()

    Private _model As New EvremexTonnageRegionalModel

    ''' <summary>
    ''' Initial state is the list; each call to ChargerListeElements restores it.
    ''' </summary>
    Private _ecranEnCours As Declarations.EtatEcran = Declarations.EtatEcran.CONSULTATION_LISTE

    ''' <summary>
    ''' Becomes True only through Fermer; it is never reset here.
    ''' </summary>
    Private _formClosed As Boolean = False
    ''' <summary>
    ''' Notifies AffichageListe, AffichageFiche and Entete as well, since all three are read from
    ''' this state.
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

    Private _listeElements As List(Of EvremexTonnageRegional)
    Public Property ListeElements() As List(Of EvremexTonnageRegional)
        Get
            Return _listeElements
        End Get
        Set(value As List(Of EvremexTonnageRegional))
            _listeElements = value
            OnPropertyChanged("ListeElements")
        End Set
    End Property

    ''' <summary>
    ''' Row chosen in the list; Modifier and Supprimer act on it.
    ''' </summary>
    Private WithEvents _elementSelectionne As EvremexTonnageRegional
    Public Property ElementSelectionne() As EvremexTonnageRegional
        Get
            Return _elementSelectionne
        End Get
        Set(value As EvremexTonnageRegional)
            _elementSelectionne = value
            OnPropertyChanged("ElementSelectionne")
        End Set
    End Property

    ''' <summary>
    ''' Element bound to the form; WithEvents lets its PropertyChanged raise ViewModelChanged
    ''' through the handler below.
    ''' </summary>
    Private WithEvents _elementEnCours As EvremexTonnageRegional
    Public Property ElementEnCours() As EvremexTonnageRegional
        Get
            Return _elementEnCours
        End Get
        Set(value As EvremexTonnageRegional)
            _elementEnCours = value
            OnPropertyChanged("ElementEnCours")
        End Set
    End Property

    ''' <summary>
    ''' The model turns the selected row into the element to edit; the state then moves to
    ''' MODIFICATION.
    ''' </summary>
    Friend Sub Modifier()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ElementEnCours = _model.Modifier(_elementSelectionne)
        EcranEnCours = Declarations.EtatEcran.MODIFICATION
    End Sub

    ''' <summary>
    ''' The model supplies a new element and the state moves to AJOUT.
    ''' </summary>
    Friend Sub Ajouter()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ElementEnCours = _model.Ajouter
        EcranEnCours = Declarations.EtatEcran.AJOUT
    End Sub

    ''' <summary>
    ''' The complement of AffichageFiche: in the list state the list shows and the form is
    ''' collapsed; in any other state it is the reverse.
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
    ''' Only the Cancel path returns False, so the caller can tell that the user chose to stay on
    ''' the form.
    ''' </summary>
    Friend Function Fermer() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If _ecranEnCours = Declarations.EtatEcran.CONSULTATION_LISTE Then
            FormClosed = True
            RaiseEvent ViewModelClose()
        Else

            ' Without changes there is no prompt; the element is cleared and the list shown.
            If ModificationApportee() Then
                Dim res As Integer
                res = MessageBox.Show(TraitementChaines.Traduire("Voulez-vous enregistrer les modifications apportées  ?"), Declarations.NOM_APPLI_AFFICHAGE, MessageBoxButton.YesNoCancel)
                If res = MessageBoxResult.Yes Then
                    ' A successful Enregistrer has already reloaded the list and set the list
                    ' state.
                    If Enregistrer() Then
                        EcranEnCours = Declarations.EtatEcran.CONSULTATION_LISTE
                    End If
                ElseIf res = MessageBoxResult.No Then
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
        ' Confirmation shows the translated question, a blank line, then the selected element's
        ' Nom.
        Dim msg = TraitementChaines.Traduire("Voulez-vous supprimer l'élément sélectionné ?") & vbCrLf & vbCrLf & ElementSelectionne.Nom
        If FunctionsApplication.MsgBox(msg, vbYesNo) = vbYes Then
            ' Reloads only if the model confirms the deletion.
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
    ''' This property is notified when the screen changes.
    ''' </summary>
    Public ReadOnly Property Entete() As String
        Get
            ' States other than add, modification and list get the generic title.
            Select Case _ecranEnCours
                Case Declarations.EtatEcran.AJOUT
                    Return TraitementChaines.Traduire("Ajout tonnage")
                Case Declarations.EtatEcran.MODIFICATION
                    Return TraitementChaines.Traduire("Modification tonnage")
                Case Declarations.EtatEcran.CONSULTATION_LISTE
                    Return TraitementChaines.Traduire("Gestion des tonnages")
                Case Else
                    Return TraitementChaines.Traduire("Tonnage")
            End Select
        End Get
    End Property

    ''' <summary>
    ''' The list is loaded here, so a new instance starts filled and in the list state.
    ''' </summary>
    Public Sub New()
        Init()
    End Sub

    Public Sub Init()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ChargerListeElements()
    End Sub

    ''' <summary>
    ''' Always False in the list state; otherwise the model reports whether the edited element
    ''' changed.
    ''' </summary>
    Function ModificationApportee()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If EcranEnCours = Declarations.EtatEcran.CONSULTATION_LISTE Then
            Return False
        End If
        Return _model.ModificationsApportee()
    End Function
    ''' <summary>
    ''' Reloads the list only when the model reports a successful save, which also switches back to
    ''' the list.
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
    ''' A pure pass-through to the model, with no state change.
    ''' </summary>
    Public Function Valider() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Return _model.Valider()

    End Function

    ''' <summary>
    ''' Replaces the list with the model's current data and forces the list state.
    ''' </summary>
    Sub ChargerListeElements()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ListeElements = _model.ChargerListeTonnage()
        EcranEnCours = Declarations.EtatEcran.CONSULTATION_LISTE

    End Sub


    ''' <summary>
    ''' Wired to ElementEnCours, not the selection, so only edits in the form raise
    ''' ViewModelChanged.
    ''' </summary>
    Private Sub ElementSelectionneElementChanged() Handles _elementEnCours.PropertyChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        RaiseEvent ViewModelChanged()
    End Sub

End Class
