' Drives the screen for managing regional bases: a list view and an add or edit form, switched by
' the EcranEnCours state, which also decides which panel is visible and the header text. The
' EvremexBaseRegionalModel does the loading, editing, validation, saving and deleting, and this
' class calls it. After each successful save or delete it reloads the list, which puts the screen
' back in list mode. Changes to the edited element reach listeners through ViewModelChanged, and
' closing from the list raises ViewModelClose.
Imports System.ComponentModel
Imports LansaTro.Evremex.DAO
Imports LansaTro.Evremex.Model

Namespace Evremex
Public Class BaseRegionalViewModel
    Inherits BaseModeleParametrage

    Public Event ViewModelChanged()
    Public Event ViewModelClose()

    Private _model As EvremexBaseRegionalModel
    ''' <summary>
    ''' Starts in list mode, and the list load run by the constructor sets it there again.
    ''' </summary>
    Private _ecranEnCours As EnumsApplication.EtatEcran = EnumsApplication.EtatEcran.CONSULTATION_LISTE
    ''' <summary>
    ''' Set only by Fermer when the list screen is closed; nothing in this class sets it back to
    ''' False.
    ''' </summary>
    Private _formClosed As Boolean = False

    Public Property EcranEnCours() As EnumsApplication.EtatEcran
        Get
            Return _ecranEnCours
        End Get

        Set(ByVal value As EnumsApplication.EtatEcran)
            _ecranEnCours = value
            ' The visibility and header properties are computed from this state, so they are
            ' announced here too, or bound views would keep showing the old panel and title.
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

    Private _listeElements As List(Of EvremexBaseRegional)
    Public Property ListeElements() As List(Of EvremexBaseRegional)
        Get
            Return _listeElements
        End Get
        Set(ByVal value As List(Of EvremexBaseRegional))
            _listeElements = value
            OnPropertyChanged("ListeElements")
        End Set
    End Property

    WithEvents _elementSelectionne As EvremexBaseRegional
    Public Property ElementSelectionne() As EvremexBaseRegional
        Get
            Return _elementSelectionne
        End Get
        Set(ByVal value As EvremexBaseRegional)
            _elementSelectionne = value
            OnPropertyChanged("ElementSelectionne")
        End Set
    End Property

    ''' <summary>
    ''' Declared WithEvents so that ElementSelectionneElementChanged follows whichever element is
    ''' assigned here; assigning Nothing leaves no element to listen to.
    ''' </summary>
    WithEvents _elementEnCours As EvremexBaseRegional
    Public Property ElementEnCours() As EvremexBaseRegional
        Get
            Return _elementEnCours
        End Get
        Set(ByVal value As EvremexBaseRegional)
            _elementEnCours = value
            OnPropertyChanged("ElementEnCours")
        End Set
    End Property

    Friend Sub Modifier()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        ' The model turns the selected element into the one being edited, and the mode switches
        ' only after ElementEnCours is set, so the form opens on it.
        ElementEnCours = _model.Modifier(_elementSelectionne)
        EcranEnCours = EnumsApplication.EtatEcran.MODIFICATION
    End Sub

    Friend Sub Ajouter()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        ElementEnCours = _model.Ajouter()
        EcranEnCours = EnumsApplication.EtatEcran.AJOUT
    End Sub

    Public ReadOnly Property AffichageListe() As System.Windows.Visibility
        Get
            If (_ecranEnCours = EnumsApplication.EtatEcran.CONSULTATION_LISTE) Then
                Return Windows.Visibility.Visible
            Else
                Return Windows.Visibility.Collapsed
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns False only when the user cancels the save prompt; every other path returns True.
    ''' From the list it closes the window, and from the form it goes back to the list, first asking
    ''' whether to save when the model reports changes.
    ''' </summary>
    Friend Function Fermer() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        If (_ecranEnCours = EnumsApplication.EtatEcran.CONSULTATION_LISTE) Then
            FormClosed = True
            RaiseEvent ViewModelClose()
        Else
            If (ModificationApportee()) Then
                Dim retour = System.Windows.MessageBox.Show(GestionTraduction.Traduire("Voulez-vous enregistrer les modifications apportées  ?", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant), Declarations.NOM_APPLI_AFFICHAGE, System.Windows.MessageBoxButton.YesNoCancel)
                If retour = System.Windows.MessageBoxResult.Yes Then
                    ' On success Enregistrer has already reloaded the list and set list mode; if
                    ' it fails the screen stays on the form.
                    If Enregistrer() = True Then
                        EcranEnCours = EnumsApplication.EtatEcran.CONSULTATION_LISTE
                    End If
                ElseIf retour = System.Windows.MessageBoxResult.No Then
                    ' Discarding drops the edited element, so its change events no longer reach
                    ' this class.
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
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        ' The prompt appends the selected element's name after a blank line, so ElementSelectionne
        ' must be set before this is called.
        If (FunctionsApplication.MsgBox(GestionTraduction.Traduire("Voulez-vous supprimer l'élément sélectionné ?", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant) & vbNewLine & vbNewLine & ElementSelectionne.Nom, MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.Yes) Then
            ' The list is reloaded only when the model reports that the deletion succeeded.
            If (_model.Supprmer(_elementSelectionne)) Then
                ChargerListeElements()
            End If
        End If
    End Sub

    Public ReadOnly Property AffichageFiche() As System.Windows.Visibility
        Get
            If (_ecranEnCours = EnumsApplication.EtatEcran.CONSULTATION_LISTE) Then
                Return Windows.Visibility.Collapsed
            Else
                Return Windows.Visibility.Visible
            End If
        End Get
    End Property

    Public ReadOnly Property Entete() As String
        Get
            Select Case _ecranEnCours
                Case EnumsApplication.EtatEcran.AJOUT
                    Return GestionTraduction.Traduire("Ajout d'une base", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant)
                Case EnumsApplication.EtatEcran.MODIFICATION
                    Return GestionTraduction.Traduire("Modification de la base", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant)
                Case EnumsApplication.EtatEcran.CONSULTATION_LISTE
                    Return GestionTraduction.Traduire("Gestion des bases", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant)
                ' Any state other than add, edit or list gets the generic title.
                Case Else
                    Return GestionTraduction.Traduire("Base", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant)
            End Select
        End Get
    End Property

    Public Sub New()
        ' The model must exist before Init, which loads the list through it.
        _model = New EvremexBaseRegionalModel
        Init()
    End Sub

    Public Sub Init()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        ChargerListeElements()
    End Sub

    Public Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        ' No edit is in progress on the list screen, so the model is not asked.
        If (EcranEnCours = EnumsApplication.EtatEcran.CONSULTATION_LISTE) Then
            Return False
        Else
            Return _model.ModificationsApportee()
        End If
    End Function

    Public Function Enregistrer() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        ' Reloading on success also returns the screen to list mode through ChargerListeElements.
        If (_model.Enregistrer()) Then
            ChargerListeElements()
            Return True
        Else
            Return False
        End If
    End Function

    Public Function Valider() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Return _model.Valider()
    End Function

    Public Sub ChargerListeElements()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        ' Replaces the whole list with a fresh load and forces list mode, so every caller that
        ' reloads also leaves the form.
        ListeElements = _model.ChargerListeBase()
        EcranEnCours = EnumsApplication.EtatEcran.CONSULTATION_LISTE
    End Sub

    ''' <summary>
    ''' Despite its name it handles ElementChanged from the element being edited, not from the
    ''' selection, and forwards it as ViewModelChanged.
    ''' </summary>
    Private Sub ElementSelectionneElementChanged() Handles _elementEnCours.ElementChanged
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        RaiseEvent ViewModelChanged()
    End Sub

End Class
End Namespace
