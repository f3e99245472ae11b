Imports System.Reflection
Public Class Param_Systeme_Elevage
    ''' <summary>
    ''' Current screen state. It decides which panel is shown, which buttons the banner offers,
    ''' whether edits count as changes, and how closing behaves.
    ''' </summary>
    Private EcranEnCours As Declarations.EtatEcran
    ''' <summary>
    ''' Declared WithEvents so that assigning it hooks Navigating and setting it to Nothing unhooks
    ''' it.
    ''' </summary>
    Dim WithEvents navigation As System.Windows.Navigation.NavigationService

    ''' <summary>
    ''' Définition du ViewModel associé à cette page
    ''' </summary>
    ''' <remarks></remarks>
    Private ViewModel As New SystemeElevageViewModel

#Region " Constructeur "

    Public Sub New()
        'appel au constructeur général
        Me.InitializeComponent()
        'Traduction automatique de la page
        TraduireForm(Me)
        'initialisation du bandeau
        ucBandeauButtons.InitParametrage()
        'par défaut l'écran est initialisé en consultation de la liste
        AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
        MiseAJourAffichageBoutonAction()
        ChargerListeElement()
    End Sub

#End Region

#Region "Chargement de la liste"
    ''' <summary>
    ''' Permet de charger l'ensemble des systèmes d'élevage de la base de données et de les mettre à disposition dans la liste
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ChargerListeElement()
        ' If loading fails, the error is reported and the list keeps its previous ItemsSource.
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            'récupération de la liste des systèmes d'élevage de la base
            lvSystemeElevage.ItemsSource = SystemeElevageViewModel.GetListeElements()
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try

    End Sub
#End Region

#Region "Saisie"
    ''' <summary>
    ''' Affection Enable des controles de saisie 
    ''' </summary>
    ''' <param name="boolAction">true : permet de passer les controles en mode saisie, false : en mode lecture seule</param>
    ''' <remarks></remarks>
    Private Sub ActiverSaisie(ByVal boolAction As Boolean)
        ' The name box and the workshop list are always enabled or disabled together.
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        txtNom.IsEnabled = boolAction
        lvAteliers.IsEnabled = boolAction
    End Sub

#End Region

#Region "enregistrement"
    ''' <summary>
    ''' Enregistre les modifications apportées dans la base de données
    ''' </summary>
    ''' <returns>Boolean : Enregistrement réussi ou pas</returns>
    ''' <remarks>Dans le cas d'une modification, appel la méthode ModifierElement du viewmodel
    ''' Dans le cas d'un ajout, appel la méthode AjouterElement du viewmodel
    ''' Après enregistrement réussi, rafraichit la liste de paramétrage</remarks>
    Private Function EnregistrerModifications() As Boolean
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' In the two consultation states no case matches, so nothing is saved, but the list is
        ' still reloaded and True is returned.
        Select Case EcranEnCours
            Case Declarations.EtatEcran.MODIFICATION
                If ViewModel.ModifierElement Then
                    'cache le bouton enregistrer
                    ucBandeauButtons.CacherBtnEnregistrer()
                Else
                    Return False
                End If
            Case Declarations.EtatEcran.AJOUT
                If ViewModel.AjouterElement Then
                    'affichage en mode modification pour afficher la modification de l'enregistrement
                    EcranEnCours = Declarations.EtatEcran.MODIFICATION
                    ucBandeauButtons.CacherBtnEnregistrer()
                Else
                    Return False
                End If
        End Select

        ChargerListeElement()
        Return True
    End Function

    Private Sub LvSystemeSelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lvSystemeElevage.SelectionChanged
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        'MAJ du bandeau ; permet la MAJ des boutons 
        MiseAJourAffichageBoutonAction()
    End Sub

#End Region

#Region "boutons"

    ''' <summary>
    ''' Traite le clic sur le bouton Enregistrer
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BtnEnregistrerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        'enregistrement et rafraichissement de la liste
        If EnregistrerModifications() Then
            ' A successful add has already switched the state to MODIFICATION, so closing goes
            ' through the modification branch and asks again only if the view model still reports
            ' changes.
            BtnFermerClick(ucBandeauButtons, New System.Windows.RoutedEventArgs)
        Else
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Traite le clic sur le bouton Afficher fiche
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BtnAfficherFicheClick(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnAfficherFicheClick

        ' The state is set to CONSULTATION_FICHE before the data is bound, so ModificationApportee
        ' returns False and no save button appears for read-only viewing.
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        'affichage de la fiche
        AfficherEcran(Declarations.EtatEcran.CONSULTATION_FICHE)
        'inactivation de la saisie
        ActiverSaisie(False)
        'MAJ du bandeau ; permet la MAJ des boutons 
        MiseAJourAffichageBoutonAction()
        'Ouvrir le système d'élevage pour consultation
        Me.DataContext = ViewModel.OpenSystemeElevage(lvSystemeElevage.SelectedItem)
        'charger les ateliers
        ChargerListeAteliers()
        'masquage de l'astérisque
        lblasterisqueNom.Visibility = Windows.Visibility.Collapsed

    End Sub

    Private Sub ChargerListeAteliers()
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            ' If loading fails, the error is reported and the previous workshop list stays in
            ' place.
            lvAteliers.ItemsSource = Me.ViewModel.ChargerListeAteliers()
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Traite le clic sur le bouton Fermer
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Function BtnFermerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) As Boolean Handles ucBandeauButtons.BtnFermerClick

        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        'selon que la fermeture est du à un clic sur le bouton fermer ou bien au clic sur le bouton retour, on traite différement
        Select Case EcranEnCours
            Case Declarations.EtatEcran.CONSULTATION_FICHE
                'affichage de la liste 
                AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
                MiseAJourAffichageBoutonAction()
                Return True
            ' Only the banner's Fermer button navigates away from the list. The Navigating handler
            ' passes Me, so it gets True here without starting a second navigation.
            Case Declarations.EtatEcran.CONSULTATION_LISTE
                'rq : destruction automatique des objets
                If sender.Equals(ucBandeauButtons.btnFermer) Then
                    'dans ce cas même si aucune modification n'a été faite la fermeture a été demandées
                    NavigationService.Navigate(Declarations.GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
                Else
                    'sinon n'a aucun effet (reste en saisie)
                    Return True
                End If
            Case Declarations.EtatEcran.MODIFICATION, Declarations.EtatEcran.AJOUT
                'si une modification a été apportée on affiche un message de sauvegarde sinon on ferme l'enregistrement
                If ModificationApportee() Then
                    ' Yes saves and then falls through to the list display below. A failed save
                    ' keeps the sheet open.
                    Dim rep As MessageBoxResult = MessageBox.Show(TraitementChaines.Traduire("Voulez-vous enregistrer les modifications apportées  ?", False, False, ""), Declarations.NOM_APPLI_AFFICHAGE, MessageBoxButton.YesNoCancel)
                    Select Case rep
                        Case MessageBoxResult.Yes
                            If Not EnregistrerModifications() Then
                                Return False
                            End If
                        Case MessageBoxResult.Cancel
                            Return False
                        ' No discards the edits by clearing DataContext before going back to the
                        ' list.
                        Case Else
                            'affichage de la liste
                            AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
                            'vidage de l'affichage
                            Me.DataContext = Nothing
                            Return True
                    End Select
                Else
                    'affichage de la liste
                    AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
                    Return True
                End If
                'Affiche la liste
                AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
                Return True
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Traite le clic sur le bouton Supprimer
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BtnSupprimerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnSupprimerClick
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim msg As String
        ' With one selection the message names that item. Otherwise it lists every selected name,
        ' one per line, e.g. "A" and "B" give the prompt, a blank line, then "A", "B".
        If lvSystemeElevage.SelectedItems.Count = 1 Then
            msg = TraitementChaines.Traduire("Voulez-vous supprimer l'élément sélectionné ?", False, False, "") & vbNewLine & vbNewLine & DirectCast(lvSystemeElevage.SelectedItem, SystemeElevage).Nom
        Else
            msg = TraitementChaines.Traduire("Voulez-vous supprimer les éléments sélectionnés ?", False, False, "") & vbNewLine & vbNewLine
            'tous les éléments sélectionnés sont cités
            msg = lvSystemeElevage.SelectedItems.Cast(Of SystemeElevage).Aggregate(msg, Function(current As String, item As SystemeElevage) current & item.Nom & vbNewLine)
        End If

        'confirmation de suppression
        Dim answer As Integer = FunctionsApplication.MsgBox(msg, MsgBoxStyle.Question + MsgBoxStyle.YesNo, Nothing)

        ' The selected items are passed for deletion before the list is reloaded, because
        ' replacing ItemsSource clears the selection.
        If answer = vbYes Then
            'suppression de l'élément dans la base (cascade)
            ViewModel.SupprimerElement(lvSystemeElevage.SelectedItems, False)
            'passage en mode consultation de la liste si ce n'est pas déjà le cas (si supression depuis la liste)
            If EcranEnCours = Declarations.EtatEcran.MODIFICATION Then
                AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
            End If
            'MAJ de la liste
            ChargerListeElement()
            'vider l'affichage
            Me.DataContext = Nothing
        End If
    End Sub


    ''' <summary>
    ''' Traite le clic sur le bouton Modifier
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BtnModifierClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnModifierClick

        ' Opens the selected item. The double-click handler only calls this when an item is
        ' selected.
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        'ouvrir le système d'élevage pour modif
        Me.DataContext = ViewModel.OpenSystemeElevage(lvSystemeElevage.SelectedItem)
        'charger les ateliers
        ChargerListeAteliers()
        'affichage en mode modification
        AfficherEcran(Declarations.EtatEcran.MODIFICATION)
        'activation de la saisie
        ActiverSaisie(True)
        'passage le focus sur la zone Nom
        txtNom.Focus()
        'affichage de l'astérisque
        lblasterisqueNom.Visibility = Windows.Visibility.Visible

    End Sub

    ''' <summary>
    ''' Traite le clic sur le bouton Ajouter
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BtnAjouterClick(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        'Ouvrir un nouveau système d'élevage
        Me.DataContext = ViewModel.CreateNewSystemeElevage
        'charger les ateliers
        ChargerListeAteliers()
        'affichage en mode ajout
        AfficherEcran(Declarations.EtatEcran.AJOUT)
        'activer la saisie
        ActiverSaisie(True)
        'passage le focus sur la zone du nom
        txtNom.Focus()
        'MAJ du bandeau ; permet la MAJ des boutons
        MiseAJourAffichageBoutonAction()
        'affichage de l'astérisque
        lblasterisqueNom.Visibility = Windows.Visibility.Visible

    End Sub
#End Region

#Region "Gestion de la barre de bouton Enregistrer"

    Private Sub TxtNomTextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtNom.TextChanged
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' This also fires when binding fills the box. In consultation states ModificationApportee
        ' is False, so the save button stays hidden.
        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            'sinon cache le bouton enregistrer
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    ''' <summary>
    ''' Detecte la modification de la saisie
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ModificationApportee() As Boolean
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        'en lecture seule, jamais de modif
        If EcranEnCours = Declarations.EtatEcran.CONSULTATION_LISTE Or EcranEnCours = Declarations.EtatEcran.CONSULTATION_FICHE Then
            Return False
        End If
        Return ViewModel.ModificationApportee

    End Function

#End Region

#Region "Gestion du bandeau"

    ''' <summary>
    ''' Permet de mettre à jour l'affichage du bandeau de boutons
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub MiseAJourAffichageBoutonAction()
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' SelectedIndex is -1 when nothing is selected, for example right after the list is
        ' reloaded.
        ucBandeauButtons.MiseAJourAffichageBoutonAction(EcranEnCours, lvSystemeElevage.SelectedIndex, Declarations.Location.MONDIAL)
    End Sub


#End Region

#Region "Gestion des écrans"

    ''' <summary>
    ''' Permet d'afficher ou de masquer des éléments de l'écran
    ''' </summary>
    ''' <param name="NewEcran"></param>
    ''' <remarks></remarks>
    Private Sub AfficherEcran(ByVal newEcran As Declarations.EtatEcran)
        'affichage de l'écran
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' The state must be set before the banner is refreshed at the end, because that refresh
        ' reads EcranEnCours.
        EcranEnCours = newEcran

        Select Case EcranEnCours
            Case Declarations.EtatEcran.CONSULTATION_LISTE
                'affichage du titre
                txtbTitre.Text = TraitementChaines.Traduire("Gestion des systèmes d'élevage", False, False, "")
                grdListe.Visibility = Windows.Visibility.Visible
                grdFiche.Visibility = Windows.Visibility.Collapsed
            Case Declarations.EtatEcran.CONSULTATION_FICHE
                'affichage du titre
                txtbTitre.Text = TraitementChaines.Traduire("Fiche système d'élevage", False, False, "")
                grdListe.Visibility = Windows.Visibility.Collapsed
                grdFiche.Visibility = Windows.Visibility.Visible
            Case Declarations.EtatEcran.MODIFICATION
                'affichage du titre
                txtbTitre.Text = TraitementChaines.Traduire("Modification système d'élevage", False, False, "")
                grdListe.Visibility = Windows.Visibility.Collapsed
                grdFiche.Visibility = Windows.Visibility.Visible
            Case Declarations.EtatEcran.AJOUT
                'affichage du titre
                txtbTitre.Text = TraitementChaines.Traduire("Ajout système d'élevage", False, False, "")
                grdListe.Visibility = Windows.Visibility.Collapsed
                grdFiche.Visibility = Windows.Visibility.Visible
        End Select

        MiseAJourAffichageBoutonAction()

    End Sub

    Private Sub LvSystemeMouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lvSystemeElevage.MouseDoubleClick
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' A double-click on an empty area with no selection does nothing.
        If IsNothing(lvSystemeElevage.SelectedItem) Then Exit Sub
        ' Administrators go straight to editing. Other users get the read-only sheet.
        If Declarations.ADMINISTRATEUR Then
            'administrateur
            BtnModifierClick(sender, New System.Windows.RoutedEventArgs)
        Else
            'utilisateur
            BtnAfficherFicheClick(sender, New System.Windows.RoutedEventArgs)
        End If
    End Sub
#End Region


#Region "évènement des ateliers"
    Private Sub ChkAteliersClick(sender As System.Object, e As System.Windows.RoutedEventArgs)
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Passing the checkbox as sender marks this as a checkbox click, whose state the TwoWay
        ' binding has already toggled.
        ListeAteliersClick(sender)

    End Sub

    ''' <summary>
    ''' sender is Nothing for the keyboard path, where the code toggles the state itself. Otherwise
    ''' it is the clicked checkbox.
    ''' </summary>
    Private Sub ListeAteliersClick(Optional ByVal sender As Object = Nothing)
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        'vérifie que la liste des ateliers est chargée
        Dim item As Object
        item = lvAteliers.ItemsSource
        ' There is no list before a sheet has been opened.
        If IsNothing(item) Then Exit Sub
        'on interdit ce type de traitement si fiche uniquement
        If EcranEnCours = Declarations.EtatEcran.CONSULTATION_FICHE Then Exit Sub
        ' Only used on the keyboard path. On a checkbox click the selected row may differ from the
        ' clicked one, so the code reads the checkbox's DataContext instead.
        Dim caract As Atelier = lvAteliers.SelectedItem
        'on teste si le clic provient de la case de sélection ou bien de la ligne
        Dim i As Integer
        If IsNothing(sender) Then
            'clic sur la ligne
            i = lvAteliers.SelectedItem.Code_atelier
            caract.Etat.EstSelectionne = Not caract.Etat.EstSelectionne 'switch l'état
        Else
            'clic sur la case à coché 
            i = sender.DataContext.Code_atelier
            'pas de traitement, l'état est géré directement par XAML
        End If
        'rafraichir la liste
        lvAteliers.ItemsSource = ViewModel.RafraichitListeAteliers(lvAteliers.ItemsSource, i)

        ' The save button is re-evaluated after each toggle, so unticking back to the original set
        ' can hide it again.
        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            'sinon cache le bouton enregistrer
            ucBandeauButtons.CacherBtnEnregistrer()
        End If

    End Sub

    Private Sub LvAteliersKeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles lvAteliers.KeyUp
        'clic de sélection clavier
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        'si touche Space et si élément sélectionné
        If e.Key = System.Windows.Input.Key.Space And Not IsNothing(lvAteliers.SelectedItem) Then
            ListeAteliersClick()
        End If
    End Sub

    Private Sub NavigationServiceNavigating(sender As Object, e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles navigation.Navigating
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' The same save prompt as the Fermer button. Cancel or a failed save keeps the page.
        If BtnFermerClick(Me, New System.Windows.RoutedEventArgs) = False Then
            e.Cancel = True
        Else
            ' Unhooks the handler so the page being left does not prompt again on later
            ' navigations.
            navigation = Nothing
        End If
    End Sub

#End Region

    ''' <summary>
    ''' NavigationService is only available once the page is loaded in a navigation host. Assigning
    ''' it here hooks Navigating.
    ''' </summary>
    Private Sub ParamAtelierLoaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        'Permet d'intercepter la navigation vers une autre page
        navigation = Me.NavigationService
    End Sub
End Class
