' A WPF page that lists the criteria of one of three kinds, shows one as a read-only sheet, and
' lets the user add, edit or delete them, each with a unit of measure picked from a combo box.
' SetCritere must run before any button is used, because it picks the view model, binds the name
' box and loads both lists. The private screen state drives the visible grid, the title, the
' toolbar buttons and whether edits count as changes. AfficherEcran sets it everywhere except
' EnregistrerModifications, which turns an add into a modification after saving. The close button,
' the save button and page navigation all pass through BtnFermerClick, which asks about pending
' changes and can block leaving.
Imports System.Linq
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input


Public Class Param_Critere_Production
    ''' <summary>
    ''' Current screen state. ModificationApportee, EnregistrerModifications and BtnFermerClick read
    ''' it, and it is passed to the toolbar to choose the visible buttons.
    ''' </summary>
    Private _ecranEnCours As EtatEcran
    ''' <summary>
    ''' Captured when the page loads so that leaving the page can be intercepted. Setting it to
    ''' Nothing detaches the Navigating handler.
    ''' </summary>
    Private WithEvents navigation As System.Windows.Navigation.NavigationService
    ''' <summary>
    ''' Stays Nothing until SetCritere runs. Every toolbar handler calls into it, so SetCritere has
    ''' to be called first.
    ''' </summary>
    Private ViewModel As CritereViewModel
    Private typeCritereEnCours As TypeCritere

    ''' <summary>
    ''' One instance is reused for every unit dialog. WithEvents lets its ListeUnitesChanged event
    ''' refresh the unit combo box.
    ''' </summary>
    Private WithEvents pageUnite As New Param_Unite_Mesure

    ''' <summary>
    ''' Each criterion kind maps to its own view model and converter key. Any other value leaves
    ''' ViewModel unchanged and the binding without a parameter.
    ''' </summary>
    Public Sub SetCritere(critere As TypeCritere)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Me.typeCritereEnCours = critere
        Dim bindingNom As New Binding
        bindingNom.Path = New PropertyPath("Nom")
        bindingNom.Converter = New TraductionConverter
        ' Pushes every keystroke to the bound object, not only when focus leaves, so the view
        ' model's change detection sees the text as it is typed.
        bindingNom.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        Select Case critere
            Case TypeCritere.Critere
                Me.ViewModel = New CritereProductionViewModel
                bindingNom.ConverterParameter = "CRITERE"
            Case TypeCritere.CritereEconomique
                Me.ViewModel = New CritereEconomiqueViewModel
                bindingNom.ConverterParameter = "CRITERE_ECONOMIQUE"
            Case TypeCritere.CritereElevage
                Me.ViewModel = New CritereElevageViewModel
                bindingNom.ConverterParameter = "CRITERE_ELEVAGE"
        End Select
        ' The binding has no explicit source, so it resolves against the DataContext that
        ' OpenCritere or CreateNewCritere supplies later.
        txtNom.SetBinding(TextBox.TextProperty, bindingNom)

        ' Sets the list state first, so the toolbar and ModificationApportee treat the page as not
        ' editing while the lists load.
        Me.AfficherEcran(EtatEcran.CONSULTATION_LISTE)
        Me.MiseAJourAffichageBoutonAction()
        ChargerListeElement()
        ChargerListeUnite()
    End Sub

    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        TraduireForm(Me)

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().

        ucBandeauButtons.InitParametrage()
    End Sub

    Private Sub ChargerListeElement()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' Reloads every row for the current kind. If the call throws, the error is logged and
            ' the previous ItemsSource stays in place.
            Me.lvCritere.ItemsSource = CritereViewModel.GetListeElements(Me.typeCritereEnCours, 0, 0)
        Catch ex As Exception
            Logger.ErrorMessage(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    Private Sub ActiverSaisie(boolAction As Boolean)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Me.txtNom.IsEnabled = boolAction
        Me.cboUnite.IsEnabled = boolAction
    End Sub

    Public Sub ChargerListeUnite()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' Clearing first forces a rebind even when the same collection instance comes back,
            ' because assigning an identical value to a dependency property does nothing.
            Me.cboUnite.ItemsSource = Nothing
            Me.cboUnite.ItemsSource = UniteMesureViewModel.GetListeElements()
        Catch ex As Exception
            Logger.ErrorMessage(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when the view model refuses the save, leaving the state unchanged so the user
    ''' can correct the form. In any other screen state it saves nothing, but still reloads the list
    ''' and returns True.
    ''' </summary>
    Private Function EnregistrerModifications() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'Cas ou l'utilisateur a demandé la modification d'un element
        Select Case _ecranEnCours
            Case EtatEcran.MODIFICATION
                If ViewModel.ModifierElement Then
                    Me.ucBandeauButtons.CacherBtnEnregistrer()
                Else 'Le viewmodel contient une erreur
                    Return False
                End If

            Case EtatEcran.AJOUT
                If ViewModel.AjouterElement Then
                    ' After a successful add the state becomes MODIFICATION, so a later save
                    ' updates the element instead of adding it a second time.
                    _ecranEnCours = EtatEcran.MODIFICATION
                    Me.ucBandeauButtons.CacherBtnEnregistrer()
                Else 'Le viewmodel contient une erreur
                    Return False
                End If
        End Select
        ChargerListeElement()

        Return True
    End Function

    ''' <summary>
    ''' The selected index feeds the toolbar, which enables or disables the row actions.
    ''' </summary>
    Private Sub LvCritereSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lvCritere.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        MiseAJourAffichageBoutonAction()
    End Sub

    ''' <summary>
    ''' On success, the close logic takes the page back to the list.
    ''' </summary>
    Private Sub BtnEnregistrerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'Tentative de sauvegarde du Element modifié/ajouté
        If EnregistrerModifications() Then
            'Si sauvegarde OK : fermeture de la fiche
            BtnFermerClick(ucBandeauButtons, New RoutedEventArgs)
        End If
    End Sub

    Private Sub BtnAfficherFicheClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnAfficherFicheClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Me.AfficherEcran(EtatEcran.CONSULTATION_FICHE)
        Me.ActiverSaisie(False)
        Me.MiseAJourAffichageBoutonAction()
        ' The inputs are disabled before the object is bound, so the sheet opens read-only.
        Me.DataContext = ViewModel.OpenCritere(Me.lvCritere.SelectedItem)

        ' The required-field asterisks appear only in the add and edit states.
        Me.lblasterisqueNom.Visibility = Windows.Visibility.Collapsed
        Me.lblasterisqueUnite.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Returns False only when the user cancels or a requested save fails. The Navigating handler
    ''' uses this to cancel leaving the page.
    ''' </summary>
    Private Function BtnFermerClick(sender As Object, e As RoutedEventArgs) As Boolean Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Select Case Me._ecranEnCours
            Case EtatEcran.CONSULTATION_FICHE
                Me.AfficherEcran(EtatEcran.CONSULTATION_LISTE)
                Me.MiseAJourAffichageBoutonAction()
                Return True
            Case EtatEcran.CONSULTATION_LISTE
                ' Only the toolbar close button leaves the page. Its Navigate call raises
                ' Navigating, which calls back here with Me as sender. That second call returns
                ' True, so the navigation goes ahead.
                If sender.Equals(Me.ucBandeauButtons.btnFermer) Then
                    'On quitte la page en liste
                    NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
                Else
                    Return True
                End If
            Case EtatEcran.MODIFICATION, EtatEcran.AJOUT

                'Verification si des informations ont été modifiées
                If ModificationApportee() Then
                    'Message de demande d'enregistrement des modifications
                    Dim ret As MsgBoxResult = FunctionsApplication.MsgBox(TraitementChaines.Traduire("Voulez-vous enregistrer les modifications apportées  ", False, False, ""), MsgBoxStyle.Question Or MsgBoxStyle.OkCancel Or MsgBoxStyle.AbortRetryIgnore)

                    ' Yes saves, and a failed save keeps the user on the form. Cancel keeps
                    ' editing. Any other answer discards the edits.
                    If ret = MsgBoxResult.Yes Then
                        'Si l'utilisateur repond OUI : Tentative de sauvegarde et gestion des erreurs
                        If Not EnregistrerModifications() Then
                            Return False
                        End If
                    ElseIf ret = MsgBoxResult.Cancel Then
                        Return False
                    Else
                        'Si l'utilisateur repond non on lui affiche la liste des Elements
                        AfficherEcran(EtatEcran.CONSULTATION_LISTE)
                        ' Clearing the DataContext drops the unsaved object from the form.
                        Me.DataContext = Nothing
                        Return True
                    End If
                End If

                'Affichage de la liste des Elements
                AfficherEcran(EtatEcran.CONSULTATION_LISTE)
                Return True
        End Select

        Return True
    End Function

    Private Sub BtnModifierClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnModifierClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' The object is bound while the state is still a consultation state. The TextChanged
        ' raised by binding therefore finds no change and hides the save button.
        Me.DataContext = ViewModel.OpenCritere(Me.lvCritere.SelectedItem)
        Me.AfficherEcran(EtatEcran.MODIFICATION)
        Me.ActiverSaisie(True)
        Me.txtNom.Focus()
        Me.lblasterisqueNom.Visibility = Windows.Visibility.Visible
        Me.lblasterisqueUnite.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub BtnAjouterClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Binds the new object before entering the add state, for the same reason as in
        ' BtnModifierClick.
        Me.DataContext = ViewModel.CreateNewCritere()
        Me.AfficherEcran(EtatEcran.AJOUT)
        Me.ActiverSaisie(True)
        Me.txtNom.Focus()
        Me.MiseAJourAffichageBoutonAction()
        Me.lblasterisqueNom.Visibility = Windows.Visibility.Visible
        Me.lblasterisqueUnite.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub TxtNomTextChanged(sender As Object, e As TextChangedEventArgs) Handles txtNom.TextChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' The save button's visibility follows the view model's change detection after each edit.
        If ModificationApportee() Then
            Me.ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            Me.ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    Private Sub CboUniteSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboUnite.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' A new unit choice is checked in the same way as a name edit.
        If ModificationApportee() Then
            Me.ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            Me.ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    Private Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' The consultation states always report no change, so loading data into the form never
        ' shows the save button.
        If _ecranEnCours = EtatEcran.CONSULTATION_LISTE Or _ecranEnCours = EtatEcran.CONSULTATION_FICHE Then
            Return False
        End If
        Return ViewModel.ModificationApportee()
    End Function


    Private Sub MiseAJourAffichageBoutonAction()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ucBandeauButtons.MiseAJourAffichageBoutonAction(_ecranEnCours, Me.lvCritere.SelectedIndex, Location.MONDIAL)
    End Sub

    Private Sub AfficherEcran(newEcran As EtatEcran)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'Lance le changement de visu (Affichage - MAJ)
        _ecranEnCours = newEcran
        ' The sheet, edit and add states share the same grid and differ only in the title.
        Select Case _ecranEnCours
            Case EtatEcran.CONSULTATION_LISTE
                txtbTitre.Text = TraitementChaines.Traduire("Liste critères")
                Me.grdListe.Visibility = Windows.Visibility.Visible
                Me.grdFiche.Visibility = Windows.Visibility.Collapsed
            Case EtatEcran.CONSULTATION_FICHE
                txtbTitre.Text = TraitementChaines.Traduire("Fiche critère")
                Me.grdListe.Visibility = Windows.Visibility.Collapsed
                Me.grdFiche.Visibility = Windows.Visibility.Visible
            Case EtatEcran.MODIFICATION
                txtbTitre.Text = TraitementChaines.Traduire("Modification critère")
                Me.grdListe.Visibility = Windows.Visibility.Collapsed
                Me.grdFiche.Visibility = Windows.Visibility.Visible
            Case EtatEcran.AJOUT
                txtbTitre.Text = TraitementChaines.Traduire("Nouveau critère")
                Me.grdListe.Visibility = Windows.Visibility.Collapsed
                Me.grdFiche.Visibility = Windows.Visibility.Visible
        End Select
        Me.MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub BtnAjouterUniteClick(sender As Object, e As RoutedEventArgs) Handles btnAjouterUnite.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        'Chargement des informations
        pageUnite.Init(Me)
        ' The shared unit page is shown modally in a window owned by the main window.
        Dim windowVide As New WindowVide
        windowVide.Owner = Declarations.MyMainWindow
        windowVide.Content = pageUnite
        windowVide.ShowDialog()
        ' Detaching the page after the dialog closes lets the same element be hosted again later,
        ' since a WPF element can have only one parent.
        windowVide.Content = Nothing
    End Sub

    Private Sub LvCritereMouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lvCritere.MouseDoubleClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'Test si la ligne en cours est bien une ligne d'une ListView
        If IsNothing(Me.lvCritere.SelectedItem) Then
            Exit Sub
        End If

        'Simulation du clic sur le bouton Modifier s'il est disponible
        If ADMINISTRATEUR Then
            BtnModifierClick(sender, New RoutedEventArgs)
        Else
            BtnAfficherFicheClick(sender, New RoutedEventArgs)
        End If

    End Sub

    Private Sub NavigationServiceNavigating(sender As Object, e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles navigation.Navigating
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Cancels navigation when the user cancels or the save fails. Otherwise it drops the
        ' reference, so this handler does not run again for the page.
        If Not BtnFermerClick(Me, New RoutedEventArgs) Then
            e.Cancel = True
        Else
            navigation = Nothing
        End If
    End Sub

    Private Sub ParamAtelierLoaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' NavigationService is only reliable once the page is loaded in a navigation host.
        navigation = Me.NavigationService
    End Sub
    Private Sub BtnSupprimerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnSupprimerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'On calcule le message de confirmation
        Dim txtmystring As String = Me.lvCritere.SelectedItem.Nom
        Dim Question As String
        If Me.lvCritere.SelectedItems.Count = 1 Then
            Question = TraitementChaines.Traduire("Voulez-vous supprimer l'élément sélectionné ?") & ControlChars.NewLine & ControlChars.NewLine & txtmystring
        Else
            Question = TraitementChaines.Traduire("Voulez-vous supprimer les éléments sélectionnés ?") & ControlChars.NewLine & ControlChars.NewLine
            ' Appends each selected name on its own line. For example, selecting A and B gives the
            ' question, a blank line, then "A", newline, "B", newline.
            Question = (From item In Me.lvCritere.SelectedItems).Aggregate(Question, Function(current As String, item As Object) CStr(current & item.Nom & ControlChars.NewLine))
        End If

        'Affichage du message de confirmation de suppression
        Select Case FunctionsApplication.MsgBox(Question, MsgBoxStyle.YesNo)
            Case MsgBoxResult.Yes
                ViewModel.SupprimerElement(Me.lvCritere.SelectedItems)
                ' An edit form whose element was just deleted is closed back to the list, and the
                ' DataContext is cleared after the reload.
                If _ecranEnCours = EtatEcran.MODIFICATION Then
                    AfficherEcran(EtatEcran.CONSULTATION_LISTE)
                End If
                ChargerListeElement()
                Me.DataContext = Nothing
        End Select
    End Sub

    ''' <summary>
    ''' Raised by the unit dialog page when its list changes, so new units appear in the combo box
    ''' without reopening the page.
    ''' </summary>
    Private Sub PageUniteListeUnitesChanged() Handles pageUnite.ListeUnitesChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'Suite a un changement de la liste des unites de produits, la combobox des unites est mise a jour
        ChargerListeUnite()
    End Sub

End Class
