' Drives a list-and-form screen for regional mix elements. It loads the list from an
' EvremexMixRegionalModel, switches to a form to add or edit an element, and goes back to the list
' after closing, saving or reloading. EcranEnCours is the central state: its setter raises
' notifications for both Visibility properties and the header, so the list panel and the form
' panel switch together. Adding and editing take the working element and its logo from the model
' before the state changes, and later calls such as Enregistrer, Valider, ModificationsApportee
' and RenvoieLogo pass no element, so they rely on the model holding the one being edited. Events
' from the element being edited are passed on as ViewModelChanged or refresh the logo.
Imports System.Windows.Input
Imports LansaTro.Evremex.DAO
Imports LansaTro.Evremex.Model

Namespace Evremex
Public Class MixRegionalViewModel
    Inherits BaseModeleParametrage
    Public Event ViewModelChanged()
    Public Event ViewModelClose()
    Private _model As New EvremexMixRegionalModel


    Private _choisirIllustration As ICommand


    ''' <summary>
    ''' Starts in list mode, and ChargerListeElements sets it back to list mode, so every reload
    ''' returns to the list.
    ''' </summary>
    Private _ecranEnCours As EnumsApplication.EtatEcran = EnumsApplication.EtatEcran.CONSULTATION_LISTE

    ''' <summary>
    ''' Only Fermer sets this, when it closes from the list view; nothing here clears it again.
    ''' </summary>
    Private _formClosed As Boolean = False

    Private _listeElements As List(Of EvremexMixRegional)
    Private WithEvents _elementSelectionne As EvremexMixRegional
    ''' <summary>
    ''' WithEvents makes the handlers at the bottom follow whichever element is assigned; assigning
    ''' Nothing detaches them.
    ''' </summary>
    Private WithEvents _elementEnCours As EvremexMixRegional
    Private _SourceLogo As System.Windows.Media.ImageSource

    Public Sub New()
        Init()
    End Sub

    ''' <summary>
    ''' Created on first read and then cached, so every binding gets the same command instance.
    ''' </summary>
    Public ReadOnly Property ChoisirIllustrationCommand() As ICommand
        Get
            If Microsoft.VisualBasic.IsNothing(_choisirIllustration) Then
                _choisirIllustration = New RelayCommand(AddressOf Me.ChoisirIllustration)
            End If
            Return _choisirIllustration
        End Get
    End Property


    Public Property EcranEnCours() As EnumsApplication.EtatEcran
        Get
            Return _ecranEnCours
        End Get
        Set(ByVal value As EnumsApplication.EtatEcran)
            ' The visibility properties and Entete are computed from this field, so they must be
            ' notified here too.
            _ecranEnCours = value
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
        Set(ByVal value As Boolean)
            _formClosed = value
        End Set
    End Property

    Public Property ListeElements() As List(Of EvremexMixRegional)
        Get
            Return _listeElements
        End Get
        Set(ByVal value As List(Of EvremexMixRegional))
            _listeElements = value
            OnPropertyChanged("ListeElements")
        End Set
    End Property

    Public Property ElementSelectionne() As EvremexMixRegional
        Get
            Return _elementSelectionne
        End Get
        Set(ByVal value As EvremexMixRegional)
            _elementSelectionne = value
            OnPropertyChanged("ElementSelectionne")
        End Set
    End Property

    Public Property ElementEnCours() As EvremexMixRegional
        Get
            Return _elementEnCours
        End Get
        Set(ByVal value As EvremexMixRegional)
            _elementEnCours = value
            OnPropertyChanged("ElementEnCours")
        End Set
    End Property


    ''' <summary>
    ''' Visible only in CONSULTATION_LISTE, and AffichageFiche is its exact inverse, so exactly one
    ''' panel is shown; in AJOUT, for example, the list is Collapsed and the form is Visible.
    ''' </summary>
    Public ReadOnly Property AffichageListe() As System.Windows.Visibility
        Get
            Dim return_Value As System.Windows.Visibility
            If _ecranEnCours = EnumsApplication.EtatEcran.CONSULTATION_LISTE Then
                return_Value = System.Windows.Visibility.Visible
            Else
                return_Value = System.Windows.Visibility.Collapsed
            End If
            Return return_Value
        End Get
    End Property
    Public ReadOnly Property AffichageFiche() As System.Windows.Visibility
        Get
            Dim return_Value As System.Windows.Visibility
            If _ecranEnCours = EnumsApplication.EtatEcran.CONSULTATION_LISTE Then
                return_Value = System.Windows.Visibility.Collapsed
            Else
                return_Value = System.Windows.Visibility.Visible
            End If
            Return return_Value
        End Get
    End Property


    Public Property SourceLogo() As System.Windows.Media.ImageSource
        Get
            Return _SourceLogo
        End Get
        Set(ByVal value As System.Windows.Media.ImageSource)
            _SourceLogo = value
            OnPropertyChanged("SourceLogo")
        End Set
    End Property


    Public ReadOnly Property Entete() As String
        Get
            Select Case _ecranEnCours
                Case EnumsApplication.EtatEcran.AJOUT
                    Return GestionTraduction.Traduire("Ajout d'une option")
                Case EnumsApplication.EtatEcran.MODIFICATION
                    Return GestionTraduction.Traduire("Modification de l'option")
                Case EnumsApplication.EtatEcran.CONSULTATION_LISTE
                    Return GestionTraduction.Traduire("Gestion des options")
                ' Covers any EtatEcran value not listed above.
                Case Else
                    Return GestionTraduction.Traduire("Option")
            End Select
        End Get
    End Property


    Public Sub Init()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ChargerListeElements()
    End Sub

    Friend Sub Modifier()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' The element and logo are set before the state changes, so the form already has data when
        ' it becomes visible.
        ElementEnCours = _model.Modifier(_elementSelectionne)
        SourceLogo = _model.RenvoieLogo
        EcranEnCours = EnumsApplication.EtatEcran.MODIFICATION
    End Sub

    Friend Sub Ajouter()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ElementEnCours = _model.Ajouter
        SourceLogo = _model.RenvoieLogo
        EcranEnCours = EnumsApplication.EtatEcran.AJOUT
    End Sub

    ''' <summary>
    ''' Returns False only when the user chooses Cancel. If the user chooses Yes and Enregistrer
    ''' fails, the screen stays on the form but the function still returns True.
    ''' </summary>
    Friend Function Fermer() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim msgResult As Integer
        If _ecranEnCours = EnumsApplication.EtatEcran.CONSULTATION_LISTE Then
            ' From the list view, closing means closing the parent, which listens for
            ' ViewModelClose.
            _formClosed = True
            'envoie de l'évènement permettant la fermeture du parent
            RaiseEvent ViewModelClose()
        Else
            If ModificationApportee() Then
                msgResult = System.Windows.MessageBox.Show(GestionTraduction.Traduire("Voulez-vous enregistrer les modifications apportées  ?"), Declarations.NOM_APPLI_AFFICHAGE, System.Windows.MessageBoxButton.YesNoCancel)
                If msgResult = System.Windows.MessageBoxResult.Yes Then
                    If Me.Enregistrer() Then EcranEnCours = EnumsApplication.EtatEcran.CONSULTATION_LISTE
                ElseIf msgResult = System.Windows.MessageBoxResult.No Then
                    ' Discarding clears the element being edited, which also detaches its event
                    ' handlers.
                    ElementEnCours = Nothing
                    EcranEnCours = EnumsApplication.EtatEcran.CONSULTATION_LISTE
                Else
                    Return False
                End If
            Else
                ElementEnCours = Nothing
                EcranEnCours = EnumsApplication.EtatEcran.CONSULTATION_LISTE
            End If

        End If
        Return True
    End Function

    Friend Sub Supprimer()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Expects a selected element, because its Nom is read to build the prompt.
        If FunctionsApplication.MsgBox(GestionTraduction.Traduire("Voulez-vous supprimer l'élément sélectionné ?") & vbCrLf & vbCrLf & ElementSelectionne.Nom, MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            ' The list reloads only when the model reports the deletion succeeded; the reload also
            ' sets the screen back to list mode.
            If _model.Supprmer(_elementSelectionne) Then ChargerListeElements()
        End If

    End Sub

    Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' In list mode there is no edit in progress, so the model is not asked.
        If EcranEnCours = EnumsApplication.EtatEcran.CONSULTATION_LISTE Then
            Return False
        Else
            Return _model.ModificationsApportee()
        End If
    End Function

    Function Enregistrer() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' On success the reload switches to list mode. On failure the function reaches End
        ' Function and returns the default Boolean, False.
        If _model.Enregistrer Then
            ChargerListeElements()
            Return True
        End If
    End Function

    Function Valider() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Return _model.Valider
    End Function

    Public Sub ChargerListeElements()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Replacing the list through the property notifies bindings; the next line sends the
        ' screen back to the list.
        ListeElements = _model.ChargerListeMixes()
        EcranEnCours = EnumsApplication.EtatEcran.CONSULTATION_LISTE
    End Sub

    ''' <summary>
    ''' Handles ElementChanged from the element being edited, not the selected one, and passes it on
    ''' as ViewModelChanged.
    ''' </summary>
    Private Sub ElementSelectionneElementChanged() Handles _elementEnCours.ElementChanged
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        RaiseEvent ViewModelChanged()
    End Sub

    Private Sub ChoisirIllustration()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' The logo is refreshed only when the model reports that the illustration was changed.
        If _model.ChangerIllustration Then
            ' Clearing first makes the binding receive a different value, so the image reloads
            ' even when RenvoieLogo returns the same ImageSource instance.
            SourceLogo = Nothing
            SourceLogo = _model.RenvoieLogo
        End If
    End Sub

    ''' <summary>
    ''' Uses the same two-step logo refresh when the element being edited reports that its
    ''' illustration changed.
    ''' </summary>
    Private Sub _elementEnCours_IllustrationChanged() Handles _elementEnCours.IllustrationChanged
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        SourceLogo = Nothing
        SourceLogo = _model.RenvoieLogo
    End Sub

End Class
End Namespace
