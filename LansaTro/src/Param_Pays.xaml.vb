' Manages the country list screen and its single record form, switching one page between list,
' read-only view, edit and add states held in EcranEnCours. AfficherEcran is the only place that
' changes that state, and the state decides whether field edits count as changes, what Save does,
' and what Close does. Records come from and go back through PaysViewModel, whose object is set as
' the DataContext of the form. The page either runs inside a navigation host, where leaving it
' goes through the close logic and can be cancelled, or inside a dialog window opened through
' Init, where closing reloads the parent's country list and closes that window.
Imports System.Data.SqlServerCe
Imports System.Data.Linq
Imports System.Linq

Class Param_Pays

#Region "DECLARATIONS"

    Dim ListeMonnaies As System.Linq.IOrderedQueryable(Of Monnaie)

    ''' <summary>
    ''' Variables de classe
    ''' </summary>
    ''' <remarks></remarks>
    Dim EcranEnCours As Declarations.EtatEcran
    ''' <summary>
    ''' Set only by Init. When it is set, the page is hosted as a window's content, and closing the
    ''' form reloads the parent's list and closes that window instead of going back to the list
    ''' view.
    ''' </summary>
    Dim ParentPage As Param_Usine
    ''' <summary>
    ''' Declared WithEvents so that assigning the host's NavigationService hooks its Navigating
    ''' event to NavigationServiceNavigating. Assigning Nothing unhooks it.
    ''' </summary>
    WithEvents navigation As System.Windows.Navigation.NavigationService
    ''' <summary>
    ''' Holds the record being viewed or edited. It decides whether changes exist and performs the
    ''' add or update.
    ''' </summary>
    Dim ViewModel As New PaysViewModel

#End Region

    ''' <summary>
    ''' Constructeur
    ''' </summary>
    ''' <remarks></remarks>
    Sub New()
        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        ' Traduction du formulaire
        GestionApplication.TraduireForm(Me)
        ' The state is set to the list view before the lists are loaded, so any change events
        ' raised while binding see a consultation state and never show the Save button.
        ucBandeauButtons.InitParametrage()
        AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
        MiseAJourAffichageBoutonAction()
        ChargerListeElement()
        ChargerListeMonnaie()
    End Sub

    ''' <summary>
    ''' Initialisation pour une fenetre AJOUT
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Init(ByVal page As Param_Usine)
        ' Used when another page opens this one in a dialog to create a country. The page goes
        ' straight into add mode, and closing it hands control back to the given page.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ParentPage = page
        ' ParentPage must be assigned before this call, because the close logic checks it to
        ' decide between returning to the list and closing the window.
        BtnAjouterClick(ucBandeauButtons, New RoutedEventArgs)
    End Sub

    ''' <summary>
    ''' Charge la liste des elements de la base 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ChargerListeElement()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' A loading failure is only logged, so the list stays as it was and the page still opens.
        Try
            '-------------------------------------------------------------------------------
            ' Charge les Pays existant
            '-------------------------------------------------------------------------------

            lvPays.ItemsSource = PaysViewModel.GetListeElements()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

    End Sub

    ''' <summary>
    ''' Charge la liste des monnaies
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ChargerListeMonnaie()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Public so it can be called from outside this class.
        Try

            '-------------------------------------------------------------------------------
            ' Charge la liste des monnaies existants
            '-------------------------------------------------------------------------------
            cboMonnaie.ItemsSource = Nothing
            ' Clearing ItemsSource first forces the combo box to rebind even if the same
            ' collection is returned again.
            cboMonnaie.ItemsSource = MonnaieViewModel.GetListeElements()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

    End Sub
    ''' <summary>
    ''' Chargement de la liste des responsable 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ChargerListeTechniciens()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            cboResponsable.ItemsSource = Nothing
            ' Reloaded each time a record is opened or created, after DataContext has been set.
            cboResponsable.ItemsSource = ViewModel.ChargerListeTechniciens()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Active ou desactive la saisie des champs de la fiche
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ActiverSaisie(ByVal boolAction As Boolean)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' The same flag enables or disables all four editable fields. The view buttons pass False
        ' and the edit and add buttons pass True.
        txtNom.IsEnabled = boolAction
        cboMonnaie.IsEnabled = boolAction
        txtSymbole.IsEnabled = boolAction
        cboResponsable.IsEnabled = boolAction
    End Sub

    ''' <summary>
    ''' Tente d'enregistrer les modifications effecuées par l'utilisateur
    ''' </summary>
    ''' <returns>True si la modification a été traitée correctement</returns>
    ''' <remarks></remarks>
    Private Function EnregistrerModifications() As Boolean
        ' Returns False only when the view model refuses the update or insert, which leaves the
        ' form open. In consultation states nothing is saved, but the list is still reloaded and
        ' True is returned.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Select Case EcranEnCours
            Case Declarations.EtatEcran.MODIFICATION
                '------------------------------------------------------------
                ' Un element doit etre modifiee
                '------------------------------------------------------------
                If ViewModel.ModifierElement() Then

                    ucBandeauButtons.CacherBtnEnregistrer()
                Else
                    '----------------------------------------------------
                    ' MODIFICATION IMPOSSIBLE
                    '----------------------------------------------------
                    Return False
                End If


            Case Declarations.EtatEcran.AJOUT
                '------------------------------------------------------------
                ' Un element doit etre ajoue
                '------------------------------------------------------------
                If ViewModel.AjouterElement() Then

                    ' After a successful insert the form switches to edit mode, so a later save
                    ' updates the new record instead of inserting it a second time.
                    EcranEnCours = Declarations.EtatEcran.MODIFICATION
                    ucBandeauButtons.CacherBtnEnregistrer()
                Else
                    '----------------------------------------------------
                    ' AJOUT IMPOSSIBLE
                    '----------------------------------------------------
                    Return False
                End If

        End Select

        ' Reloaded after any successful save so the list shows the new or updated row.
        ChargerListeElement()
        Return True
    End Function

    Private Sub LvPaysSelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lvPays.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' The button bar depends on whether a row is selected, so it is refreshed on each
        ' selection change.
        MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub BtnEnregistrerClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If EnregistrerModifications() Then
            ' After a successful save, the close logic runs in the current state. In edit mode it
            ' asks again only if the view model still reports changes; otherwise it returns to the
            ' list or closes the dialog window.
            BtnFermerClick(ucBandeauButtons, New RoutedEventArgs)
        End If
    End Sub

    Private Sub BtnAfficherFicheClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnAfficherFicheClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        AfficherEcran(Declarations.EtatEcran.CONSULTATION_FICHE)
        ActiverSaisie(False)
        MiseAJourAffichageBoutonAction()
        ' The fields are disabled before the record is bound, and the state is already the
        ' read-only view, so the TextChanged events raised by binding never show the Save button.
        Me.DataContext = ViewModel.OpenPays(lvPays.SelectedItem)

        ChargerListeTechniciens()

        ' The asterisks that mark required fields are hidden in read-only view and shown in edit
        ' and add modes.
        lblasterisqueNom.Visibility = Windows.Visibility.Collapsed
        lblasterisqueMonnaie.Visibility = Windows.Visibility.Collapsed
        lblasterisqueSymbole.Visibility = Windows.Visibility.Collapsed

    End Sub

    ''' <summary>
    ''' Returns False when the user cancels or a save fails. The navigation handler turns that False
    ''' into a cancelled navigation.
    ''' </summary>
    Private Function BtnFermerClick(ByVal sender As Object, ByVal e As RoutedEventArgs) As Boolean Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Select Case EcranEnCours
            Case Declarations.EtatEcran.CONSULTATION_FICHE
                ' Retour à la liste
                AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
                MiseAJourAffichageBoutonAction()
                Return True

            Case Declarations.EtatEcran.CONSULTATION_LISTE
                ' Fermeture de la page
                If sender.Equals(ucBandeauButtons.btnFermer) Then
                    ' This navigation raises Navigating again. BtnFermerClick then runs with the
                    ' page as sender, still in the list state, returns True, and the handler
                    ' unhooks itself.
                    NavigationService.Navigate(Declarations.GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
                Else
                    Return True
                End If

            Case Declarations.EtatEcran.MODIFICATION, Declarations.EtatEcran.AJOUT
                '-----------------------------------------------------------
                ' La fenetre est en etat de modification 
                '-----------------------------------------------------------
                If ModificationApportee() Then

                    ' Demande a l'utilisateur s'il souhaite enregistrer les modifs
                    Dim Reponse As Integer = MessageBox.Show(TraitementChaines.Traduire("Voulez-vous enregistrer les modifications apportées  ?", False, False, ""), Declarations.NOM_APPLI_AFFICHAGE, MessageBoxButton.YesNoCancel)
                    ' Yes saves and then falls through to the shared exit below only if the save
                    ' succeeds. Cancel keeps the form open. No discards the edits and leaves
                    ' immediately.
                    If Reponse = MessageBoxResult.Yes Then
                        If Not EnregistrerModifications() Then
                            Return False
                        End If
                    ElseIf Reponse = MessageBoxResult.Cancel Then
                        Return False
                    Else
                        If IsNothing(ParentPage) Then

                            AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
                        Else
                            ParentPage.ChargerListePays()
                            ' Assumes the page is the direct content of a Window, as set up by the
                            ' code that opens it in a dialog.
                            Dim win As Window = Me.Parent
                            win.Close()
                        End If
                        Return True
                    End If

                End If
                ' Reached when nothing was changed or after a successful save. In the same way as
                ' the No branch, it returns to the list or closes the dialog window.
                If IsNothing(ParentPage) Then
                    AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
                Else
                    ParentPage.ChargerListePays()
                    Dim win1 As Window = Me.Parent
                    win1.Close()
                End If
        End Select

        Return True


    End Function

    Private Sub BtnModifierClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnModifierClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' DataContext is set while the state is still the previous one, so the TextChanged events
        ' raised by binding see a consultation state and the Save button stays hidden until the
        ' user edits.
        Me.DataContext = ViewModel.OpenPays(lvPays.SelectedItem)

        AfficherEcran(Declarations.EtatEcran.MODIFICATION)

        ActiverSaisie(True)
        txtNom.Focus()

        ChargerListeTechniciens()

        lblasterisqueNom.Visibility = Windows.Visibility.Visible
        lblasterisqueMonnaie.Visibility = Windows.Visibility.Visible
        lblasterisqueSymbole.Visibility = Windows.Visibility.Visible

    End Sub

    ''' <summary>
    ''' Also called from Init. It binds a fresh record from the view model before switching to add
    ''' mode.
    ''' </summary>
    Private Sub BtnAjouterClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Me.DataContext = ViewModel.CreateNewPays()
        AfficherEcran(Declarations.EtatEcran.AJOUT)
        ActiverSaisie(True)
        txtNom.Focus()
        MiseAJourAffichageBoutonAction()
        ChargerListeTechniciens()

        lblasterisqueNom.Visibility = Windows.Visibility.Visible
        lblasterisqueMonnaie.Visibility = Windows.Visibility.Visible
        lblasterisqueSymbole.Visibility = Windows.Visibility.Visible

    End Sub

    ''' <summary>
    ''' Each field edit recomputes whether the record differs from what was loaded, so Save appears
    ''' or disappears as the user edits or undoes changes.
    ''' </summary>
    Private Sub TxtTousLesChapmsTextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtNom.TextChanged, txtSymbole.TextChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    ''' <summary>
    ''' Handles both combo boxes, with the same Save button logic as the text fields.
    ''' </summary>
    Private Sub CboMonnaieSelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboMonnaie.SelectionChanged, cboResponsable.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    Private Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Consultation states always report no change, so change events fired while loading or
        ' viewing a record never show the Save button.
        If EcranEnCours = Declarations.EtatEcran.CONSULTATION_LISTE Or EcranEnCours = Declarations.EtatEcran.CONSULTATION_FICHE Then
            Return False
        Else
            Return ViewModel.ModificationApportee()
        End If

    End Function

    Private Sub MiseAJourAffichageBoutonAction()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' SelectedIndex is -1 when no row is selected, which lets the button bar tell whether a
        ' row exists to view or modify.
        ucBandeauButtons.MiseAJourAffichageBoutonAction(EcranEnCours, lvPays.SelectedIndex, Declarations.Location.MONDIAL)
    End Sub

    ''' <summary>
    ''' Affiche l'ecran en fonction de l'etat
    ''' </summary>
    ''' <param name="newEcran"></param>
    ''' <remarks></remarks>
    Private Sub AfficherEcran(ByVal newEcran As Declarations.EtatEcran)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' The state is stored before the layout is chosen, so the button bar refresh at the end
        ' sees the new state.
        EcranEnCours = newEcran
        Select Case EcranEnCours
            Case Declarations.EtatEcran.CONSULTATION_LISTE
                '-------------------------------------------------------------------------------
                ' Affichage de la liste des elements  
                '-------------------------------------------------------------------------------
                txtbTitre.Text = TraitementChaines.Traduire("Gestion des pays", False, False, "")
                grdListe.Visibility = Windows.Visibility.Visible
                grdFiche.Visibility = Windows.Visibility.Collapsed
            Case Declarations.EtatEcran.CONSULTATION_FICHE
                '-------------------------------------------------------------------------------
                ' Affichage d'une fiche
                '-------------------------------------------------------------------------------
                txtbTitre.Text = TraitementChaines.Traduire("Fiche pays", False, False, "")
                grdListe.Visibility = Windows.Visibility.Collapsed
                grdFiche.Visibility = Windows.Visibility.Visible
            Case Declarations.EtatEcran.MODIFICATION
                '-------------------------------------------------------------------------------
                ' Affichage d'une fiche pour modification
                '-------------------------------------------------------------------------------
                txtbTitre.Text = TraitementChaines.Traduire("Modification pays", False, False, "")
                grdListe.Visibility = Windows.Visibility.Collapsed
                grdFiche.Visibility = Windows.Visibility.Visible
            Case Declarations.EtatEcran.AJOUT
                '-------------------------------------------------------------------------------
                ' Affichage d'une fiche pour Ajout
                '-------------------------------------------------------------------------------
                txtbTitre.Text = TraitementChaines.Traduire("Ajout pays", False, False, "")
                grdListe.Visibility = Windows.Visibility.Collapsed
                grdFiche.Visibility = Windows.Visibility.Visible
        End Select
        MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub BtnAjouterMonnaieClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAjouterMonnaie.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Initialisation de la page 
        Dim nouvellePage As New Param_monnaies
        ' The currency page receives this page through Init and is shown in a modal window owned
        ' by the main window. ShowDialog blocks until that window closes.
        nouvellePage.Init(Me)
        ' Ouverture d'une fenetre AJOUT
        Dim Fen As New WindowVide
        Fen.Owner = Declarations.MyMainWindow
        Fen.Content = nouvellePage
        Fen.ShowDialog()
    End Sub

    Private Sub LvPaysMouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lvPays.MouseDoubleClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' On double clique sur une ligne de la liste
        If IsNothing(lvPays.SelectedItem) Then
            Exit Sub
        End If
        ' Administrators open the row for editing. Other users get the read-only view.
        If Declarations.ADMINISTRATEUR Then
            BtnModifierClick(sender, New RoutedEventArgs)
        Else
            BtnAfficherFicheClick(sender, New RoutedEventArgs)
        End If
    End Sub

    Private Sub NavigationServiceNavigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles navigation.Navigating
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Runs the close logic before any navigation away from the page. If it returns False,
        ' meaning the user cancelled or the save failed, the navigation is cancelled and the page
        ' stays.
        If Not BtnFermerClick(Me, New RoutedEventArgs) Then
            e.Cancel = True
        Else
            ' Unhooks the handler once leaving is accepted, so later navigations of the same host
            ' no longer run this page's close logic.
            navigation = Nothing
        End If
    End Sub

    Private Sub ParamAtelierLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' NavigationService is only available once the page is loaded into a host. Assigning it
        ' here hooks the Navigating handler. In a plain window it is Nothing, and no handler is
        ' attached.
        navigation = NavigationService
    End Sub


End Class
