''' <summary>
''' Shared base for the CDC management screens, which switch between a list and an edit form through
''' EcranEnCours. Subclasses must assign model and HorsRation and then call Init, since every action
''' here goes through model. ChargerListeElements reloads the list and always returns to list mode.
''' Ajouter and Modifier get ElementEnCours from the model and open the form, and Fermer either
''' leaves the form, offering to save, or closes the window. A nested ChoixCDCViewModel dialog lets
''' the user copy an existing CDC into the model, and ElementChanged on the edited element is
''' relayed as ViewModelChanged.
''' </summary>
Public MustInherit Class CDCCommunViewModel
    Inherits BaseModeleParametrage

    ''' <summary>
    ''' Shadows hides base events of the same names; these are raised only by the On... methods
    ''' here.
    ''' </summary>
    Public Shadows Event ViewModelChanged()
    Public Shadows Event ViewModelClose()

    ''' <summary>
    ''' Nothing until a subclass constructor assigns it, which must happen before Init or any
    ''' action.
    ''' </summary>
    Friend model As CDCCommunModel

    ''' <summary>
    ''' Created with the view model; WithEvents lets its Valider and Fermer events be handled below,
    ''' and Init is called on it only when AfficherChoixCDC shows it.
    ''' </summary>
    Public WithEvents ChoixCDCViewModel As New ChoixCDCViewModel()

    Protected Overridable Sub OnViewModelChanged()
        RaiseEvent ViewModelChanged()
    End Sub

    Protected Overridable Sub OnViewModelClosed()
        RaiseEvent ViewModelClose()
    End Sub

    Protected Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The setter notifies HorsRationVisibility but not the headers; Init re-notifies HeaderMini
    ''' and HeaderMaxi for a value set before it.
    ''' </summary>
    Private _horsRation As Boolean = False
    Public Property HorsRation As Boolean
        Get
            Return _horsRation
        End Get
        Set(value As Boolean)
            _horsRation = value
            OnPropertyChanged("HorsRation")
            OnPropertyChanged("HorsRationVisibility")
        End Set
    End Property

    Public ReadOnly Property HorsRationVisibility As Windows.Visibility
        Get
            If _horsRation Then
                Return Windows.Visibility.Collapsed
            End If
            Return Windows.Visibility.Visible
        End Get
    End Property

    ''' <summary>
    ''' Hidden keeps the area's layout space, unlike Collapsed. The EcranEnCours setter re-notifies
    ''' this property so overrides can react to the screen state.
    ''' </summary>
    Public Overridable ReadOnly Property MPDisponible As System.Windows.Visibility
        Get
            Return System.Windows.Visibility.Hidden
        End Get
    End Property

    Private _afficheChoixCDC As Windows.Visibility = Windows.Visibility.Collapsed
    Public Property AfficheChoixCDC As Windows.Visibility
        Get
            Return _afficheChoixCDC
        End Get
        Set(value As Windows.Visibility)
            _afficheChoixCDC = value
            OnPropertyChanged("AfficheChoixCDC")
        End Set
    End Property

    Private _listeElements As IEnumerable(Of EvremexCDCCommun)
    Public Property ListeElements As IEnumerable(Of EvremexCDCCommun)
        Get
            Return _listeElements
        End Get
        Set(ByVal value As IEnumerable(Of EvremexCDCCommun))
            _listeElements = value
            OnPropertyChanged("ListeElements")
        End Set
    End Property

    Private WithEvents _elementSelectionne As EvremexCDCCommun
    Public Property ElementSelectionne As EvremexCDCCommun
        Get
            Return _elementSelectionne
        End Get
        Set(ByVal value As EvremexCDCCommun)
            _elementSelectionne = value
            OnPropertyChanged("ElementSelectionne")
        End Set
    End Property
    ''' <summary>
    ''' With WithEvents, assigning a new element moves the ElementChanged subscription to it, and
    ''' Nothing drops it.
    ''' </summary>
    Private WithEvents _elementEnCours As EvremexCDCCommun
    Public Property ElementEnCours As EvremexCDCCommun
        Get
            Return _elementEnCours
        End Get
        Set(ByVal value As EvremexCDCCommun)
            _elementEnCours = value
            OnPropertyChanged("ElementEnCours")
        End Set
    End Property

    ''' <summary>
    ''' Starts in list mode. The setter re-notifies every display property derived from the screen
    ''' state.
    ''' </summary>
    Private _ecranEnCours As EtatEcran = EtatEcran.CONSULTATION_LISTE
    Public Property EcranEnCours As EtatEcran
        Get
            Return _ecranEnCours
        End Get
        Set(ByVal value As EtatEcran)
            _ecranEnCours = value
            OnPropertyChanged("EcranEnCours")
            OnPropertyChanged("AffichageListe")
            OnPropertyChanged("AffichageFiche")
            OnPropertyChanged("NutrimentParUniteVisibility")
            OnPropertyChanged("NutrimentParPourcentageVisibility")
            OnPropertyChanged("MPDisponible")
            OnPropertyChanged("Entete")
        End Set
    End Property

    Public ReadOnly Property HeaderMini As String
        Get
            If Not HorsRation Then
                Return Traduire("Mini (unité/jour)")
            Else
                Return Traduire("Mini à saisir")
            End If
        End Get
    End Property

    Public ReadOnly Property HeaderMaxi As String
        Get
            If Not HorsRation Then
                Return Traduire("Maxi (unité/jour)")
            Else
                Return Traduire("Maxi à saisir")
            End If
        End Get
    End Property

    Private _formClosed As Boolean = False
    Public Property FormClosed As Boolean
        Get
            Return _formClosed
        End Get
        Set(value As Boolean)
            _formClosed = value
        End Set
    End Property


    Public ReadOnly Property AffichageFiche As Windows.Visibility
        Get
            If EcranEnCours = EtatEcran.CONSULTATION_LISTE Then
                Return Windows.Visibility.Collapsed
            Else
                Return Windows.Visibility.Visible
            End If
        End Get
    End Property

    ''' <summary>
    ''' The list load also puts the screen in list mode; the headers are refreshed afterwards
    ''' because HorsRation may have been set before Init.
    ''' </summary>
    Public Sub Init()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        ChargerListeElements()
        OnPropertyChanged("HeaderMini")
        OnPropertyChanged("HeaderMaxi")
    End Sub

    ''' <summary>
    ''' Subclasses override this with their own titles; Case Else covers any other screen state.
    ''' </summary>
    Public Overridable ReadOnly Property Entete As String
        Get
            Select Case EcranEnCours
                Case EtatEcran.AJOUT
                    Return Traduire("Ajout CDC")
                Case EtatEcran.MODIFICATION
                    Return Traduire("Modification CDC")
                Case EtatEcran.CONSULTATION_LISTE
                    Return Traduire("Gestion des CDC")
                Case Else
                    Return Traduire("CDC")
            End Select
        End Get
    End Property

    Public ReadOnly Property AffichageListe As Windows.Visibility
        Get
            If EcranEnCours = EtatEcran.CONSULTATION_LISTE Then
                Return Windows.Visibility.Visible
            Else
                Return Windows.Visibility.Collapsed
            End If
        End Get
    End Property

    ''' <summary>
    ''' The element is assigned before the screen switches, so the form opens with it already bound;
    ''' the model decides what is returned for the current selection.
    ''' </summary>
    Friend Sub Modifier()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        ElementEnCours = model.Modifier(_elementSelectionne)
        EcranEnCours = EtatEcran.MODIFICATION
    End Sub

    Friend Sub Ajouter()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        ElementEnCours = model.Ajouter
        EcranEnCours = EtatEcran.AJOUT
    End Sub

    ''' <summary>
    ''' Needs a selected element, whose Nom is shown in the question. The selected element is what
    ''' gets deleted, and the list, along with list mode, is reloaded only when Supprmer returns
    ''' True.
    ''' </summary>
    Friend Sub Supprimer()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Dim msg As String
        msg = Traduire("Voulez-vous supprimer l'élément sélectionné ?") + vbNewLine + vbNewLine + ElementSelectionne.Nom

        If FunctionsApplication.MsgBox(msg, MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            If IsNothing(ElementEnCours) Then
                If model.Supprmer(_elementSelectionne) Then
                    ChargerListeElements()
                End If
            Else
                If model.Supprmer(ElementSelectionne) Then
                    ChargerListeElements()
                End If
            End If
        End If

    End Sub

    Friend Sub AjouterMP()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        model.AjouterMP()
    End Sub

    Friend Sub SupprimerMP(mp As EvremexCDCRegionalProduitRegional)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        model.SupprimerMP(mp)
    End Sub


    ''' <summary>
    ''' In list mode nothing is being edited, so it answers False without asking the model.
    ''' </summary>
    Public Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        If EcranEnCours = EtatEcran.CONSULTATION_LISTE Then
            Return False
        End If
        Return model.ModificationsApportee()
    End Function

    ''' <summary>
    ''' A successful save reloads the list, which also returns to list mode; a failed save leaves
    ''' the form as it is.
    ''' </summary>
    Public Function Enregistrer() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        If model.Enregistrer() Then
            ChargerListeElements()
            Return True
        Else
            Return False
        End If
    End Function

    Public Function Valider() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Return model.Valider()
    End Function

    Public Sub ChargerListeElements()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        ListeElements = model.ChargerListeCDC()
        EcranEnCours = EtatEcran.CONSULTATION_LISTE
    End Sub

    ''' <summary>
    ''' The chooser is initialised before it is made visible, so it opens on fresh data.
    ''' </summary>
    Friend Sub AfficherChoixCDC()
        Me.ChoixCDCViewModel.Init()
        AfficheChoixCDC = Windows.Visibility.Visible
    End Sub

    Private Sub ElementSelectionneElementChanged() Handles _elementEnCours.ElementChanged
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        OnViewModelChanged()
    End Sub

    ''' <summary>
    ''' Returns False only when the user cancels the save prompt. A Yes whose save fails keeps the
    ''' form open but still returns True. A No discards the edit by clearing ElementEnCours before
    ''' returning to the list.
    ''' </summary>
    Friend Function Fermer() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        If EcranEnCours = EtatEcran.CONSULTATION_LISTE Then
            Me.FormClosed = True
            OnViewModelClosed()
        Else
            If ModificationApportee() Then
                Dim res As Windows.MessageBoxResult
                res = Windows.MessageBox.Show(Traduire("Voulez-vous enregistrer les modifications apportées  ?"), NOM_APPLI_AFFICHAGE, Windows.MessageBoxButton.YesNoCancel)
                If res = Windows.MessageBoxResult.Yes Then
                    If Enregistrer() Then
                        EcranEnCours = EtatEcran.CONSULTATION_LISTE
                    End If
                ElseIf res = Windows.MessageBoxResult.No Then
                    ElementEnCours = Nothing
                    EcranEnCours = EtatEcran.CONSULTATION_LISTE
                Else
                    Return False
                End If
            Else
                ElementEnCours = Nothing
                EcranEnCours = EtatEcran.CONSULTATION_LISTE
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Hides the chooser, then hands the model the CDC copy and location the chooser returns.
    ''' </summary>
    Private Sub ChoixCDCViewModel_Valider() Handles ChoixCDCViewModel.Valider
        AfficheChoixCDC = Windows.Visibility.Collapsed
        Dim cdc As EvremexCDCCommun = ChoixCDCViewModel.RenvoieCDCCopie()
        Dim locate As Location = ChoixCDCViewModel.RenvoieLocation()
        model.CopierDepuis(cdc, locate)
    End Sub

    Private Sub ChoixCDCViewModel_Fermer() Handles ChoixCDCViewModel.Fermer
        AfficheChoixCDC = Windows.Visibility.Collapsed
    End Sub


End Class
