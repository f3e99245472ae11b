' Drives navigation on the breeder (Eleveur) parameter page by switching which panel is shown and
' tracking two state fields: EcranEnCours for the current screen and ActionUtilisateur for the
' current action. The button handlers and the public Ouvrir* methods set that state, lay out a
' grid, and lock or unlock the buttons. BtnFermerClick then reads EcranEnCours to decide how to
' back out. It may ask to save, discard pending changes, return to the list, close the hosting
' Window, or end the process. The flags chargement, transfertBase and pageParentITK, and the
' ParentPage reference, change these paths.
Imports System.Data.Linq
Imports System.Data.Linq.SqlClient
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Markup

Partial Public Class Param_Eleveur
    Inherits Page

#Region "Member variables"

#End Region
#Region "Element Init"

    ''' <summary>
    ''' Returns False when the page stays where it is, either because the user chose Cancel or
    ''' because only an inner panel was closed. Returns True otherwise. Paths that do not return
    ''' inside the Select fall through to the shared cleanup at the end, which hides the save button
    ''' and unlocks both button sets.
    ''' </summary>
    Private Function BtnFermerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) As Boolean Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Select Case EcranEnCours
            Case EtatEcran.CONSULTATION_LISTE
                ' When a ParentPage is set, the page is hosted in its own Window. Closing
                ' therefore reloads the parent's breeder list first and then closes that Window.
                If Not IsNothing(ParentPage) Then
                    ParentPage.ChargerListeEleveur()
                    CType(Parent, Window).Close()
                    Return True
                Else
                    ' Only the close button itself resets the main menu and shows the empty page,
                    ' then falls through to the cleanup. Any other sender returns True with
                    ' nothing changed.
                    If sender.Equals(ucBandeauButtons.btnFermer) Then
                        menuView.ActiverMainMenu()
                        NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
                    Else
                        Return True
                    End If
                End If

            Case EtatEcran.ECRAN_EXPLOITATION
                If tabcrtlExploitation.Visibility = Windows.Visibility.Visible Then
                    ' ModificationApportee decides whether to prompt at all. With no pending
                    ' change, the code goes straight to the shared hide-and-unlock steps below.
                    If ModificationApportee() Then
                        ' OkCancel (1) ORed with AbortRetryIgnore (2) gives 3, the YesNoCancel
                        ' button set, plus the Question icon. That is why the answer is compared
                        ' with Yes, No and Cancel.
                        Dim msg As Integer = MsgBox(TraitementChaines.Traduire("Voulez-vous enregistrer les modifications apportées ?", False, False, ""), CType(MsgBoxStyle.OkCancel Or MsgBoxStyle.Question Or MsgBoxStyle.AbortRetryIgnore, MsgBoxStyle), Nothing)
                        If msg = MsgBoxResult.Yes Then
                            BtnEnregistrerClick(ucBandeauButtons, New RoutedEventArgs)
                        ElseIf msg = MsgBoxResult.Cancel Then
                            Return False
                        Else
                            ' The No answer drops pending inserts, deletes and updates. Unless a
                            ' new breeder is being added, it then rebuilds DataContext from the
                            ' selected list row so the form shows the stored values again.
                            GestionBase.DiscardInsertsAndDeletes()
                            GestionBase.DiscardUpdates()
                            If ActionUtilisateur <> EtatEcran.AJOUT Then
                                If Not IsNothing(lvEleveur.SelectedItem) Then
                                    DataContext = ViewModel.OpenEleveur(CType(lvEleveur.SelectedItem, Eleveur))
                                End If
                            End If
                            lvProdRace.ItemsSource = Nothing
                            ChargerEleveur()
                        End If
                    End If
                    ' A breeder still being added has no stored record to fall back to. Closing
                    ' its tabs therefore leaves add mode and returns to the list, clearing every
                    ' dependent list view.
                    If ActionUtilisateur = EtatEcran.AJOUT Then
                        menuView.SousMenuVisibility = Windows.Visibility.Collapsed
                        ActionUtilisateur = EtatEcran.CONSULTATION_LISTE
                        EcranEnCours = EtatEcran.CONSULTATION_LISTE
                        Me.DataContext = Nothing
                        lvAteliers.ItemsSource = Nothing
                        lvSystemes.ItemsSource = Nothing
                        lvProductions.ItemsSource = Nothing
                        lvProdRace.ItemsSource = Nothing
                        AfficheLayout(grdListe)
                        MiseAJourAffichageBoutonAction()
                    End If
                    ' This is reached after Yes, No, or when there was no change. The tabs are
                    ' hidden and editing is switched off, but False keeps the page on the
                    ' exploitation screen.
                    ucBandeauButtons.CacherBtnEnregistrer()
                    tabcrtlExploitation.Visibility = Windows.Visibility.Hidden
                    DebloquerBoutons()
                    DesactiverEcranModifIcownic()
                    menuView.EcranParametrageModele.MenuX = Nothing
                    Return False
                Else
                    menuView.SousMenuVisibility = Windows.Visibility.Collapsed
                    If Not IsNothing(ParentPage) Then
                        ParentPage.ChargerListeEleveur()
                        CType(Parent, Window).Close()
                        Return True
                    Else
                        ActionUtilisateur = EtatEcran.CONSULTATION_LISTE
                        EcranEnCours = EtatEcran.CONSULTATION_LISTE
                        Me.DataContext = Nothing

                        lvAteliers.ItemsSource = Nothing
                        lvSystemes.ItemsSource = Nothing
                        lvProductions.ItemsSource = Nothing
                        lvProdRace.ItemsSource = Nothing

                        AfficheLayout(grdListe)
                        MiseAJourAffichageBoutonAction()
                        ' With a non-empty CODE_HERACLES_ELEVEUR other than "0", End stops the
                        ' whole process at once. The Return below only runs otherwise. The same
                        ' test follows every return to the list.
                        If Not CODE_HERACLES_ELEVEUR = "" And Not CODE_HERACLES_ELEVEUR = "0" Then
                            End
                        End If
                        Return True
                    End If
                End If

            Case EtatEcran.ECRAN_ATELIER
                If tabcrtlAtelier.Visibility = Windows.Visibility.Visible Then
                    ' btnOK is disabled only after BtnOkClick has loaded criteria. This branch
                    ' therefore undoes that step: it hides the criteria tabs, re-enables btnOK and
                    ' reactivates the production menu.
                    If tabCriteres.Equals(tabcrtlAtelier.SelectedItem) And Not btnOK.IsEnabled Then
                        If ucBandeauButtons.btnEnregistrer.Visibility = Windows.Visibility.Visible Then
                            Dim msg As Integer = MsgBox(TraitementChaines.Traduire("Voulez-vous enregistrer les modifications apportées ?", False, False, ""), CType(MsgBoxStyle.OkCancel Or MsgBoxStyle.Question Or MsgBoxStyle.AbortRetryIgnore, MsgBoxStyle), Nothing)
                            If msg = MsgBoxResult.Yes Then
                                BtnEnregistrerClick(ucBandeauButtons, New RoutedEventArgs)
                            ElseIf msg = MsgBoxResult.Cancel Then
                                Return False
                            ElseIf msg = MsgBoxResult.No Then
                            End If
                        End If
                        tabcrtlCriteres.Visibility = Visibility.Hidden
                        menuProductionView.Actiter()
                        btnOK.IsEnabled = True
                        ucBandeauButtons.CacherBtnEnregistrer()
                        ucBandeauButtons.CacherBtnCopier()
                        Return False
                    Else
                        If pageParentITK Then
                            ' The close button goes back to ParentPage once the save prompt below
                            ' is answered. Any other sender returns True without being
                            ' asked.
                            If sender.Equals(ucBandeauButtons.btnFermer) Then
                            Else
                                Return True
                            End If
                        End If
                        If ucBandeauButtons.btnEnregistrer.Visibility = Windows.Visibility.Visible Then
                            Dim msg As Integer = MsgBox(TraitementChaines.Traduire("Voulez-vous enregistrer les modifications apportées ?", False, False, ""), CType(MsgBoxStyle.OkCancel Or MsgBoxStyle.Question Or MsgBoxStyle.AbortRetryIgnore, MsgBoxStyle), Nothing)
                            If msg = MsgBoxResult.Yes Then
                                BtnEnregistrerClick(ucBandeauButtons, New RoutedEventArgs)
                            ElseIf msg = MsgBoxResult.Cancel Then
                                Return False
                            End If
                        End If
                        ' For an ITK parent the page navigates back to ParentPage instead of
                        ' closing a Window. The atelier controls are still hidden, and then the
                        ' code falls through to the cleanup.
                        If pageParentITK Then
                            NavigationService.Navigate(ParentPage)
                        End If

                        lblNomAtelier.Visibility = Windows.Visibility.Hidden
                        txtNomAtelier.Visibility = Windows.Visibility.Hidden
                        tabcrtlAtelier.Visibility = Windows.Visibility.Hidden
                    End If
                Else
                    If Not IsNothing(ParentPage) Then
                        ' While transfertBase is set, the parent list is not reloaded, but the
                        ' Window below is closed either way.
                        If Not transfertBase Then
                            ParentPage.ChargerListeEleveur()
                        End If
                    Else
                        ActionUtilisateur = EtatEcran.CONSULTATION_LISTE
                        EcranEnCours = EtatEcran.CONSULTATION_LISTE

                        lvAteliers.ItemsSource = Nothing
                        lvSystemes.ItemsSource = Nothing
                        lvProductions.ItemsSource = Nothing
                        lvProdRace.ItemsSource = Nothing

                        AfficheLayout(grdListe)
                        MiseAJourAffichageBoutonAction()
                        If Not CODE_HERACLES_ELEVEUR = "" And Not CODE_HERACLES_ELEVEUR = "0" Then
                            End
                        End If
                        Return True
                    End If
                    CType(Parent, Window).Close()
                    Return True
                End If
            Case EtatEcran.ECRAN_CALCUL
                ' btnRation is still disabled while a calculation is open. Closing then only
                ' offers to save and falls through to the cleanup, leaving the calculation screen
                ' current.
                If Not btnRation.IsEnabled Then
                    If ucBandeauButtons.btnEnregistrer.Visibility = Windows.Visibility.Visible Then
                        Dim msg As Integer = MsgBox(TraitementChaines.Traduire("Voulez-vous enregistrer les modifications apportées ?", False, False, ""), CType(MsgBoxStyle.OkCancel Or MsgBoxStyle.Question Or MsgBoxStyle.AbortRetryIgnore, MsgBoxStyle), Nothing)
                        If msg = MsgBoxResult.Yes Then
                            BtnEnregistrerClick(ucBandeauButtons, New RoutedEventArgs)
                        ElseIf msg = MsgBoxResult.Cancel Then
                            Return False
                        End If
                    End If
                Else
                    If Not IsNothing(ParentPage) Then
                        ParentPage.ChargerListeEleveur()
                        CType(Parent, Window).Close()
                        Return True
                    Else
                        ActionUtilisateur = EtatEcran.CONSULTATION_LISTE
                        EcranEnCours = EtatEcran.CONSULTATION_LISTE

                        lvAteliers.ItemsSource = Nothing
                        lvSystemes.ItemsSource = Nothing
                        lvProductions.ItemsSource = Nothing
                        lvProdRace.ItemsSource = Nothing

                        AfficheLayout(grdListe)
                        MiseAJourAffichageBoutonAction()
                        If Not CODE_HERACLES_ELEVEUR = "" And Not CODE_HERACLES_ELEVEUR = "0" Then
                            End
                        End If
                        Return True
                    End If
                End If
            ' The Evremex screen has no save prompt. Closing it always goes straight back to the
            ' parent or to the list.
            Case EtatEcran.ECRAN_EVREMEX
                If Not IsNothing(ParentPage) Then
                    ParentPage.ChargerListeEleveur()
                    CType(Parent, Window).Close()
                    Return True
                Else
                    ActionUtilisateur = EtatEcran.CONSULTATION_LISTE
                    EcranEnCours = EtatEcran.CONSULTATION_LISTE
                    lvAteliers.ItemsSource = Nothing
                    lvSystemes.ItemsSource = Nothing
                    lvProductions.ItemsSource = Nothing
                    lvProdRace.ItemsSource = Nothing
                    AfficheLayout(grdListe)
                    MiseAJourAffichageBoutonAction()
                    If Not CODE_HERACLES_ELEVEUR = "" And Not CODE_HERACLES_ELEVEUR = "0" Then
                        End
                    End If
                    Return True
                End If
        End Select
        ' This is reached only by paths that did not already return: the close button on the list,
        ' closing the atelier tabs, closing a calculation, or an EcranEnCours value not listed
        ' above.
        ucBandeauButtons.CacherBtnEnregistrer()
        DebloquerBoutons()
        DebloquerBoutonsAtelier()
        Return True
    End Function

    Private Sub BtnExploitationClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnExploitation.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        EcranEnCours = EtatEcran.ECRAN_EXPLOITATION
        DebloquerBoutons()
        ' grdExploitation is laid out only when stkExploitation is Collapsed. Otherwise the stack
        ' becomes Hidden, which keeps its layout space in WPF.
        If stkExploitation.Visibility = Windows.Visibility.Collapsed Then
            AfficheLayout(grdExploitation)
        Else
            stkExploitation.Visibility = Windows.Visibility.Hidden
        End If
        MiseAJourAffichageBoutonAction()

    End Sub

    Private Sub BtnFicheClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnFiche.Click
        OuvrirFiche()
    End Sub

    Private Sub BtnProductionsClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnProductions.Click
        OuvrirProductions()
    End Sub

    ''' <summary>
    ''' EcranEnCours is left unchanged here, so BtnFermerClick treats these tabs according to
    ''' whichever screen was already current. Fields are editable only while a new breeder is being
    ''' added.
    ''' </summary>
    Public Sub OuvrirProductions()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        AfficheLayout(grdExploitation)
        tabcrtlExploitation.Visibility = Windows.Visibility.Visible
        tabProductions.IsSelected = True
        BloquerBoutons()
        MiseAJourAffichageBoutonAction()

        If ActionUtilisateur <> EtatEcran.AJOUT Then
            DesactiverEcranModifIcownic()
        Else
            ActiveEcranModifIcownic()
        End If
    End Sub

    Public Sub OuvrirFiche()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' This follows the same steps as OuvrirProductions, and also forces grdFiche visible
        ' because the Fiche tab hosts it.
        AfficheLayout(grdExploitation)
        tabcrtlExploitation.Visibility = Windows.Visibility.Visible
        tabFiche.IsSelected = True
        grdFiche.Visibility = Windows.Visibility.Visible

        BloquerBoutons()
        MiseAJourAffichageBoutonAction()

        If ActionUtilisateur <> EtatEcran.AJOUT Then
            DesactiverEcranModifIcownic()
        Else
            ActiveEcranModifIcownic()
        End If
    End Sub

    ''' <summary>
    ''' Unlike OuvrirFiche and OuvrirProductions, no AfficheLayout call is made. The tabs only show
    ''' if grdExploitation is already laid out.
    ''' </summary>
    Private Sub BtnCulturesClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCultures.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        tabcrtlExploitation.Visibility = Windows.Visibility.Visible
        tabCultures.IsSelected = True
        BloquerBoutons()
        MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub BtnAtelierClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAtelier.Click
        OuvrirAteliers()

    End Sub

    Public Sub OuvrirAteliers()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' An existing breeder switches to MODIFICATION on entering the ateliers. Add mode is kept,
        ' and transfertBase leaves ActionUtilisateur as it was. BtnRationClick and BtnEvremexClick
        ' use the same rule.
        If ActionUtilisateur <> EtatEcran.AJOUT And Not (transfertBase) Then
            ActionUtilisateur = EtatEcran.MODIFICATION
        End If
        EcranEnCours = EtatEcran.ECRAN_ATELIER
        If stkAtelier.Visibility = Windows.Visibility.Collapsed Then
            AfficheLayout(grdAtelier)
        Else
            stkAtelier.Visibility = Windows.Visibility.Hidden
        End If
        ' This call runs in every case. The If above therefore only adds setting stkAtelier to
        ' Hidden first when it was not Collapsed.
        AfficheLayout(grdAtelier)
        DebloquerBoutons()

        lblNomAtelier.Visibility = Windows.Visibility.Hidden
        txtNomAtelier.Visibility = Windows.Visibility.Hidden

        MiseAJourAffichageBoutonAction()

        'MISE A JOUR DU MENU A PARTIR DE LA LISTE DES ATELIERS  (ON CACHE TOUS LES ATELIERS)
        For Each menu As MenuModele In menuView.EcranParametrageModele.ListeMenus
            ' The menu entry with Code 0 is never hidden. Every other entry is collapsed here and
            ' re-shown below only if the breeder uses it.
            If menu.Code <> 0 Then
                menu.Etat.Visible = Windows.Visibility.Collapsed
            End If
        Next

        'MISE A JOUR DU MENU A PARTIR DE LA LISTE DES ATELIERS (ON MONTRE LES ATELIERS DE L'ELEVEUR)
        For Each atelier As Atelier In ViewModel.EleveurEnCours.ListeAteliers

            ' Example: suppose the breeder has ateliers 3 (selected and visible) and 5 (not
            ' selected). Only menu 3 is shown again. Menu 5 stays collapsed, and menu 0 was never
            ' touched. Every menu whose Code matches is shown, so duplicate codes are all made
            ' visible.
            If atelier.Etat.EstSelectionne And atelier.Etat.Visible = Windows.Visibility.Visible Then
                For Each menu As MenuModele In menuView.EcranParametrageModele.ListeMenus
                    If menu.Code = atelier.Code_atelier Then
                        menu.Etat.Visible = Windows.Visibility.Visible
                    End If
                Next
            End If
        Next

    End Sub

    ''' <summary>
    ''' The sender must be a Button whose Tag holds an Atelier, or CType throws.
    ''' </summary>
    Private Sub BtnAtelierConcretClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If tabcrtlAtelier.Visibility = Windows.Visibility.Visible And Not IsNothing(ViewModel.AtelierEnCours) Then
            'If pour ne pas recharger l'ec d'accueil a atelier si ecran modif d'atelier deja ouvert
            If ViewModel.AtelierEnCours.Code_atelier <> CType(CType(sender, Button).Tag, Atelier).Code_atelier Then
                OuvrirAtelierConcret(CType(CType(sender, Button).Tag, Atelier).Code_atelier, CType(sender, Button))
            End If
        Else
            OuvrirAtelierConcret(CType(CType(sender, Button).Tag, Atelier).Code_atelier, CType(sender, Button))
        End If
    End Sub

    Public Sub OuvrirAtelierConcret(codeAtelier As Integer, Optional ByVal button As Button = Nothing)
        ' codeAtelier must resolve to an atelier, because Nom is read on the next line without a
        ' check. AtelierEnCours is set first, since every later step works from it.
        ViewModel.AtelierEnCours = AtelierViewModel.GetElementByCode(codeAtelier)

        GestionApplication.EcritLog(ViewModel.AtelierEnCours.Nom)

        ' The button is optional, so callers that open an atelier from code rather than from its
        ' button skip locking the atelier buttons.
        If Not IsNothing(button) Then
            BloquerBoutonsAtelier(button)
        End If

        ChargerGridAtelier()

        tabParametres.IsSelected = True
        MiseAJourAffichageBoutonAction()

        Try
            ' AtelierChoisi is assigned before the criteria data provider is refreshed. A failure
            ' in either step, including a missing resource key, is only logged, and loading
            ' continues.
            AtelierChoisi = ViewModel.AtelierEnCours.Code_atelier

            Dim ic1 As System.Windows.Data.ObjectDataProvider = FindResource("CritereElevageDataSource").Refresh()


        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try


        ucListeCalculsAtelier.Init()
        ' True pairs with ucListeCalculsAtelier here. BtnRationClick passes False with
        ' ucListeCalculs for the ration screen.
        ChargerListeCalculs(True)
    End Sub

    Private Sub BtnRationClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRation.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If ActionUtilisateur <> EtatEcran.AJOUT And Not (transfertBase) Then
            ActionUtilisateur = EtatEcran.MODIFICATION
        End If
        EcranEnCours = EtatEcran.ECRAN_CALCUL
        AfficheLayout(grdCalculs)
        MiseAJourAffichageBoutonAction()
        ucListeCalculs.Init()
        ' ucListeCalculs is initialised before the list is loaded, in the same order
        ' OuvrirAtelierConcret uses for the atelier list.
        ChargerListeCalculs(False)
    End Sub

    Private Sub BtnEvremexClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnEvremex.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If ActionUtilisateur <> EtatEcran.AJOUT And Not (transfertBase) Then
            ActionUtilisateur = EtatEcran.MODIFICATION
        End If
        EcranEnCours = EtatEcran.ECRAN_EVREMEX
        AfficheLayout(grdEvremex)
        MiseAJourAffichageBoutonAction()
        ChargerListeEvremex()
    End Sub

    Private Sub BtnOkClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOK.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Nothing happens unless the production menu holds a valid selection.
        If menuProductionView.EstSelectionValide() Then
            ' Setting chargement makes FicheEleveurChanged ignore text changes, so loading the
            ' criteria does not toggle the save button.
            chargement = True
            ChargerListeCritereProductionEleveur()
            ChargerListeCritereEconomiquesEleveur()
            ChargerListeCritereElevageEleveur()
            ' During a transfer the criteria are shown read-only. Otherwise all three grids are
            ' editable.
            If transfertBase Then
                dgCriteresTechniques.IsEnabled = False
                dgCriteresEconomiques.IsEnabled = False
                dgCriteresElevage.IsEnabled = False
            Else
                dgCriteresTechniques.IsEnabled = True
                dgCriteresEconomiques.IsEnabled = True
                dgCriteresElevage.IsEnabled = True
            End If

            tabcrtlCriteres.Visibility = visibility.Visible
            tabcrtlCriteres.SelectedItem = tabDonneesTechniques
            ' Disabling btnOK and the production menu marks the criteria step as open.
            ' BtnFermerClick checks btnOK to reverse exactly this.
            btnOK.IsEnabled = False
            menuProductionView.Desactiver()
            MiseAJourAffichageBoutonAction()
        End If

    End Sub


#End Region

#Region "Listview Eleveur"
    Private Sub LvEleveurMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lvEleveur.MouseDoubleClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' A double-click on an empty area leaves no selection and is ignored. Otherwise it acts
        ' like the modify button, passing the list view as sender.
        If IsNothing(lvEleveur.SelectedItem) Then Exit Sub
        BtnModifierClick(sender, New RoutedEventArgs)
    End Sub

    Private Sub LvEleveurSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lvEleveur.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        MiseAJourAffichageBoutonAction()
    End Sub

#End Region

    ''' <summary>
    ''' One handler serves 16 text boxes on the breeder form.
    ''' </summary>
    Private Sub FicheEleveurChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtSAU.TextChanged, txtDateStock.TextChanged, txtExploitation.TextChanged, txtTelephone.TextChanged, txtFax.TextChanged, txtEmail.TextChanged, txtCodePostal.TextChanged, txtVille.TextChanged, txtCodeHeracles.TextChanged, txtCodeSiret.TextChanged, txtCodeEDE.TextChanged, txtAdresse3.TextChanged, txtAdresse2.TextChanged, txtAdresse1.TextChanged, txtPrenom.TextChanged, txtNom.TextChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Changes are ignored while chargement is set. Otherwise ModificationApportee is
        ' re-evaluated on each keystroke, so undoing an edit hides the save button again.
        If chargement = False Then
            If ModificationApportee() Then
                ucBandeauButtons.AfficherBtnEnregistrer()
            Else
                ucBandeauButtons.CacherBtnEnregistrer()
            End If
        End If
    End Sub
End Class
