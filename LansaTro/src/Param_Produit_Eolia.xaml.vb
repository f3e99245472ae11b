' Manages products per country in a WPF page that switches between a list view, a read-only
' record, an edit form and an add form. The field _ecranEnCours holds the current mode, and
' AfficherEcran is the only place shown that sets it directly, together with the title, the
' visible grid and the toolbar buttons. Records are loaded, created, saved and deleted through the
' ViewModel field, while the list comes from a static query on the country picked in cboPaysListe.
' BtnFermerClick decides whether leaving the current mode is allowed, and the Navigating handler
' reuses it to cancel page navigation when the user cancels or a save fails.
Imports System.Windows
Imports System.Windows.Navigation


Public Class Param_Produit_Eolia
    Inherits System.Windows.Controls.Page


    ''' <summary>
    ''' Current screen mode; read by the save, close, change-check and button logic to choose their
    ''' branch, so it must be changed through AfficherEcran except where an add turns into a
    ''' modification.
    ''' </summary>
    Private _ecranEnCours As EtatEcran
    ''' <summary>
    ''' Declared WithEvents so that assigning it in the Loaded handler attaches
    ''' NavigationServiceNavigating, and resetting it to Nothing detaches it.
    ''' </summary>
    Private WithEvents navigation As NavigationService

    ''' <summary>
    ''' Single view model instance shared by every mode; it holds the record being edited and
    ''' answers whether it has pending changes.
    ''' </summary>
    Dim ViewModel As ProduitEoliaViewModel = New ProduitEoliaViewModel()

#Region "Gestion global des paramètres"

    ''' <summary>
    ''' Order matters: the page is translated and the toolbar prepared before the first mode is
    ''' shown, and countries are loaded before products because the product query needs a selected
    ''' country.
    ''' </summary>
    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        GestionApplication.TraduireForm(Me)

        ' Puts the shared toolbar control in its parameter-screen layout before any mode-dependent
        ' button update is applied.
        ucBandeauButtons.InitParametrage()

        'On affiche l'écran en mode Consultation des éléments
        AfficherEcran(EtatEcran.CONSULTATION_LISTE)

        'Renseigne les bons boutons à afficher
        MiseAJourAffichageBoutonAction()

        'Charger la liste code et libellé
        ChargerListePays()
        ' Loads products for whichever country ChargerListePays selected; when no country has code
        ' 1, nothing is selected and this call leaves the list unchanged.
        ChargerListeElement()

    End Sub

    ''' <summary>
    ''' Fills the product list for the selected country only; with no selection the previous
    ''' ItemsSource stays in place, and any exception is logged rather than rethrown.
    ''' </summary>
    Private Sub ChargerListeElement()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            '==============================================
            ' Charger la liste des éléments pour un pays donné
            '==============================================
            If Not IsNothing(cboPaysListe.SelectedItem) Then
                Dim obj As Pays
                obj = CType(cboPaysListe.SelectedItem, Pays)
                ' The query is keyed on the country's Code_pays; it is called on the class, so it
                ' does not use the page's ViewModel instance.
                lvProduitEolia.ItemsSource = ProduitEoliaViewModel.GetListeElementsByPays(obj.Code_pays)
            End If

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

    End Sub

    ''' <summary>
    ''' Fills the region list from RegionModel, passing False to GetListeElements; failures are
    ''' logged only.
    ''' </summary>
    Private Sub ChargerListeRegions()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            '==============================================
            ' Charger la liste des régions
            '==============================================
            lvRegions.ItemsSource = RegionModel.GetListeElements(False)
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    Private Sub ChargerListePays()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' The list and the combo box each receive the result of a separate CloneListe call on the
        ' same reference list.
        Try
            Dim listeRef As List(Of Pays)

            listeRef = PaysViewModel.GetListeElements()

            lvPays.ItemsSource = FunctionsApplication.CloneListe(listeRef)
            cboPaysListe.ItemsSource = FunctionsApplication.CloneListe(listeRef)

            'France par défaut
            For Each deviseListe As Pays In cboPaysListe.ItemsSource
                ' The first country whose code is 1 becomes the selection; in WPF, setting
                ' SelectedItem raises SelectionChanged, so CboPaysListeSelectionChanged also
                ' reloads the products here.
                If deviseListe.Code_pays = 1 Then
                    cboPaysListe.SelectedItem = deviseListe
                    Exit For
                End If
            Next

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Only the name box and the deactivated checkbox are toggled; the region tree is not touched
    ''' here.
    ''' </summary>
    Private Sub ActiverSaisie(ByVal boolAction As Boolean)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        '============================================
        ' Saisie Enabled ou disabled
        '============================================
        txtNom.IsEnabled = boolAction
        chkDesactive.IsEnabled = boolAction
    End Sub

    ''' <summary>
    ''' Returns False only when the view model refuses the add or the update, so callers can keep
    ''' the user in the form; in read-only modes no branch matches and it still reloads the list and
    ''' returns True.
    ''' </summary>
    Private Function EnregistrerModifications() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        '============================================
        ' Enregistrer les modifications
        '============================================
        Select Case _ecranEnCours
            Case EtatEcran.MODIFICATION

                If ViewModel.ModifierElement() Then
                    ucBandeauButtons.CacherBtnEnregistrer()
                Else
                    Return False
                End If

            Case EtatEcran.AJOUT

                ' After a successful add the mode becomes MODIFICATION, so a later save updates
                ' the same record instead of inserting it again.
                If ViewModel.AjouterElement() Then

                    ' L'action d'ajout est convertie en modification
                    _ecranEnCours = EtatEcran.MODIFICATION

                    ' bouton enregistrer grisé
                    ucBandeauButtons.CacherBtnEnregistrer()

                Else
                    Return False
                End If
        End Select

        'Rafraichir l'ensemble des éléments
        ChargerListeElement()

        Return True

    End Function

    Private Sub LvProduitEoliaSelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lvProduitEolia.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        '===========================================
        ' Modification du code sélectionné
        '===========================================
        ' => modification du bouton disponible
        MiseAJourAffichageBoutonAction()
    End Sub

    ''' <summary>
    ''' A successful save is followed by the close logic with the toolbar as sender, which takes the
    ''' edit branch of BtnFermerClick and returns to the list unless the view model still reports
    ''' changes.
    ''' </summary>
    Private Sub BtnEnregistrerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        '===========================================
        ' Enregistrement de la saise
        '===========================================
        If EnregistrerModifications() Then
            BtnFermerClick(ucBandeauButtons, New System.Windows.RoutedEventArgs)
        End If

    End Sub

    ''' <summary>
    ''' Opens the selected product read-only: the mode is switched first, then inputs are disabled,
    ''' and the required-field asterisk is hidden because nothing can be typed.
    ''' </summary>
    Private Sub BtnAfficherFicheClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnAfficherFicheClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        '===========================================
        ' Affichage de la fiche de l'élément sélectionné
        '===========================================
        'Modification de l'écran en cours
        AfficherEcran(EtatEcran.CONSULTATION_FICHE)

        ActiverSaisie(False)

        'Modification du burieau en cours
        MiseAJourAffichageBoutonAction()

        'Chargement des données de la fiche sélectionnée
        Me.DataContext = ViewModel.OpenProduitEolia(CType(lvProduitEolia.SelectedItem, ProduitEolia))
        lblasterisqueNom.Visibility = Visibility.Hidden
    End Sub


    ''' <summary>
    ''' Returns whether leaving the current mode may proceed; False means the user cancelled or the
    ''' save failed, and the Navigating handler uses that to cancel page navigation.
    ''' </summary>
    Private Function BtnFermerClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) As Boolean Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        '===========================================
        ' Retour à l'écran précédent
        '===========================================
        Dim rep As MessageBoxResult

        Select Case _ecranEnCours
            ' From the read-only record, closing always returns to the list, with no prompt.
            Case EtatEcran.CONSULTATION_FICHE

                ' Revenir à l'écran de liste
                AfficherEcran(EtatEcran.CONSULTATION_LISTE)

                'Modification du burieau en cours
                MiseAJourAffichageBoutonAction()

                Return True


            Case EtatEcran.CONSULTATION_LISTE
                ' Only the toolbar's own close button leaves to the empty page; other senders,
                ' such as the page itself during navigation, just get True so the navigation
                ' already under way goes ahead.
                If (sender.Equals(ucBandeauButtons.btnFermer)) Then
                    'Revenir à l'écran vide
                    NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
                    Return True
                Else
                    Return True
                End If

            ' Edit and add modes prompt only when the view model reports changes; Yes saves and
            ' falls through to the list, Cancel keeps the form and returns False, and No discards
            ' by clearing DataContext.
            Case EtatEcran.MODIFICATION, EtatEcran.AJOUT

                'Test des modification s'il y en a
                If ModificationApportee() = True Then
                    'S'il y a des modifications proposer d'enregistrer
                    rep = MessageBox.Show(TraitementChaines.Traduire("Voulez-vous enregistrer les modifications apportées  ?", False, False, ""), Declarations.NOM_APPLI_AFFICHAGE, MessageBoxButton.YesNoCancel)

                    If rep = MessageBoxResult.Yes Then

                        'Sauvegarde
                        If EnregistrerModifications() = False Then
                            Return False
                        End If

                    ElseIf rep = MessageBoxResult.Cancel Then

                        'Pas d'action si l'on annule
                        Return False

                    Else

                        'M'sage non
                        'Revenir à l'écran de liste
                        AfficherEcran(EtatEcran.CONSULTATION_LISTE)

                        'Vider le contenu de la fiche
                        Me.DataContext = Nothing

                        Return True

                    End If

                Else
                    'Revenir à l'écran de liste
                    AfficherEcran(EtatEcran.CONSULTATION_LISTE)
                    Return True

                End If

                'Revenir à l'écran de liste
                AfficherEcran(EtatEcran.CONSULTATION_LISTE)
                Return True

        End Select

        Return True
    End Function

    ''' <summary>
    ''' The selected product is loaded into DataContext and the region tree filled before the mode
    ''' switches, so the form shows data as soon as it becomes visible.
    ''' </summary>
    Private Sub BtnModifierClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnModifierClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        '===========================================
        ' Passage en mode modification
        '===========================================
        Me.DataContext = ViewModel.OpenProduitEolia(CType(lvProduitEolia.SelectedItem, ProduitEolia))
        treeLocation.ItemsSource = ViewModel.GetListeRegions()
        AfficherEcran(EtatEcran.MODIFICATION)
        ActiverSaisie(True)
        txtNom.Focus()
        lblasterisqueNom.Visibility = Visibility.Visible
    End Sub

    ''' <summary>
    ''' Starts from a fresh product from the view model; the mode becomes AJOUT, and
    ''' EnregistrerModifications later turns it into MODIFICATION after the first save.
    ''' </summary>
    Private Sub BtnAjouterClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        '===========================================
        ' Passage en mode ajout
        '===========================================
        Me.DataContext = ViewModel.CreateNewProduitEolia()
        AfficherEcran(EtatEcran.AJOUT)
        ActiverSaisie(True)
        txtNom.Focus()
        MiseAJourAffichageBoutonAction()
        treeLocation.ItemsSource = ViewModel.GetListeRegions()
        lblasterisqueNom.Visibility = Visibility.Visible
    End Sub

    ''' <summary>
    ''' Each keystroke re-evaluates pending changes so the save button appears or disappears as the
    ''' name is edited.
    ''' </summary>
    Private Sub TxtNomTextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtNom.TextChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        '===========================================
        ' Vérification des modifications apportées
        '===========================================
        CheckModifications()
    End Sub

    ''' <summary>
    ''' Handles both Checked and Unchecked so toggling the checkbox back to its earlier state is
    ''' also re-evaluated.
    ''' </summary>
    Private Sub TxtDesactiveCheckedChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkDesactive.Checked, chkDesactive.Unchecked
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        '===========================================
        ' Vérification des modifications apportées
        '===========================================
        CheckModifications()
    End Sub

#End Region


    ''' <summary>
    ''' Read-only modes always report no changes, so closing from them never prompts and
    ''' CheckModifications hides the save button there.
    ''' </summary>
    Private Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        '==========================================
        ' Vérifier si une modification a été apportée
        '==========================================

        If _ecranEnCours = EtatEcran.CONSULTATION_LISTE Or _ecranEnCours = EtatEcran.CONSULTATION_FICHE Then
            Return False
        End If

        Return ViewModel.ModificationApportee()

    End Function


    ''' <summary>
    ''' Passes the mode, the selected index (-1 when nothing is selected) and Location.MONDIAL,
    ''' letting the toolbar choose which actions to enable.
    ''' </summary>
    Private Sub MiseAJourAffichageBoutonAction()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        '==========================================
        ' Adapte l'affichage des boutons pour l'utilisateur
        '==========================================
        ucBandeauButtons.MiseAJourAffichageBoutonAction(_ecranEnCours, lvProduitEolia.SelectedIndex, Location.MONDIAL)

    End Sub


    ''' <summary>
    ''' The field is set before the Select, so the button update at the end and any handler running
    ''' afterwards see the new mode; the list mode shows grdListe, and the other three modes show
    ''' grdFiche with a mode-specific translated title.
    ''' </summary>
    Private Sub AfficherEcran(ByVal newEcran As EtatEcran)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        '==========================================
        ' Modification de l'écran en cours
        '==========================================

        Dim Titre As String

        'Définition du titre en fonction du mode (lecture, écriture)
        _ecranEnCours = newEcran

        Select Case _ecranEnCours

            Case EtatEcran.CONSULTATION_LISTE
                Titre = "Gestion des produits Nutrilia"
                txtbTitre.Text = TraitementChaines.Traduire(Titre, False, False, "")
                'Affichage des grilles
                grdListe.Visibility = Visibility.Visible
                grdFiche.Visibility = Visibility.Hidden

            Case EtatEcran.CONSULTATION_FICHE
                Titre = "Fiche produit Nutrilia"
                txtbTitre.Text = TraitementChaines.Traduire(Titre, False, False, "")
                'Affichage des grilles
                grdListe.Visibility = Visibility.Hidden
                grdFiche.Visibility = Visibility.Visible

            Case EtatEcran.MODIFICATION

                Titre = "Modification produit Nutrilia"

                txtbTitre.Text = TraitementChaines.Traduire(Titre, False, False, "")

                'Affichage des grilles
                grdListe.Visibility = Visibility.Hidden
                grdFiche.Visibility = Visibility.Visible

            Case EtatEcran.AJOUT
                Titre = "Ajout produit Nutrilia"

                txtbTitre.Text = TraitementChaines.Traduire(Titre, False, False, "")

                'Affichage des grilles
                grdListe.Visibility = Visibility.Hidden
                grdFiche.Visibility = Visibility.Visible

        End Select

        'Renseigne les bons boutons à afficher
        MiseAJourAffichageBoutonAction()

    End Sub

#Region "Aide"

    ''' <summary>
    ''' A double-click on a row opens it for editing when ADMINISTRATEUR is set and read-only
    ''' otherwise; a click on empty space with no selection does nothing.
    ''' </summary>
    Private Sub LvProduitEoliaMouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lvProduitEolia.MouseDoubleClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Not IsNothing(lvProduitEolia.SelectedItem) Then
            If ADMINISTRATEUR Then
                BtnModifierClick(sender, New System.Windows.RoutedEventArgs)
            Else
                BtnAfficherFicheClick(sender, New System.Windows.RoutedEventArgs)
            End If
        End If
    End Sub


#End Region

#Region "Navigation"
    ''' <summary>
    ''' Every page navigation first runs the close logic with the page as sender; for example, in
    ''' edit mode with changes, choosing Cancel returns False and the navigation is cancelled.
    ''' </summary>
    Private Sub NavigationServiceNavigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles navigation.Navigating
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'détection de fermeture de page
        If Not BtnFermerClick(Me, New System.Windows.RoutedEventArgs) Then
            e.Cancel = True
        Else
            'si suppression d'écran il faut libérer le service
            navigation = Nothing
        End If

    End Sub

    ''' <summary>
    ''' The page's NavigationService is only available once the page is hosted, so it is captured
    ''' here rather than in the constructor.
    ''' </summary>
    Private Sub ParamAtelierLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'chargement du service de navigation
        navigation = NavigationService
    End Sub

#End Region

#Region "partie graphique propre à la page"

    ''' <summary>
    ''' Builds one confirmation text for one or several selected products, then deletes all selected
    ''' items through the view model and reloads the list.
    ''' </summary>
    Private Sub BtnSupprimerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnSupprimerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        '===========================================
        ' Suppression des produits sélectionnés
        '===========================================
        'Réponse de la boîte de message
        Dim rep As Integer = MsgBoxResult.Cancel
        Dim Message As String
        Dim Nom As String

        Nom = CType(lvProduitEolia.SelectedItem, ProduitEolia).Nom

        If lvProduitEolia.SelectedItems.Count = 1 Then
            'Sélection d'un seul élément
            Message = TraitementChaines.Traduire("Voulez-vous supprimer l'élément sélectionné ?", False, False, "") & vbCrLf & vbCrLf & Nom
        Else
            'Sélection de plusieurs éléments
            Message = TraitementChaines.Traduire("Voulez-vous supprimer les éléments sélectionnés ?", False, False, "") & vbCrLf & vbCrLf

            ' Appends each selected name followed by a line break to the translated header; for
            ' example, names A and B give the header, a blank line, then A and B on separate
            ' lines.
            Message = lvProduitEolia.SelectedItems.Cast(Of ProduitEolia)().Aggregate(Message, Function(ByVal current As String, ByVal item As ProduitEolia) current & item.Nom & vbCrLf)

        End If

        rep = FunctionsApplication.MsgBox(Message, vbYesNo, Nothing)
        If rep = MsgBoxResult.Yes Then

            ViewModel.SupprimerElement(lvProduitEolia.SelectedItems, False)

            ' Leaves the edit form after a delete; from the read-only record the mode is
            ' unchanged, though DataContext is still cleared below.
            If _ecranEnCours = EtatEcran.MODIFICATION Then
                AfficherEcran(EtatEcran.CONSULTATION_LISTE)
            End If

            'Rafraichir l'ensemble des éléments
            ChargerListeElement()
            Me.DataContext = Nothing
        End If

    End Sub


    ''' <summary>
    ''' Re-evaluates pending changes when a region box is ticked so the save button follows the
    ''' region choice.
    ''' </summary>
    Private Sub ChkRegionsChecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        '===========================================
        ' Vérification des modifications apportées
        '===========================================
        CheckModifications()
    End Sub

    ''' <summary>
    ''' Same check as ChkRegionsChecked for an unticked region box.
    ''' </summary>
    Private Sub ChkRegionsUnchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        '===========================================
        ' Vérification des modifications apportées
        '===========================================
        CheckModifications()
    End Sub

    ''' <summary>
    ''' Only logs the call; ticking a country box does not affect the save button.
    ''' </summary>
    Private Sub ChkPaysChecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
    End Sub

    Private Sub ChkPaysUnchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

    End Sub

    ''' <summary>
    ''' An empty country selection hides the product list instead of querying without a country; a
    ''' new selection shows it and reloads.
    ''' </summary>
    Private Sub CboPaysListeSelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboPaysListe.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        '===========================================
        ' Affichage de la liste du pays sélectionné
        '===========================================
        If IsNothing(cboPaysListe.SelectedItem) Then
            lvProduitEolia.Visibility = Visibility.Hidden
        Else
            lvProduitEolia.Visibility = Visibility.Visible
            ChargerListeElement()
        End If

    End Sub


#End Region

    ''' <summary>
    ''' Central toggle for the save button, driven by ModificationApportee, so in read-only modes
    ''' the button is always hidden.
    ''' </summary>
    Private Sub CheckModifications()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        '===========================================
        ' Vérification des modifications apportées
        '===========================================
        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

End Class
