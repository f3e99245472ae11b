Public Class ZoneRegionalViewModel
    Inherits BaseModeleParametrage

#Region " Attributs "

    Private _model As EvremexZoneRegionalModel = New EvremexZoneRegionalModel
    Private _ecranEnCours As Declarations.EtatEcran = Declarations.EtatEcran.CONSULTATION_LISTE
    Private _formClosed As Boolean = False

#End Region

#Region " Proprietes "

    ''' <summary>
    ''' Indicateur de l'écran de mode en cours
    ''' </summary>
    ''' <value>Etat de l'ecran</value>
    ''' <returns>Etat de l'ecran en cours</returns>
    ''' <remarks>Consulter, Ajout ou modification</remarks>
    Public Property EcranEnCours As Declarations.EtatEcran
        Get
            Return _ecranEnCours
        End Get
        Set(ByVal value As Declarations.EtatEcran)
            ' AffichageListe and AffichageFiche are derived from this value, so bound views are
            ' notified of them here too.
            _ecranEnCours = value
            MyBase.OnPropertyChanged("EcranEnCours")
            MyBase.OnPropertyChanged("AffichageListe")
            MyBase.OnPropertyChanged("AffichageFiche")
            MyBase.OnPropertyChanged("Entete")
        End Set
    End Property

    ''' <summary>
    ''' FormClosed raises no change notification. It is set to True only when Fermer is called from
    ''' list view.
    ''' </summary>
    Public Property FormClosed As Boolean
        Get
            Return _formClosed
        End Get
        Set(ByVal value As Boolean)
            _formClosed = value
        End Set
    End Property

    ''' <summary>
    ''' Liste des elements
    ''' </summary>
    ''' <value>Liste des Evremex chargees</value>
    ''' <returns>Liste des Evremex en cours</returns>
    Public Property ListeElements As List(Of EvremexZoneRegional)
        Get
            Return _listeElements
        End Get
        Set(ByVal value As List(Of EvremexZoneRegional))
            _listeElements = value
            MyBase.OnPropertyChanged("ListeElements")
        End Set
    End Property
    Private _listeElements As List(Of EvremexZoneRegional)

    Private WithEvents _elementSelectionne As EvremexZoneRegional

    ''' <summary>
    ''' Element standard selectionne
    ''' </summary>
    ''' <value>ELement selectionne</value>
    ''' <returns>Element selectionne</returns>
    Public Property ElementSelectionne As EvremexZoneRegional
        Get
            Return _elementSelectionne
        End Get
        Set(ByVal value As EvremexZoneRegional)
            _elementSelectionne = value
            MyBase.OnPropertyChanged("ElementSelectionne")
        End Set
    End Property

    Private WithEvents _elementEnCours As EvremexZoneRegional
    ''' <summary>
    ''' Evremex en cours
    ''' </summary>
    ''' <value>Evremex a manipuler</value>
    ''' <returns>Evremex en cours de manipulation</returns>
    Public Property ElementEnCours As EvremexZoneRegional
        Get
            Return _elementEnCours
        End Get
        Set(ByVal value As EvremexZoneRegional)
            _elementEnCours = value
            MyBase.OnPropertyChanged("ElementEnCours")
        End Set
    End Property

#End Region


#Region "Evènements"

    Public Event ViewModelChanged()
    Public Event ViewModelClose()

#End Region


#Region " Methodes "

    '''<summary>
    ''' Chargement d'un element en vue de sa modification
    ''' </summary>
    Friend Sub Modifier()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' ElementEnCours is set before the screen changes, so the edit form already has its
        ' element when it becomes visible.
        ElementEnCours = _model.Modifier(_elementSelectionne)
        EcranEnCours = Declarations.EtatEcran.MODIFICATION
    End Sub

    ''' <summary>
    ''' Chargement d'un element en vue de son ajout
    ''' </summary>
    Friend Sub Ajouter()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ElementEnCours = _model.Ajouter()
        EcranEnCours = Declarations.EtatEcran.AJOUT
    End Sub


    ''' <summary>
    ''' Indicateur d'affichage de l'ecran de manipulation des elements vers l'ecran de consultation de la liste
    ''' </summary>
    ''' <value>Visibilité de la zone de consultation de la liste</value>
    ''' <returns>Visibilité de la zone de consultation de la liste</returns>
    Public ReadOnly Property AffichageListe As Windows.Visibility
        Get
            If _ecranEnCours = Declarations.EtatEcran.CONSULTATION_LISTE Then
                Return Windows.Visibility.Visible
            Else
                Return Windows.Visibility.Collapsed
            End If
        End Get
    End Property

    ''' <summary>
    ''' Function de retour des modules
    ''' </summary>
    Friend Function Fermer() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' In list view, Fermer closes the module. In add or edit view, it only goes back to the
        ' list, after asking about unsaved changes if there are any.
        If _ecranEnCours = Declarations.EtatEcran.CONSULTATION_LISTE Then
            FormClosed = True
            RaiseEvent ViewModelClose()
        Else
            If ModificationApportee() Then
                Dim iResultat As Integer = Windows.MessageBox.Show(TraitementChaines.Traduire("Voulez-vous enregistrer les modifications apportées  ?"), Declarations.NOM_APPLI_AFFICHAGE, Windows.MessageBoxButton.YesNoCancel)

                ' Fermer returns False only when the user cancels. If the save fails, the edit
                ' view stays open with its element and the function still returns True.
                If iResultat = Windows.MessageBoxResult.Yes Then
                    If Enregistrer() Then
                        EcranEnCours = Declarations.EtatEcran.CONSULTATION_LISTE
                    End If
                ElseIf iResultat = Windows.MessageBoxResult.No Then
                    ' Answering No discards the edits by dropping the element being edited before
                    ' going back to the list.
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

    ''' <summary>
    ''' Suppression d'un element
    ''' </summary>
    Friend Sub Supprimer()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' This needs an element to be selected, since its Nom is read before the question is
        ' shown.
        Dim sMsg As String = TraitementChaines.Traduire("Voulez-vous supprimer l'élément sélectionné ?") & vbCrLf & vbCrLf & ElementSelectionne.Nom
        If FunctionsApplication.MsgBox(sMsg, MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            ' The list is reloaded only when the model reports the deletion succeeded.
            If _model.Supprmer(_elementSelectionne) Then
                ChargerListeElements()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Indicateur d'affichage de l'ecran de manipulation des elements de l'ecran de consultation de la liste vers la fiche 
    ''' </summary>
    ''' <value>Visibilité de la zone de consultation de la fiche</value>
    ''' <returns>Visibilité de la zone de consultation de la fiche</returns>
    Public ReadOnly Property AffichageFiche As Windows.Visibility
        Get
            If _ecranEnCours = Declarations.EtatEcran.CONSULTATION_LISTE Then
                Return Windows.Visibility.Collapsed
            Else
                Return Windows.Visibility.Visible
            End If
        End Get
    End Property

    ''' <summary>
    ''' Entete de la page element
    ''' </summary>
    Public ReadOnly Property Entete As String
        Get
            Select Case _ecranEnCours
                Case Declarations.EtatEcran.AJOUT
                    Return TraitementChaines.Traduire("Ajout zone")
                Case Declarations.EtatEcran.MODIFICATION
                    Return TraitementChaines.Traduire("Modification zone")
                Case Declarations.EtatEcran.CONSULTATION_LISTE
                    Return TraitementChaines.Traduire("Gestion des zones")
                Case Else
                    Return TraitementChaines.Traduire("zone")

            End Select
        End Get
    End Property

    ''' <summary>
    ''' Constructeur de la classe
    ''' </summary>
    Public Sub New()
        ' Loading the list in the constructor also puts the screen in list view from the start.
        Init()
    End Sub

    ''' <summary>
    ''' Initialisation de la classe
    ''' </summary>
    Public Sub Init()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ChargerListeElements()
    End Sub

    ''' <summary>
    ''' Indication que du contenu a ete modifie sur la page
    ''' </summary>
    ''' <returns>Indication de modification de la page</returns>
    Function ModificationApportee()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' The list view holds nothing to save, so the model flag is ignored there.
        If EcranEnCours = Declarations.EtatEcran.CONSULTATION_LISTE Then
            Return False
        Else
            Return _model.ModificationsApportee
        End If
    End Function

    ''' <summary>
    ''' Enregistrement de la zone et mise a jour des autres infos
    ''' </summary>
    ''' <returns>Indication d'enregistrement de la page</returns>
    Function Enregistrer() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' The list is reloaded only after a successful save, so a failed save keeps the current
        ' screen and list.
        If _model.Enregistrer() Then
            ChargerListeElements()
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Validation de l'element avant enregistrement 
    ''' </summary>
    Function Valider() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' This only validates; it does not save or reload the list.
        Return _model.Valider()
    End Function


    ''' <summary>
    ''' Chargement de la liste des elements
    ''' </summary>
    Sub ChargerListeElements()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' This always switches back to list view, so any caller (Init, Enregistrer, Supprimer)
        ' leaves add or edit mode.
        ListeElements = _model.ChargerListezone
        EcranEnCours = Declarations.EtatEcran.CONSULTATION_LISTE
    End Sub

    ''' <summary>
    ''' The handler is bound to the element being edited, not the selected one. Because of
    ''' WithEvents, assigning ElementEnCours moves the subscription to the new element, and setting
    ''' it to Nothing detaches it.
    ''' </summary>
    Private Sub ElementSelectionneElementChanged() Handles _elementEnCours.PropertyChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        RaiseEvent ViewModelChanged()
    End Sub

#End Region

End Class
