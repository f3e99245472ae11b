''' <summary>
''' Provides a WPF page for managing measurement units, switching one form between four screen
''' states (list, read-only record, edit, add) held in _ecranEnCours. AfficherEcran sets that state
''' and the grids, then refreshes the button bar, and every button handler moves the page through
''' those states. Edits go through the ViewModel instance, while the list is reloaded from the
''' shared UniteMesureViewModel.GetListeElements after each save or delete. BtnFermerClick decides
''' whether leaving is allowed, and both the close button and page navigation rely on its result.
''' When Init supplies a parent page, closing shuts the hosting window instead of returning to the
''' list.
''' </summary>
Public Class Param_Unite_Mesure

    ''' <summary>
    ''' Raised only when closing with a parent page set and no unsaved change remains, including
    ''' after the user chose to save; it is not raised when the user discards changes.
    ''' </summary>
    Public Event ListeUnitesChanged()

    ''' <summary>
    ''' Current screen state, written only by AfficherEcran and by EnregistrerModifications after a
    ''' successful add; ModificationApportee and the button bar both read it.
    ''' </summary>
    Private _ecranEnCours As Declarations.EtatEcran
    ''' <summary>
    ''' Non-null only after Init; a set value makes closing shut the hosting window instead of going
    ''' back to the list.
    ''' </summary>
    Private _parentPage As Object


    ''' <summary>
    ''' Captured on Loaded so Navigating can be handled; set back to Nothing once leaving is
    ''' accepted, which unhooks the WithEvents handler.
    ''' </summary>
    Private WithEvents navigation As System.Windows.Navigation.NavigationService


    Dim ViewModel As New UniteMesureViewModel

    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        'initialiser le contenu de la page
        TraduireForm(Me)
        ucBandeauButtons.InitParametrage()
        ' AfficherEcran already refreshes the button bar, but the list is loaded afterwards, so
        ' the bar is first computed with no selection.
        AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
        MiseAJourAffichageBoutonAction()
        ChargerListeElement()
    End Sub

    ''' <summary>
    ''' Used when the page is opened from another form: the parent is stored and the page starts
    ''' straight in add mode with an empty unit.
    ''' </summary>
    Public Sub Init(ByVal page As Object)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'initialiser le contenu de la page

        _parentPage = page

        'Se positionner directement  en ajout
        BtnAjouterClick(ucBandeauButtons, New RoutedEventArgs)
    End Sub

#Region "Méthodes privées"

    Private Sub ChargerListeElement()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' The list comes from the shared member on the type, not from the ViewModel instance, so
        ' it reflects what has been stored; a failure is only logged and the list keeps its
        ' previous source.
        Try
            'charge la liste
            lvUniteMesure.ItemsSource = UniteMesureViewModel.GetListeElements
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Only the name box is toggled; the asterisk label is handled by each caller.
    ''' </summary>
    Private Sub ActiverSaisie(ByVal boolAction As Boolean)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'desactivation
        txtNom.IsEnabled = boolAction
    End Sub

    Private Function EnregistrerModifications() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Consultation states save nothing and simply reload the list, returning True; a failed
        ' add or modify returns False before the reload so the form keeps its content.
        Select Case _ecranEnCours
            Case Declarations.EtatEcran.MODIFICATION
                If ViewModel.ModifierElement Then
                    'cacher le bouton enregistrer
                    ucBandeauButtons.CacherBtnEnregistrer()
                Else
                    Return False
                End If
            Case Declarations.EtatEcran.AJOUT
                If ViewModel.AjouterElement() Then
                    'on passe directement en modification
                    _ecranEnCours = Declarations.EtatEcran.MODIFICATION
                    'cacher le bouton enregistrer
                    ucBandeauButtons.CacherBtnEnregistrer()
                Else
                    Return False
                End If
        End Select

        ChargerListeElement()

        Return True
    End Function

#End Region

    Private Sub LvUniteSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lvUniteMesure.SelectionChanged

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        MiseAJourAffichageBoutonAction()

    End Sub

    Private Sub BtnEnregistrerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'Enregistrement des modifications
        If EnregistrerModifications() Then
            ' After a successful save the close logic runs with the bar as sender, so it either
            ' closes the parent window or returns to the list.
            BtnFermerClick(ucBandeauButtons, New RoutedEventArgs)
        End If
    End Sub

    Private Sub BtnAfficherFicheClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnAfficherFicheClick

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Read-only view: the state is set before the bar refresh so the bar sees
        ' CONSULTATION_FICHE.
        AfficherEcran(Declarations.EtatEcran.CONSULTATION_FICHE)
        'desactivation
        ActiverSaisie(False)
        MiseAJourAffichageBoutonAction()

        ' Context passé en paramètre pour récupérer l'identité de la fiche affiché
        Me.DataContext = ViewModel.OpenUniteMesure(lvUniteMesure.SelectedItem)

        ' The required-field marker is hidden because the name cannot be edited here.
        lblasterisqueNom.Visibility = Windows.Visibility.Hidden

    End Sub

    ''' <summary>
    ''' Returns False only when the user cancels or a save fails; NavigationServiceNavigating uses
    ''' that to cancel navigation, and every other path returns True.
    ''' </summary>
    Private Function BtnFermerClick(sender As Object, e As RoutedEventArgs) As Boolean Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)


        Select Case _ecranEnCours
            Case Declarations.EtatEcran.CONSULTATION_FICHE
                AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
                'devalider tous les boutons
                MiseAJourAffichageBoutonAction()
                Return True

            Case Declarations.EtatEcran.CONSULTATION_LISTE
                'si c'est indiqué explicitement que c'est le bouton fermer alors on fait une navigation arriere
                If sender.Equals(ucBandeauButtons.btnFermer) Then
                    'effectuer une navigation arriere
                    NavigationService.Navigate(Declarations.GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
                Else
                    Return True
                End If

            Case Declarations.EtatEcran.MODIFICATION, Declarations.EtatEcran.AJOUT
                If ModificationApportee() Then
                    ' Yes saves then continues to the parent-page handling below, Cancel keeps the
                    ' form, and any other answer (No) leaves the edits unsaved.
                    Select Case FunctionsApplication.MsgBox(TraitementChaines.Traduire("Voulez-vous enregistrer les modifications apportées ?", False, False, ""), MsgBoxStyle.YesNoCancel, Nothing)
                        Case MsgBoxResult.Yes
                            'on enregistre avant la fermeture
                            If Not EnregistrerModifications() Then
                                ' A failed save keeps the user on the form and, through
                                ' Navigating, cancels the navigation.
                                Return False
                            End If
                        Case MsgBoxResult.Cancel
                            'on en fait rien
                            Return False

                        Case Else
                            'si la pageParent est renseignée alors fermer la page courante
                            If Not IsNothing(_parentPage) Then

                                Dim fermerFenetre As Boolean
                                fermerFenetre = True
                                ' Me.Parent is converted to Window, so with a parent page this
                                ' control must be hosted directly in a Window.
                                Dim fenetreParente As Window
                                fenetreParente = Me.Parent
                                fenetreParente.Close()

                                'on a pas l'information que la fenetre a ete fermée on ne peut donc pas mettre à jour la liste
                                Return True
                            End If

                            'sinon retourner à l'écran de consultation
                            AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
                            ' Clearing the context detaches the form from the discarded element.
                            Me.DataContext = Nothing

                            Return True

                    End Select
                End If

                'si la pageParent est renseignée alors fermer la page courante
                If Not IsNothing(_parentPage) Then
                    ' Raised before closing so the parent can refresh its own list of units.
                    RaiseEvent ListeUnitesChanged()
                    'd'abord fermer la page courante pour libérer la possibilité d'accéder à la fiche parente
                    Dim fenetreParente As Window
                    fenetreParente = Me.Parent
                    fenetreParente.Close()

                    Return True
                End If

                ' Without a parent page, edit and add states fall back to the list.
                AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)

                Return True

        End Select

        Return True
    End Function

    Private Sub BtnSupprimerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnSupprimerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'Message de conirmation
        Dim msg As String
        ' One selected item shows its single name; otherwise every name is appended on its own
        ' line, e.g. "kg" and "m" give the question, two line breaks, then "kg" newline "m"
        ' newline.
        If lvUniteMesure.SelectedItems.Count = 1 Then
            msg = Traduire("Voulez-vous supprimer l'élément sélectionné ?", False, False, "") & ControlChars.NewLine & ControlChars.NewLine & DirectCast(lvUniteMesure.SelectedItem, UniteMesure).Nom
        Else
            msg = Traduire("Voulez-vous supprimer les éléments sélectionnés ?", False, False, "") & ControlChars.NewLine & ControlChars.NewLine
            msg = lvUniteMesure.SelectedItems.Cast(Of UniteMesure)().Aggregate(msg, Function(current, item) current & (item.Nom & ControlChars.NewLine))
        End If

        If FunctionsApplication.MsgBox(msg, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, Nothing) = CInt(MsgBoxResult.Yes) Then
            'suppression
            ViewModel.SupprimerElement(lvUniteMesure.SelectedItems, False)
            ' Only the edit state returns to the list here; other states keep their screen.
            If _ecranEnCours = Declarations.EtatEcran.MODIFICATION Then
                AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
            End If
            ChargerListeElement()
            'on enleve le contexte
            Me.DataContext = Nothing
        End If
    End Sub

    Private Sub BtnModifierClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnModifierClick

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' The selected list item is opened into the form before the state switch, so the bar is
        ' refreshed with the element already bound.
        Me.DataContext = ViewModel.OpenUniteMesure(lvUniteMesure.SelectedItem)
        AfficherEcran(Declarations.EtatEcran.MODIFICATION)

        'Activer la saisie
        ActiverSaisie(True)

        txtNom.Focus()
        lblasterisqueNom.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub BtnAjouterClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' A new empty unit becomes the form's context; Init relies on this to open in add mode.
        Me.DataContext = ViewModel.CreateNewUniteMesure

        AfficherEcran(Declarations.EtatEcran.AJOUT)
        'activer la saisie
        ActiverSaisie(True)
        txtNom.Focus()
        'mettre à jour les boutons du bandeau
        MiseAJourAffichageBoutonAction()
        lblasterisqueNom.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub TxtNomTextChanged(sender As Object, e As TextChangedEventArgs) Handles txtNom.TextChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' In consultation states ModificationApportee is always False, so the save button stays
        ' hidden while browsing.
        If ModificationApportee() Then
            'on affiche le bouton enregistrer
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            'on cache le bouton enregistrer
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    Private Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Consultation states never count as modified, whatever the ViewModel reports.
        If (_ecranEnCours = Declarations.EtatEcran.CONSULTATION_LISTE Or _ecranEnCours = Declarations.EtatEcran.CONSULTATION_FICHE) Then
            Return False
        Else
            Return ViewModel.ModificationApportee
        End If
    End Function

    Private Sub MiseAJourAffichageBoutonAction()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' The bar receives the state and SelectedIndex, which is -1 when nothing is selected, to
        ' decide which actions to show.
        ucBandeauButtons.MiseAJourAffichageBoutonAction(_ecranEnCours, lvUniteMesure.SelectedIndex, Declarations.Location.MONDIAL)
    End Sub

    Private Sub AfficherEcran(ByVal newEcran As Declarations.EtatEcran)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' changement de l'etat de l'ecran courant
        _ecranEnCours = newEcran

        ' affichage selon l'écran à afficher
        Select Case _ecranEnCours
            ' Only the list state shows the list grid; the other three states share the record
            ' grid and differ only by title.
            Case Declarations.EtatEcran.CONSULTATION_LISTE
                txtbTitre.Text = Traduire("Gestion des unités", False, False, "")
                grdListe.Visibility = Visibility.Visible
                grdFiche.Visibility = Visibility.Hidden
            Case Declarations.EtatEcran.CONSULTATION_FICHE
                txtbTitre.Text = Traduire("Fiche unité", False, False, "")
                grdListe.Visibility = Visibility.Hidden
                grdFiche.Visibility = Visibility.Visible
            Case Declarations.EtatEcran.MODIFICATION
                txtbTitre.Text = Traduire("Modification unité", False, False, "")
                grdListe.Visibility = Visibility.Hidden
                grdFiche.Visibility = Visibility.Visible
            Case Declarations.EtatEcran.AJOUT
                txtbTitre.Text = Traduire("Ajout unité", False, False, "")
                grdListe.Visibility = Visibility.Hidden
                grdFiche.Visibility = Visibility.Visible
        End Select

        'mise à jour du bandeaux
        MiseAJourAffichageBoutonAction()

    End Sub

    Private Sub LvUniteMouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lvUniteMesure.MouseDoubleClick

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Si aucune unité  de base sélectionnée
        If IsNothing(lvUniteMesure.SelectedItem) Then Exit Sub

        ' Si l'utilisateur est administrateur
        If ADMINISTRATEUR Then
            BtnModifierClick(sender, New RoutedEventArgs)
        Else
            BtnAfficherFicheClick(sender, New RoutedEventArgs)
        End If

    End Sub

    Private Sub NavigationServiceNavigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles navigation.Navigating
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Leaving is vetoed when BtnFermerClick returns False; otherwise the handler is detached
        ' so later navigations are not intercepted again.
        If Not BtnFermerClick(Me, New RoutedEventArgs) Then
            e.Cancel = True
        Else
            navigation = Nothing
        End If
    End Sub

    Private Sub ParamAtelierLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' NavigationService is only available once the page is loaded, so it is captured here
        ' rather than in the constructor.
        navigation = Me.NavigationService
    End Sub

End Class
