' Drives the farmer parametering screen: it loads the farmer list through EleveurModel, tracks
' which screen is shown, sets the translated header, and keeps the action buttons in step with the
' current screen and selected row. The constructor opens the list screen. Every screen change
' through AfficherEcran ends by refreshing the buttons, which reads ListeEleveurs and
' EleveurButtonsViewModel, so both must be set beforehand, as OpenListeEleveurs does. Selection
' changes and the Inactifs filter feed back into the same button refresh and list reload.
Option Explicit On
Option Strict On

#Region " Imports "

Imports System.ComponentModel
Imports System.Reflection
Imports System.Data.Linq
Imports System.Deployment.Application

#End Region

Public Class ParamEleveurViewModel
    Inherits BaseModeleParametrage

    Private _model As New EleveurModel

    ''' <summary>
    ''' AfficherEcran sets ActionUtilisateur and EcranEnCours. ListeView and the button update read
    ''' EcranEnCours, which AfficherEcran, OpenExploitation, OpenAtelier and OpenRation change.
    ''' </summary>
    Dim ActionUtilisateur As EtatEcran
    Dim EcranEnCours As EtatEcran
    ''' <summary>
    ''' Read only by AfficherEcran, to choose the header shown for CONSULTATION_FICHE.
    ''' </summary>
    Public TransfertBase As Boolean = False

    ''' <summary>
    ''' True only on CONSULTATION_LISTE. ElementView is its negation, so exactly one of the two is
    ''' True.
    ''' </summary>
    Public ReadOnly Property ListeView As Boolean
        Get
            If EcranEnCours = EtatEcran.CONSULTATION_LISTE Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property ElementView As Boolean
        Get
            Return Not ListeView
        End Get
    End Property

    Dim _listeEleveurs As List(Of Eleveur)
    Public Property ListeEleveurs As List(Of Eleveur)
        Get
            Return _listeEleveurs
        End Get
        Set(value As List(Of Eleveur))
            _listeEleveurs = value
            OnPropertyChanged("ListeEleveurs")
        End Set
    End Property

    Dim _selectedEleveur As Eleveur
    Public Property SelectedEleveur As Eleveur
        Get
            Return _selectedEleveur
        End Get
        Set(value As Eleveur)
            _selectedEleveur = value
            OnPropertyChanged("SelectedEleveur")
            ' Every selection change refreshes the buttons, so ListeEleveurs and
            ' EleveurButtonsViewModel must already be set.
            MiseAJourAffichageBoutonAction()
        End Set
    End Property

    Dim _elementListe As Eleveur
    Public Property ElementListe As Eleveur
        Get
            Return _elementListe
        End Get

        Set(value As Eleveur)
            ' When IsEquals reports the value as unchanged, no notification is raised and no
            ' button refresh happens.
            If Not IsEquals(value, _elementListe) Then
                _elementListe = value
                OnPropertyChanged("ElementListe")
                MiseAJourAffichageBoutonAction()
            End If
        End Set
    End Property

    Dim _eleveurAtelierViewModel As EleveurAtelierViewModel
    Public Property eleveurAtelierViewModel As EleveurAtelierViewModel
        Get
            Return _eleveurAtelierViewModel
        End Get
        Set(value As EleveurAtelierViewModel)
            _eleveurAtelierViewModel = value
            OnPropertyChanged("eleveurAtelierViewModel")
        End Set
    End Property

    Private _eleveurButtonsViewModel As ButtonsView
    Public Property EleveurButtonsViewModel As ButtonsView
        Get
            Return _eleveurButtonsViewModel
        End Get
        Set(value As ButtonsView)
            _eleveurButtonsViewModel = value
            OnPropertyChanged("EleveurButtonsViewModel")
        End Set
    End Property

    Dim _inactifs As Boolean = False
    Property Inactifs As Boolean
        Get
            Return _inactifs
        End Get
        Set(value As Boolean)
            _inactifs = value
            OnPropertyChanged("Inactifs")
            ' Toggling the filter immediately reloads the list with the new value.
            ChargerListeEleveurs(False)
        End Set
    End Property

    Dim _entete As String
    Property Entete As String
        Get
            Return _entete
        End Get
        Set(value As String)
            _entete = value
            OnPropertyChanged("Entete")
        End Set
    End Property

    Friend Function ModificationApportee() As Boolean

        ' With no workshop sheet open there is nothing to report, so False is returned.
        If Not IsNothing(eleveurAtelierViewModel) Then
            Return eleveurAtelierViewModel.ModificationApportee()
        Else
            Return False
        End If

    End Function

    Friend Sub ChargerListeEleveurs(Optional ForcerInactif As Boolean = False)
        ' Writes the field rather than the property, so the setter's reload and notification are
        ' not triggered, and the single load below then uses True. Passing False leaves the
        ' current filter unchanged.
        If ForcerInactif Then _inactifs = True
        Me.ListeEleveurs = Me._model.ChargerListeEleveurs(Inactifs)

    End Sub

    Friend Sub MiseAJourAffichageBoutonAction()
        ' IndexOf returns -1 when ElementListe is Nothing or not found in the list, and that -1 is
        ' passed on to the button update.
        Dim index As Integer = Me.ListeEleveurs.IndexOf(Me.ElementListe)

        Me.EleveurButtonsViewModel.MiseAJourAffichageBoutonAction(EcranEnCours, index, Location.ELEVEUR)

    End Sub

    Friend Sub OpenListeEleveurs()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Me.ChargerListeEleveurs(False)
        ' The buttons object is set before AfficherEcran because AfficherEcran's final button
        ' refresh needs it.
        Me.EleveurButtonsViewModel = New ParametrageButtonsView()
        Me.AfficherEcran(EtatEcran.CONSULTATION_LISTE)
    End Sub

    Friend Sub OpenEleveur()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        ' Shows a single farmer's sheet.
        Me.AfficherEcran(EtatEcran.CONSULTATION_FICHE)

    End Sub

    Friend Sub NewEleveur()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Me.AfficherEcran(EtatEcran.AJOUT)

    End Sub

    Friend Sub OpenExploitation()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        ' OpenExploitation, OpenAtelier and OpenRation change EcranEnCours only.
        ' ActionUtilisateur, the ListeView and ElementView notifications, the header and the
        ' buttons stay as they were until the next AfficherEcran.
        EcranEnCours = EtatEcran.ECRAN_EXPLOITATION

    End Sub

    Friend Sub OpenAtelier()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        EcranEnCours = EtatEcran.ECRAN_ATELIER
    End Sub

    Friend Sub OpenRation()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        EcranEnCours = EtatEcran.ECRAN_CALCUL
    End Sub

    ''' <summary>
    ''' Construction immediately loads the list and shows the list screen, so EleveurModel must be
    ''' usable at this point.
    ''' </summary>
    Sub New()
        MyBase.New()

        Me.OpenListeEleveurs()
    End Sub

    Private Sub AfficherEcran(ByVal newEcran As EtatEcran)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        ' Both state fields are set before the notifications, so bindings read the new ListeView
        ' and ElementView values.
        ActionUtilisateur = newEcran
        EcranEnCours = newEcran
        OnPropertyChanged("ListeView")
        OnPropertyChanged("ElementView")

        ' Screen values not listed here keep the previous header.
        Select Case ActionUtilisateur
            Case EtatEcran.CONSULTATION_LISTE
                Me.Entete = TraitementChaines.Traduire("Liste éleveurs", False, False, "")
            Case EtatEcran.CONSULTATION_FICHE
                ' TransfertBase picks which of the two header texts the farmer sheet shows.
                If Not TransfertBase Then
                    Me.Entete = TraitementChaines.Traduire("Eleveur Commun", False, False, "")
                Else
                    Me.Entete = TraitementChaines.Traduire("Consultation fiche éleveur", False, False, "")
                End If
            Case EtatEcran.MODIFICATION
                Me.Entete = TraitementChaines.Traduire("Modification éleveur", False, False, "")
            Case EtatEcran.AJOUT
                Me.Entete = TraitementChaines.Traduire("Nouveau éleveur", False, False, "")
        End Select

        Me.MiseAJourAffichageBoutonAction()

    End Sub

End Class
