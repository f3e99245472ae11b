' Handles the shared toolbar's Modify, Save, Delete, Archive and Restore buttons for the breeder
' (Eleveur) settings page, routing each click by two pieces of page state: EcranEnCours, the
' screen shown (list, farm, workshop, calculation), and ActionUtilisateur, the current mode (list
' browsing, modification, add). Modify from the list opens the selected breeder through the view
' model, makes it the page's DataContext and switches to the farm layout; later Modify clicks go
' to the editor of the workshop tab that is selected. Save writes the breeder, or validates and
' saves the workshop criteria grids. Delete always asks for confirmation with a message built from
' the selection, then removes the items and reloads the matching list; Archive and Restore act
' only on ration calculations.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class Param_Eleveur
    Inherits Page

#Region "Attributs"

#End Region

#Region "Controles"

#End Region

#Region "Boutons"

    ''' <summary>
    ''' Bascule sur le mode modification 
    ''' </summary>
    Private Sub BtnModifierClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnModifierClick

        '*****************************************************
        '   GESTION DES LOGS
        '*****************************************************
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' The wait cursor stays until it is set back to Arrow, so both exit paths below reset it,
        ' including the early return when nothing is selected.
        System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
        ' Coming from the list, Modify opens the selected breeder; once the page is already
        ' modifying or adding, the click goes to the editor of the current screen and tab.
        Select Case ActionUtilisateur
            Case EtatEcran.CONSULTATION_LISTE
                ' With no row selected nothing changes: the cursor is restored and the click is
                ' ignored.
                If IsNothing(lvEleveur.SelectedItem) Then
                    System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow
                    Exit Sub
                End If
                Me.txtbTitre.Text = "Modification Eleveur"
                ActionUtilisateur = EtatEcran.MODIFICATION

                Me.EcranEnCours = EtatEcran.ECRAN_EXPLOITATION

                AfficheLayout(grdExploitation)

                ' chargement is True only while the DataContext is being replaced, and it is back
                ' to False before ChargerEleveur fills the fields.
                Me.chargement = True
                ' Every binding of the page (ELS, Nom, ListePays, ListeRegion, ListeEpuisettes,
                ' ListeITK, ListeEvremexRecette) now resolves against the object returned by
                ' OpenEleveur.
                Me.DataContext = ViewModel.OpenEleveur(CType(lvEleveur.SelectedItem, Eleveur))
                Me.chargement = False

                Me.ChargerEleveur()
                ' When the Icownic flag of ApplicationJalveLio is set, the fields stay read-only
                ' after opening; otherwise they can be edited straight away.
                If GestionInterfaces.ApplicationJalveLio.Icownic Then
                    Me.ActiverSaisie(False)
                Else
                    Me.ActiverSaisie(True)
                End If
                Me.txtNom.Focus()
                Me.MiseAJourAffichageBoutonAction()

                ' The asterisks mark name, farm name, country and region as required fields once
                ' in modification mode.
                Me.lblasterisqueNom.Visibility = System.Windows.Visibility.Visible
                Me.lblasterisqueNomExploitation.Visibility = System.Windows.Visibility.Visible
                Me.lblasterisquePays.Visibility = System.Windows.Visibility.Visible
                Me.lblasterisqueRegion.Visibility = System.Windows.Visibility.Visible

            Case EtatEcran.MODIFICATION, EtatEcran.AJOUT
                Select Case Me.EcranEnCours
                    Case EtatEcran.ECRAN_EXPLOITATION
                        If Me.tabcrtlExploitation.Visibility = Visibility.Visible Then
                            ' Only the Fiche tab switches the title and mode to modification; on
                            ' other farm tabs an add in progress keeps its AJOUT state.
                            If tabFiche.Equals(Me.tabcrtlExploitation.SelectedItem) Then
                                Me.txtbTitre.Text = "Modification Eleveur"
                                ActionUtilisateur = EtatEcran.MODIFICATION
                            End If
                            ActiveEcranModifIcownic()
                            Me.txtNom.Focus()
                            Me.MiseAJourAffichageBoutonAction()

                            If tabCultures.Equals(Me.tabcrtlExploitation.SelectedItem) Then
                                If tabSurface.Equals(Me.tabcrtlCultures.SelectedItem) Then
                                End If
                                If tabStock.Equals(Me.tabcrtlCultures.SelectedItem) Then
                                End If
                            End If

                        End If
                    Case EtatEcran.ECRAN_ATELIER
                        If Me.tabcrtlAtelier.Visibility = Visibility.Visible Then

                            ' Each workshop tab has its own editor, and only the selected tab's
                            ' test matches, so at most one editor is called. The Epuisette and
                            ' Evremex editors receive the selected row cast to its type, which is
                            ' Nothing when no row is selected.
                            If tabITK.Equals(Me.tabcrtlAtelier.SelectedItem) Then
                                ModifierITK()
                            End If
                            If tabEpuisettes.Equals(Me.tabcrtlAtelier.SelectedItem) Then
                                ModifierEpuisette(CType(lvEpuisettes.SelectedItem, Epuisette))
                            End If
                            If tabRations.Equals(Me.tabcrtlAtelier.SelectedItem) Then
                                ' bModifier follows the keep-nutrients check box through a
                                ' nullable test. Checked gives True and unchecked gives False. An
                                ' indeterminate box (Nothing) leaves it True, because Not Nothing
                                ' is Nothing and If treats that as false.
                                Dim bModifier As Boolean = True
                                If Not ucListeCalculsAtelier.chkConserverNutriments.IsChecked Then
                                    bModifier = False
                                End If
                                ModifierRation(ucListeCalculsAtelier.SelectedItem, bModifier)
                            End If
                            If tabEvremex.Equals(Me.tabcrtlAtelier.SelectedItem) Then
                                ModifierEvremex(CType(Me.lvEvremex.SelectedItem, EvremexRecette))
                            End If
                        End If

                    Case EtatEcran.ECRAN_CALCUL
                        Dim bModifier As Boolean = True
                        If Not ucListeCalculs.chkConserverNutriments.IsChecked Then
                            bModifier = False
                        End If
                        ModifierRation(ucListeCalculs.SelectedItem, bModifier)

                    Case EtatEcran.ECRAN_EVREMEX
                End Select

        End Select
        System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow
        ' The sub-menu is refreshed only while the menu is in its Eleveur state, whichever branch
        ' ran above.
        If menuView.MenuEtat = MenuEtat.Eleveur Then
            '*****************************************************
            '   GESTION DES MENUS
            '*****************************************************
            menuView.AfficherSousMenu()
        End If
    End Sub

    ''' <summary>
    ''' Enregistre les modifications apportées par l'utilisateur si elles sont valides
    ''' </summary>
    Private Sub BtnEnregistrerClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        ' EnregistrerModifications is Public, so the same save runs from this button and from any
        ' other caller.
        EnregistrerModifications()
    End Sub
    Public Sub EnregistrerModifications()
        '*****************************************************
        '   GESTION DES LOGS
        '*****************************************************
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Select Case Me.EcranEnCours
            Case EtatEcran.ECRAN_EXPLOITATION
                System.Windows.Input.Mouse.OverrideCursor = Cursors.Wait
                ' Input is disabled while the breeder is written and re-enabled on failure, so the
                ' user can correct the data and save again.
                Select Case ActionUtilisateur
                    Case EtatEcran.MODIFICATION
                        'On desactive la saisie
                        ActiverSaisie(False)
                        If ModifierEleveur() Then
                            Me.ucBandeauButtons.CacherBtnEnregistrer()
                            ' Reading chkInactifs.IsChecked.Value needs the box to be checked or
                            ' unchecked, not indeterminate.
                            Me.lvEleveur.ItemsSource = EleveurViewModel.GetListeElements(chkInactifs.IsChecked.Value)
                            DesactiverEcranModifIcownic()
                            If Not GestionInterfaces.ApplicationJalveLio.Icownic Then
                                'Le filtre sur les éléments inactifs doit garder son état sélectionné ou non
                                'Si la modification est un succès
                                ActiverSaisie(True)
                            End If
                        Else
                            'Sinon on réactive la saisie
                            ActiverSaisie(True)
                        End If
                    Case EtatEcran.AJOUT
                        'On Desactive la saisie
                        ActiverSaisie(False)
                        If AjouterEleveur() Then
                            'L'enregistrement a réussi
                            Me.ucBandeauButtons.CacherBtnEnregistrer()
                            Me.lvEleveur.ItemsSource = EleveurViewModel.GetListeElements(chkInactifs.IsChecked.Value)
                            ' After a successful add, the mode becomes MODIFICATION, so the next
                            ' save updates this breeder through ModifierEleveur instead of adding
                            ' it again.
                            ActionUtilisateur = EtatEcran.MODIFICATION
                            DesactiverEcranModifIcownic()
                            If Not GestionInterfaces.ApplicationJalveLio.Icownic Then
                                'Le filtre sur les éléments inactifs doit garder son état sélectionné ou non
                                'Si la modification est un succès
                                ActiverSaisie(True)
                            End If

                        Else
                            'Sinon on réactive la saisie
                            ActiverSaisie(True)
                        End If
                End Select
                MiseAJourAffichageBoutonAction()

                ' The displayed farm name is refreshed from the view model whether or not the save
                ' succeeded.
                Me.txtNomEleveur.Text = Me.ViewModel.GetNomExploitation

                System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow

            Case EtatEcran.ECRAN_ATELIER
                ' Parameters are saved and the save button is hidden before validation. If a
                ' criteria row is invalid, the button is shown again and the method returns, with
                ' the parameters already written.
                Me.ViewModel.SauvegarderParametres()
                Me.ucBandeauButtons.CacherBtnEnregistrer()
                ' Criteria are validated and saved only when the technical grid has a bound source
                ' and the workshop tab control is visible; the economic grid is checked only when
                ' it has a source.
                If dgCriteresTechniques.ItemsSource IsNot Nothing Then
                    If tabcrtlAtelier.Visibility = Visibility.Visible Then
                        ' ItemsSource is a plain enumerable, so IsValide is resolved at run time
                        ' on each row; the first invalid row stops the save before any criteria
                        ' are written.
                        For Each item In dgCriteresTechniques.ItemsSource
                            If (Not item.IsValide()) Then
                                System.Windows.MessageBox.Show(Traduire("Vérifiez les données"), NOM_APPLI_AFFICHAGE)
                                Me.ucBandeauButtons.AfficherBtnEnregistrer()
                                Exit Sub
                            End If
                        Next
                        If dgCriteresEconomiques.ItemsSource IsNot Nothing Then
                            For Each item In dgCriteresEconomiques.ItemsSource
                                If (Not item.IsValide()) Then
                                    System.Windows.MessageBox.Show(Traduire("Vérifiez les données"), NOM_APPLI_AFFICHAGE)
                                    Me.ucBandeauButtons.AfficherBtnEnregistrer()
                                    Exit Sub
                                End If
                            Next
                        End If
                        System.Windows.Input.Mouse.OverrideCursor = Cursors.Wait
                        ' The three criteria sets are written in this order: technical, economic,
                        ' rearing. The rearing save also receives the environment input control.
                        Me.ViewModel.SauvegarderCritereTechniques(dgCriteresTechniques.ItemsSource)
                        Me.ViewModel.SauvegarderCritereEconomiques(dgCriteresEconomiques.ItemsSource)
                        Me.ViewModel.SauvegarderCritereElevage(dgCriteresElevage.ItemsSource, ucSaisieEnvironnement)
                        Me.menuProductionView.Actiter()
                        Me.btnOK.IsEnabled = True
                        ' Once saved, the criteria tab control is collapsed, OK is enabled, and
                        ' the copy and save buttons are hidden.
                        Me.tabcrtlCriteres.Visibility = Windows.Visibility.Collapsed
                        System.Windows.Input.Mouse.OverrideCursor = Cursors.Arrow
                        Me.ucBandeauButtons.CacherBtnCopier()
                        Me.ucBandeauButtons.CacherBtnEnregistrer()
                    End If
                End If
            Case EtatEcran.ECRAN_CALCUL


        End Select


    End Sub

    ''' <summary>
    ''' A l'appui d'un bouton supprimer
    ''' </summary>
    Private Sub BtnSupprimerClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnSupprimerClick
        '*****************************************************
        '   GESTION DES LOGS
        '*****************************************************
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim Reponse As Integer
        ' Default text for screens and tabs that set no specific message, such as
        ' ECRAN_EVREMEX.
        Dim message As String = Traduire("Voulez-vous supprimer l'élément sélectionné ?")

        Select Case Me.EcranEnCours
            Case EtatEcran.CONSULTATION_LISTE, EtatEcran.ECRAN_EXPLOITATION
                ' Exactly one selection shows its name. Zero or several show the plural question,
                ' and names are listed under it only for fewer than ten: three breeders give three
                ' name lines, while twelve give the question alone.
                If Me.lvEleveur.SelectedItems.Count = 1 Then
                    message = Traduire("Voulez-vous supprimer l'élément sélectionné ?") & vbCrLf & vbCrLf & Me.lvEleveur.SelectedItem.Nom
                Else
                    message = Traduire("Voulez-vous supprimer les éléments sélectionnés ?") & vbCrLf & vbCrLf
                    If Me.lvEleveur.SelectedItems.Count < 10 Then
                        ' Aggregate starts from the question text and appends each Nom followed by
                        ' a line break.
                        message = Me.lvEleveur.SelectedItems.Cast(Of Eleveur)().Aggregate(message, Function(current As String, item As Eleveur) current + item.Nom + vbCrLf)
                    End If
                End If

            Case EtatEcran.ECRAN_ATELIER
                ' The four tab tests are independent, but only the selected tab can match. At most
                ' one of them overwrites the default text, and only when that tab's list has a
                ' selection.
                If tabRations.Equals(Me.tabcrtlAtelier.SelectedItem) AndAlso Not IsNothing(ucListeCalculsAtelier.SelectedItem) Then
                    message = Traduire("Voulez-vous supprimer l'élément sélectionné ?") & vbCrLf & vbCrLf & ucListeCalculsAtelier.SelectedItem.Nom
                End If
                If tabITK.Equals(Me.tabcrtlAtelier.SelectedItem) AndAlso Not IsNothing(lvITK.SelectedItem) Then
                    message = Traduire("Voulez-vous supprimer l'élément sélectionné ?") & vbCrLf & vbCrLf & lvITK.SelectedItem.Nom
                End If
                If tabEpuisettes.Equals(Me.tabcrtlAtelier.SelectedItem) AndAlso Not IsNothing(lvEpuisettes.SelectedItem) Then
                    ' A field-day record is shown by its reading date in short date format, which
                    ' needs Date_releve to hold a value.
                    message = Traduire("Voulez-vous supprimer l'élément sélectionné ?") & vbCrLf & vbCrLf & CType(lvEpuisettes.SelectedItem, Epuisette).Date_releve.Value.ToShortDateString
                End If
                If tabEvremex.Equals(Me.tabcrtlAtelier.SelectedItem) AndAlso Not IsNothing(lvEvremex.SelectedItem) Then
                    message = Traduire("Voulez-vous supprimer l'élément sélectionné ?") & vbCrLf & vbCrLf & lvEvremex.SelectedItem.Nom
                End If

            Case EtatEcran.ECRAN_CALCUL
                message = Traduire("Voulez-vous supprimer l'élément sélectionné ?") & vbCrLf & vbCrLf & ucListeCalculs.SelectedItem.Nom
            Case EtatEcran.ECRAN_EVREMEX

        End Select

        Reponse = FunctionsApplication.MsgBox(message, MsgBoxStyle.YesNo, Nothing)
        ' Any other answer closes the dialog with nothing deleted.
        If Reponse = 6 Then    ' OUI
            Select Case Me.EcranEnCours
                Case EtatEcran.CONSULTATION_LISTE
                    ' All selected breeders are passed together, then the list is reloaded with
                    ' the current inactive filter.
                    Me.ViewModel.SupprimerElement(Me.lvEleveur.SelectedItems, False, Nothing)
                    Me.lvEleveur.ItemsSource = EleveurViewModel.GetListeElements(chkInactifs.IsChecked.Value)
                Case EtatEcran.ECRAN_EXPLOITATION
                    ' From the farm screen, deleting the open breeder also returns the page to the
                    ' list layout and the list browsing mode.
                    If Me.tabcrtlExploitation.Visibility = Visibility.Visible Then
                        System.Windows.Input.Mouse.OverrideCursor = Cursors.Wait
                        Me.ViewModel.SupprimerElement(Me.lvEleveur.SelectedItems, False, Nothing)
                        Me.lvEleveur.ItemsSource = EleveurViewModel.GetListeElements(chkInactifs.IsChecked.Value)
                        Me.txtbTitre.Text = "Liste Eleveurs"
                        ActionUtilisateur = EtatEcran.CONSULTATION_LISTE
                        AfficheLayout(grdListe)
                        MiseAJourAffichageBoutonAction()
                        System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow
                    End If
                Case EtatEcran.ECRAN_ATELIER
                    If tabcrtlAtelier.Visibility = Visibility.Visible Then
                        ' Each tab deletes only when its list has a selection, then reloads that
                        ' list. Here and in Archive and Restore, ChargerListeCalculs receives True
                        ' after acting on the workshop rations and False after the calculation
                        ' screen.
                        If tabRations.Equals(Me.tabcrtlAtelier.SelectedItem) Then
                            If Not IsNothing(ucListeCalculsAtelier.SelectedItem) Then
                                SupprimerCalcul(ucListeCalculsAtelier.SelectedItem)
                                ChargerListeCalculs(True)
                            End If
                        End If
                        If tabITK.Equals(Me.tabcrtlAtelier.SelectedItem) Then
                            If Not IsNothing(lvITK.SelectedItem) Then
                                ITKViewModel.SupprimerITK(CType(lvITK.SelectedItem, ITK))
                                ChargerListeITK()
                            End If
                        End If
                        If tabEpuisettes.Equals(Me.tabcrtlAtelier.SelectedItem) Then
                            If Not IsNothing(lvEpuisettes.SelectedItem) Then
                                EpuisetteViewModel.SupprimerEpuisette(CType(lvEpuisettes.SelectedItem, Epuisette))
                                ChargerListeEpuisette()
                            End If
                        End If
                        If tabEvremex.Equals(Me.tabcrtlAtelier.SelectedItem) Then
                            ' The Evremex list is reloaded even when no recipe was selected.
                            Dim recette As EvremexRecette = CType(Me.lvEvremex.SelectedItem, EvremexRecette)
                            If Not IsNothing(recette) Then EvremexRecetteViewModel.SupprimerElement(recette, False)
                            Me.ChargerListeEvremex()
                        End If
                    End If
                Case EtatEcran.ECRAN_CALCUL
                    SupprimerCalcul(ucListeCalculs.SelectedItem)
                    ChargerListeCalculs(False)
                Case EtatEcran.ECRAN_EVREMEX

            End Select
        End If

    End Sub

    ''' <summary>
    ''' A l'appui d'un bouton archiver
    ''' </summary>
    Private Sub ucBandeauButtons_BtnArchiverClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnArchiverClick
        '*****************************************************
        '   GESTION DES LOGS
        '*****************************************************
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Archiving applies only to ration calculations, on the workshop rations tab or the
        ' calculation screen; other screens ignore the click.
        Select Case Me.EcranEnCours

            Case EtatEcran.ECRAN_ATELIER
                If tabcrtlAtelier.Visibility = Visibility.Visible Then

                    If tabRations.Equals(Me.tabcrtlAtelier.SelectedItem) Then
                        If Not IsNothing(ucListeCalculsAtelier.SelectedItem) Then
                            ArchiverCalcul(ucListeCalculsAtelier.SelectedItem)
                            ChargerListeCalculs(True)
                        End If
                    End If
                End If

            Case EtatEcran.ECRAN_CALCUL
                ArchiverCalcul(ucListeCalculs.SelectedItem)
                ChargerListeCalculs(False)

        End Select


    End Sub

    ''' <summary>
    ''' A l'appui d'un bouton récupérer
    ''' </summary>
    Private Sub ucBandeauButtons_BtnRecupererClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnRecupererClick
        '*****************************************************
        '   GESTION DES LOGS
        '*****************************************************
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Restore mirrors Archive: it acts on the same two calculation lists and reloads the one
        ' it changed.
        Select Case Me.EcranEnCours
            Case EtatEcran.ECRAN_ATELIER
                If tabcrtlAtelier.Visibility = Visibility.Visible Then

                    If tabRations.Equals(Me.tabcrtlAtelier.SelectedItem) Then
                        If Not IsNothing(ucListeCalculsAtelier.SelectedItem) Then
                            RecupererCalcul(ucListeCalculsAtelier.SelectedItem)
                            ChargerListeCalculs(True)
                        End If
                    End If
                End If
            Case EtatEcran.ECRAN_CALCUL
                RecupererCalcul(ucListeCalculs.SelectedItem)
                ChargerListeCalculs(False)
        End Select
    End Sub


#End Region

End Class
