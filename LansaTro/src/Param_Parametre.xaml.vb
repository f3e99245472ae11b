' Drives the parameter management page: a list of parameters and a detail form that share one page
' and switch on the screen state in _ecranEnCours. AfficherEcran sets that state and every handler
' consults it. The constructor shows the list, and the button-band events open a record read-only,
' for editing or as a new one through the view model, then load its Ateliers, Epuisette and value
' lists and map its one-letter type code onto option buttons. Each edit handler asks
' ModificationApportee whether to show or hide the save button. BtnFermerClick decides whether
' leaving is allowed and prompts to save pending changes; it also runs when the page navigates
' away, and that navigation is cancelled if it returns False.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Navigation

Class Param_Parametre

    ''' <summary>
    ''' Current screen state. Only AfficherEcran writes it, apart from EnregistrerModifications,
    ''' which moves AJOUT to MODIFICATION after a successful insert. ModificationApportee,
    ''' BtnFermerClick and the list click handlers all branch on it.
    ''' </summary>
    Private _ecranEnCours As Declarations.EtatEcran
    ''' <summary>
    ''' Declared WithEvents, so assigning it in ParamAtelierLoaded hooks NavigationServiceNavigating
    ''' and setting it to Nothing unhooks it.
    ''' </summary>
    Private WithEvents navigation As NavigationService
    ''' <summary>
    ''' One instance lives as long as the page; it holds ParametreEnCours, the record being shown or
    ''' edited, and answers ModificationApportee.
    ''' </summary>
    Private ViewModel As ParametreViewModel = New ParametreViewModel

    ''' <summary>
    ''' A single unit page, reused by every BtnAjouterUniteClick; WithEvents lets its
    ''' ListeUnitesChanged reach PageUniteListeUnitesChanged.
    ''' </summary>
    Private WithEvents pageUnite As Param_Unite_Mesure = New Param_Unite_Mesure

    Public Sub New()
        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez les initialisations après l'appel InitializeComponent().

        'langue
        GestionApplication.TraduireForm(Me)

        'init bandeau
        ucBandeauButtons.InitParametrage()

        ' AfficherEcran already refreshes the button band, so the following call repeats that
        ' refresh.
        AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
        MiseAJourAffichageBoutonAction()
        ChargerListeElement()
        ChargerListeUnite()
    End Sub

    ''' <summary>
    ''' Binds the list from GetListeElements, called on the ParametreViewModel type rather than on
    ''' the ViewModel field. A failure is logged and leaves the previous ItemsSource in place. It is
    ''' called again after each save or delete so that new or removed rows appear.
    ''' </summary>
    Private Sub ChargerListeElement()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            lvParametre.ItemsSource = ParametreViewModel.GetListeElements
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' Maps the Type_parametre code of the open parameter onto an option: E to optEntiere, R to
    ''' optReelle, L to optListe, C to optCommentaire, B to optBooleenne. An unknown code checks
    ''' nothing, so the previously checked option stays checked. Nothing happens when no parameter
    ''' is open.
    ''' </summary>
    Private Sub ChargerTypeParametre()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If (IsNothing(ViewModel.ParametreEnCours)) Then
            Exit Sub
        End If

        Select Case ViewModel.ParametreEnCours.Type_parametre
            Case "E"
                optEntiere.IsChecked = True
            Case "R"
                optReelle.IsChecked = True
            Case "L"
                optListe.IsChecked = True
            Case "C"
                optCommentaire.IsChecked = True
            Case "B"
                optBooleenne.IsChecked = True
        End Select

        ' OptTypeValeurClick ignores its sender and reads every option's IsChecked, so passing
        ' optEntiere just applies the layout for whichever option was checked above.
        OptTypeValeurClick(optEntiere, New RoutedEventArgs)
    End Sub

    ''' <summary>
    ''' Enables the form fields for edit and add (True) or locks them for the read-only fiche
    ''' (False). It reads optBooleenne at call time: for a boolean type the unit combo is always
    ''' disabled, and txtLongeur keeps whatever enabled state it already had.
    ''' </summary>
    Private Sub ActiverSaisie(ByVal boolAction As Boolean)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        'activation ou désactivation de la saisie
        txtNom.IsEnabled = boolAction

        ' IsChecked is a nullable Boolean; in an If, Nothing counts as not checked.
        If (optBooleenne.IsChecked) Then
            cboUnite.IsEnabled = False
        Else
            txtLongeur.IsEnabled = boolAction
            cboUnite.IsEnabled = boolAction
        End If

        gbTypeParametre.IsEnabled = boolAction
    End Sub

    ''' <summary>
    ''' The reverse of ChargerTypeParametre: it writes the code of the checked option back to the
    ''' record. The tests are independent, so if several were checked the last one (B) wins, and
    ''' with none checked the old code is kept. EnregistrerModifications calls it first so that the
    ''' saved record carries the current choice.
    ''' </summary>
    Public Sub SauvegarderTypeParametre()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If (IsNothing(ViewModel.ParametreEnCours)) Then Exit Sub

        If (optEntiere.IsChecked) Then
            ViewModel.ParametreEnCours.Type_parametre = "E"
        End If
        If (optReelle.IsChecked) Then
            ViewModel.ParametreEnCours.Type_parametre = "R"
        End If
        If (optListe.IsChecked) Then
            ViewModel.ParametreEnCours.Type_parametre = "L"
        End If
        If (optCommentaire.IsChecked) Then
            ViewModel.ParametreEnCours.Type_parametre = "C"
        End If
        If (optBooleenne.IsChecked) Then
            ViewModel.ParametreEnCours.Type_parametre = "B"
        End If
    End Sub

    ''' <summary>
    ''' Public, and called again by PageUniteListeUnitesChanged when the unit dialog reports a
    ''' change.
    ''' </summary>
    Public Sub ChargerListeUnite()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            ' Clearing first forces the combo to rebind even when GetListeElements returns the
            ' same collection instance, because assigning an identical ItemsSource does not
            ' refresh it.
            cboUnite.ItemsSource = Nothing
            cboUnite.ItemsSource = UniteMesureViewModel.GetListeElements
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' Fills dgListeValeurs with the values of a list-type parameter; OptTypeValeurClick calls it
    ''' when optListe is checked. It clears first to force the rebind.
    ''' </summary>
    Public Sub ChargerListeValeurs()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            dgListeValeurs.ItemsSource = Nothing
            dgListeValeurs.ItemsSource = ViewModel.ChargerListeValeurs
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' Saves the open parameter according to the screen state. It returns False only when the view
    ''' model's add or modify reports failure, which leaves the form open. In any other state
    ''' nothing is written, but the list is still reloaded and True is returned.
    ''' </summary>
    Private Function EnregistrerModifications() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        SauvegarderTypeParametre()

        Select Case _ecranEnCours

        'mise à jour base de données
            Case Declarations.EtatEcran.MODIFICATION
                If (ViewModel.ModifierElement() = True) Then
                    ucBandeauButtons.CacherBtnEnregistrer()
                Else
                    Return False
                End If

            Case Declarations.EtatEcran.AJOUT
                If (ViewModel.AjouterElement() = True) Then
                    ucBandeauButtons.CacherBtnEnregistrer()
                    ' Once inserted, the record exists, so switching to MODIFICATION makes a later
                    ' save update it instead of inserting it again, and makes BtnFermerClick treat
                    ' it as an edit.
                    _ecranEnCours = Declarations.EtatEcran.MODIFICATION
                Else
                    Return False
                End If

        End Select

        ' Reloads the list so that it shows the saved row once the form closes.
        ChargerListeElement()

        Return True
    End Function

    ''' <summary>
    ''' Rebinds lvAteliers from the view model, clearing first to force the refresh. It is called
    ''' each time a parameter is opened or created, right after DataContext is set.
    ''' </summary>
    Private Sub ChargerListeAteliers()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            lvAteliers.ItemsSource = Nothing
            lvAteliers.ItemsSource = ViewModel.ChargerListeAteliers()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as ChargerListeAteliers, for lvEpuisette.
    ''' </summary>
    Private Sub ChargerListeTypeEpuisettes()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            lvEpuisette.ItemsSource = Nothing
            lvEpuisette.ItemsSource = ViewModel.ChargerListeTypeEpuisettes()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

#Region " Boutons et actions "

    ''' <summary>
    ''' A selection change only affects which band buttons are offered, through the selected index.
    ''' </summary>
    Private Sub LvParametreSelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lvParametre.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        MiseAJourAffichageBoutonAction()
    End Sub

    ''' <summary>
    ''' After a successful save the state is MODIFICATION, so BtnFermerClick takes its edit branch.
    ''' It goes straight back to the list if the view model reports no pending change, and asks
    ''' again otherwise. On failure the form stays open.
    ''' </summary>
    Private Sub BtnEnregistrerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If (EnregistrerModifications() = True) Then
            'close and refresh
            BtnFermerClick(ucBandeauButtons, New RoutedEventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Opens the selected parameter read-only. ActiverSaisie(False) runs after
    ''' ChargerTypeParametre, so its boolean test sees the record's own type. The asterisk labels by
    ''' the name and unit are hidden here and shown in edit and add.
    ''' </summary>
    Private Sub BtnAfficherFicheClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnAfficherFicheClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        AfficherEcran(Declarations.EtatEcran.CONSULTATION_FICHE)
        MiseAJourAffichageBoutonAction()
        Me.DataContext = ViewModel.OpenParametre(lvParametre.SelectedItem)
        ChargerListeAteliers()
        ChargerListeTypeEpuisettes()
        ChargerTypeParametre()
        ActiverSaisie(False)

        lblasterisqueNom.Visibility = Windows.Visibility.Collapsed
        lblasterisqueUnite.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Decides whether the current screen may be left and returns False to keep it. In fiche mode
    ''' it goes back to the list. In list mode only the real close button navigates away; any other
    ''' sender just gets True. In edit or add mode with pending changes, the user chooses Yes (save,
    ''' and stay if the save fails), No (discard) or Cancel (stay); without changes it goes straight
    ''' back to the list.
    ''' </summary>
    Private Function BtnFermerClick(sender As Object, e As RoutedEventArgs) As Boolean Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Select Case _ecranEnCours

        'retour liste
            Case Declarations.EtatEcran.CONSULTATION_FICHE
                AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
                MiseAJourAffichageBoutonAction()
                Return True

        'retour accueil
            Case Declarations.EtatEcran.CONSULTATION_LISTE
                ' The Navigate below raises Navigating, which re-enters here with Me as sender;
                ' that call returns True, so no second navigation starts.
                If (sender.Equals(ucBandeauButtons.btnFermer)) Then
                    Me.NavigationService.Navigate(Declarations.GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
                Else
                    Return True
                End If

            Case Declarations.EtatEcran.MODIFICATION, Declarations.EtatEcran.AJOUT

                If (ModificationApportee() = True) Then
                    ' The MessageBoxResult is stored as an Integer and compared against the enum
                    ' values below.
                    Dim retour As Integer =
                        MessageBox.Show(TraitementChaines.Traduire("Voulez-vous enregistrer les modifications apportées ?"), NOM_APPLI_AFFICHAGE, MessageBoxButton.YesNoCancel)

                    Select Case retour
                        Case MessageBoxResult.Yes
                            If (EnregistrerModifications() = False) Then
                                Return False
                            End If
                        Case MessageBoxResult.Cancel
                            Return False
                        ' Only No reaches here; unlike the no-change path below, it also clears
                        ' DataContext.
                        Case Else
                            AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
                            Me.DataContext = Nothing
                            Return True
                    End Select
                Else
                    AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
                    Return True
                End If

                ' Reached only after a successful save from the Yes answer.
                AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
                Return True

        End Select

        Return True
    End Function

    ''' <summary>
    ''' Asks for confirmation naming the selected parameters, then deletes them all through the view
    ''' model. For one row the message is the question plus that name. For several, Aggregate starts
    ''' from the question and appends each name and a new line; rows A and B give the question, a
    ''' blank line, then "A" and "B" on separate lines.
    ''' </summary>
    Private Sub BtnSupprimerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnSupprimerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        'get display name
        Dim display As String = CType(lvParametre.SelectedItem, Parametre).Nom
        Dim msgBxMsg As String
        If lvParametre.SelectedItems.Count = 1 Then
            msgBxMsg = TraitementChaines.Traduire("Voulez-vous supprimer l'élément sélectionné ?") & vbNewLine & vbNewLine & display
        Else
            msgBxMsg = TraitementChaines.Traduire("Voulez-vous supprimer les éléments sélectionnés ?") & vbNewLine & vbNewLine
            msgBxMsg = lvParametre.SelectedItems.Cast(Of Parametre)().Aggregate(msgBxMsg, Function(current, item) current & item.Nom & vbNewLine)
        End If

        'msg box confirmation
        Dim retour As Integer = MsgBox(msgBxMsg, MsgBoxStyle.YesNo)

        If retour = MsgBoxResult.Yes Then
            'suppression en base
            ViewModel.SupprimerElement(lvParametre.SelectedItems)

            ' Leaves the form if a record was being edited; in list mode the list is already
            ' shown.
            If (_ecranEnCours = Declarations.EtatEcran.MODIFICATION) Then
                AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
            End If

            ChargerListeElement()
            ' Clears the form binding so that no deleted record stays attached to it.
            Me.DataContext = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Loads the record, its lists and its type before switching to MODIFICATION and enabling the
    ''' fields, so ActiverSaisie sees the record's own type.
    ''' </summary>
    Private Sub BtnModifierClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnModifierClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Me.DataContext = ViewModel.OpenParametre(lvParametre.SelectedItem)
        ChargerListeAteliers()
        ChargerListeTypeEpuisettes()
        ChargerTypeParametre()

        AfficherEcran(Declarations.EtatEcran.MODIFICATION)
        ActiverSaisie(True)
        txtNom.Focus()
        lblasterisqueNom.Visibility = Windows.Visibility.Visible
        lblasterisqueUnite.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Starts a new parameter from CreateNewParametre. No type is read from a record: optEntiere is
    ''' checked as the default and the option handler applies its layout.
    ''' </summary>
    Private Sub BtnAjouterClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick
        Me.DataContext = ViewModel.CreateNewParametre()
        ChargerListeAteliers()
        ChargerListeTypeEpuisettes()
        AfficherEcran(Declarations.EtatEcran.AJOUT)
        ActiverSaisie(True)
        txtNom.Focus()
        ' AfficherEcran has already refreshed the band; this call repeats it.
        MiseAJourAffichageBoutonAction()
        optEntiere.IsChecked = True
        OptTypeValeurClick(sender, New RoutedEventArgs)
        lblasterisqueNom.Visibility = Windows.Visibility.Visible
        lblasterisqueUnite.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Shared by the four text boxes: after any change the save button is shown or hidden to match
    ''' ModificationApportee. The same pattern recurs in the combo, list, grid and key handlers.
    ''' </summary>
    Private Sub TxtNomTextChanged(sender As Object, e As TextChangedEventArgs) Handles txtNom.TextChanged, txtLongeur.TextChanged, txtNbDecimales.TextChanged, txtOrdreExtraction.TextChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If (ModificationApportee() = True) Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    Private Sub CboUniteMesureSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboUnite.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If (ModificationApportee() = True) Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    ''' <summary>
    ''' Outside edit and add the answer is always False, so the read-only screens never show the
    ''' save button or prompt on close. In those two states the view model decides.
    ''' </summary>
    Private Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If (_ecranEnCours = Declarations.EtatEcran.CONSULTATION_LISTE _
            Or _ecranEnCours = Declarations.EtatEcran.CONSULTATION_FICHE) Then

            Return False

        Else

            Return ViewModel.ModificationApportee()

        End If
    End Function

    ''' <summary>
    ''' The band receives the state, the selected index (-1 when nothing is selected) and the
    ''' MONDIAL location, and chooses the visible buttons from them.
    ''' </summary>
    Private Sub MiseAJourAffichageBoutonAction()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ucBandeauButtons.MiseAJourAffichageBoutonAction(_ecranEnCours, lvParametre.SelectedIndex, Declarations.Location.MONDIAL)
    End Sub

    ''' <summary>
    ''' The list and form grids are exclusive: list mode shows only grdListe, and the three form
    ''' states show grdFiche, differing only in their translated title. It always ends by refreshing
    ''' the band.
    ''' </summary>
    Private Sub AfficherEcran(newEcran As Declarations.EtatEcran)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        _ecranEnCours = newEcran

        Select Case _ecranEnCours

        'mode consultation de la liste
            Case Declarations.EtatEcran.CONSULTATION_LISTE
                txtbTitre.Text = TraitementChaines.Traduire("Gestion des paramètres")
                grdListe.Visibility = Windows.Visibility.Visible
                grdFiche.Visibility = Windows.Visibility.Collapsed

        'mode consultation de la fiche
            Case Declarations.EtatEcran.CONSULTATION_FICHE
                txtbTitre.Text = TraitementChaines.Traduire("Fiche paramètre")
                grdListe.Visibility = Windows.Visibility.Collapsed
                grdFiche.Visibility = Windows.Visibility.Visible

        'mode modification
            Case Declarations.EtatEcran.MODIFICATION
                txtbTitre.Text = TraitementChaines.Traduire("Modification paramètre")
                grdListe.Visibility = Windows.Visibility.Collapsed
                grdFiche.Visibility = Windows.Visibility.Visible

        'mode ajout
            Case Declarations.EtatEcran.AJOUT
                txtbTitre.Text = TraitementChaines.Traduire("Ajout paramètre")
                grdListe.Visibility = Windows.Visibility.Collapsed
                grdFiche.Visibility = Windows.Visibility.Visible
        End Select

        MiseAJourAffichageBoutonAction()
    End Sub

    ''' <summary>
    ''' Checkbox click in a lvAteliers row; the sender is forwarded so the row is read from the
    ''' checkbox's DataContext.
    ''' </summary>
    Private Sub ChkAteliersClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ListeAteliersClick(sender)
    End Sub

    ''' <summary>
    ''' Toggles one atelier for the open parameter and rebuilds the list through the view model.
    ''' With a sender (a checkbox click), the code comes from the row's DataContext and the flag is
    ''' not flipped here. Without one (the space key), the selected row's Etat.EstSelectionne is
    ''' flipped here first. It is ignored in fiche mode and before the list is loaded.
    ''' </summary>
    Private Sub ListeAteliersClick(Optional ByVal sender As Object = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim code_Atelier As Integer

        If (IsNothing(lvAteliers.ItemsSource)) Then Exit Sub
        If (_ecranEnCours = Declarations.EtatEcran.CONSULTATION_FICHE) Then Exit Sub

        If IsNothing(sender) Then
            code_Atelier = lvAteliers.SelectedItem.Code_Atelier
            lvAteliers.SelectedItem.Etat.EstSelectionne = Not lvAteliers.SelectedItem.Etat.EstSelectionne
        Else
            ' Late-bound access: sender.DataContext must expose Code_Atelier at run time.
            code_Atelier = sender.DataContext.Code_Atelier
        End If

        'raffraichissement liste
        lvAteliers.ItemsSource = ViewModel.RafraichitListeAteliers(lvAteliers.ItemsSource, code_Atelier)

        If (ModificationApportee() = True) Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    Private Sub ChkTypeEpuisettesClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ListeTypeEpuisettesClick(sender)
    End Sub

    ''' <summary>
    ''' Same flow as ListeAteliersClick, for lvEpuisette and keyed on Code_Type_Epuisette.
    ''' </summary>
    Private Sub ListeTypeEpuisettesClick(Optional ByVal sender As Object = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim code_Type_Epuisette As Integer

        If (IsNothing(lvEpuisette.ItemsSource)) Then Exit Sub
        If (_ecranEnCours = Declarations.EtatEcran.CONSULTATION_FICHE) Then Exit Sub

        If IsNothing(sender) Then
            code_Type_Epuisette = lvEpuisette.SelectedItem.Code_Type_Epuisette
            lvEpuisette.SelectedItem.Etat.EstSelectionne = Not lvEpuisette.SelectedItem.Etat.EstSelectionne
        Else
            code_Type_Epuisette = sender.DataContext.Code_Type_Epuisette
        End If

        'raffraichissement liste
        lvEpuisette.ItemsSource = ViewModel.RafraichitListeTypeEpuisettes(lvEpuisette.ItemsSource, code_Type_Epuisette)

        If (ModificationApportee() = True) Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    ''' <summary>
    ''' Hosts the shared unit page in a modal WindowVide owned by the main window; ShowDialog blocks
    ''' until that window closes. The Content is then cleared so the page is detached from the
    ''' closed window and can be placed in a new one on the next click.
    ''' </summary>
    Private Sub BtnAjouterUniteClick(sender As Object, e As RoutedEventArgs) Handles btnAjouterUnite.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        'affichage page unité
        pageUnite.Init(Me)

        'création fenetre
        Dim win As WindowVide = New WindowVide
        win.Owner = MyMainWindow
        win.Content = pageUnite
        win.ShowDialog()
        win.Content = Nothing
    End Sub

    ''' <summary>
    ''' A double-click with no selected row does nothing. Otherwise ADMINISTRATEUR gets edit mode
    ''' and everyone else gets the read-only fiche.
    ''' </summary>
    Private Sub LvParametreMouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lvParametre.MouseDoubleClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If IsNothing(lvParametre.SelectedItem) Then Exit Sub

        If (ADMINISTRATEUR = True) Then
            BtnModifierClick(sender, New RoutedEventArgs)
        Else
            BtnAfficherFicheClick(sender, New RoutedEventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Adjusts the form to the checked type, reading every option rather than the sender. IsChecked
    ''' is nullable, so each Select Case True matches only an explicit True. Comment and integer
    ''' show only the length. List shows the length and the value grid, which it loads. Real shows
    ''' the length and decimals. Boolean hides all three and locks the unit combo.
    ''' </summary>
    Private Sub OptTypeValeurClick(ByVal sender As Object, ByVal e As RoutedEventArgs) _
        Handles optCommentaire.Click, optEntiere.Click, optReelle.Click, optListe.Click, optBooleenne.Click

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Select Case optCommentaire.IsChecked Or optEntiere.IsChecked
            Case True
                grdNbDecimales.Visibility = Windows.Visibility.Collapsed
                grdListeValeurs.Visibility = Windows.Visibility.Collapsed
                grdLongueur.Visibility = Windows.Visibility.Visible
                cboUnite.IsEnabled = True
        End Select

        Select Case optListe.IsChecked
            Case True
                grdNbDecimales.Visibility = Windows.Visibility.Collapsed
                grdListeValeurs.Visibility = Windows.Visibility.Visible
                grdLongueur.Visibility = Windows.Visibility.Visible
                cboUnite.IsEnabled = True

                ChargerListeValeurs()
        End Select

        Select Case optReelle.IsChecked
            Case True
                grdNbDecimales.Visibility = Windows.Visibility.Visible
                grdListeValeurs.Visibility = Windows.Visibility.Collapsed
                grdLongueur.Visibility = Windows.Visibility.Visible
                cboUnite.IsEnabled = True
        End Select

        Select Case optBooleenne.IsChecked
            Case True
                grdNbDecimales.Visibility = Windows.Visibility.Collapsed
                grdListeValeurs.Visibility = Windows.Visibility.Collapsed
                grdLongueur.Visibility = Windows.Visibility.Collapsed
                ' Boolean parameters take the unit with code 0. Changing SelectedItem can raise
                ' CboUniteMesureSelectionChanged, which refreshes the save button.
                cboUnite.SelectedItem = UniteMesureViewModel.GetElementByCode(0)
                cboUnite.IsEnabled = False
        End Select
    End Sub

    ''' <summary>
    ''' CellEditEnding is raised before the edited value is committed to the row;
    ''' DgListeValeursKeyUp repeats the same check when the key is released.
    ''' </summary>
    Private Sub DgListeValeursCellEditEnding(ByVal sender As Object, ByVal e As DataGridCellEditEndingEventArgs) Handles dgListeValeurs.CellEditEnding
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If (ModificationApportee() = True) Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    Private Sub DgListeValeursKeyUp(sender As Object, e As KeyEventArgs) Handles dgListeValeurs.KeyUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If (ModificationApportee() = True) Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    Private Sub LvAteliersKeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles lvAteliers.KeyUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Space toggles the selected row from the keyboard; And evaluates both sides, but neither
        ' side reads from SelectedItem.
        If (e.Key = Key.Space And Not IsNothing(lvAteliers.SelectedItem)) Then
            ListeAteliersClick()
        End If
    End Sub

    Private Sub LvEpuisetteKeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles lvEpuisette.KeyUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Space toggles only an active row. And and AndAlso share a precedence level and group
        ' left to right, so with no selection the left part is False and AndAlso skips reading
        ' Etat.EstActive.
        If ((e.Key = Key.Space) And Not (IsNothing(lvEpuisette.SelectedItem)) AndAlso (lvEpuisette.SelectedItem.Etat.EstActive)) Then
            ListeTypeEpuisettesClick()
        End If
    End Sub

    ''' <summary>
    ''' Any navigation away runs the close logic with Me as sender, so pending edits get the save
    ''' prompt and list mode returns True without navigating itself. False cancels the navigation.
    ''' True clears navigation, which unhooks this handler until Loaded captures it again.
    ''' </summary>
    Private Sub NavigationServiceNavigating(sender As Object, e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles navigation.Navigating
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If BtnFermerClick(Me, New RoutedEventArgs) = False Then
            e.Cancel = True
        Else
            navigation = Nothing
        End If
    End Sub

    ''' <summary>
    ''' NavigationService is only available once the page is hosted, so it is captured on Loaded.
    ''' This runs at each load and re-hooks the handler cleared in NavigationServiceNavigating.
    ''' </summary>
    Private Sub ParamAtelierLoaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        navigation = NavigationService
    End Sub

#End Region

#Region " Fenetre Unite "

    ''' <summary>
    ''' Keeps cboUnite in step with units added or changed in the unit dialog.
    ''' </summary>
    Private Sub PageUniteListeUnitesChanged() Handles pageUnite.ListeUnitesChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ChargerListeUnite()
    End Sub

#End Region

End Class
