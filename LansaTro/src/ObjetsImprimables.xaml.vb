' Edits, from both sides, the links between productions and buttons: on one tab a button is picked
' and its productions are ticked, and on the other a production is picked and its buttons are
' ticked. Pressing an OK button copies the picked item into a working object, loads the full list
' with the linked entries checked, and switches the page to modification mode through
' AfficherEcran. Each Source object keeps the links as loaded, while the EnCours object receives
' every tick or untick. ModificationApportee compares the two to show or hide the save button. A
' Navigating handler hooked at Loaded sends page navigation through the close logic, so changes
' can be saved, dropped or the navigation cancelled.
Imports LansaTro.Declarations.GestionInterfaces
Imports System.Windows
Imports System.Windows.Navigation

Partial Public Class ObjetsImprimables


#Region "Attributes"
    ''' <summary>
    ''' Current mode. AfficherEcran and BtnFermerClick branch on it, and the list loaders reset it
    ''' to consultation when loading fails.
    ''' </summary>
    Private EcranEnCours As EtatEcran
    ''' <summary>
    ''' Working copy for the buttons tab. Its ListeBoutons receives every tick and untick and is
    ''' compared with ProductionSource.ListeBoutons.
    ''' </summary>
    Private ProductionEnCours As Production
    ''' <summary>
    ''' Set to the item picked in cboProduction. After ChargerListeBouton, its ListeBoutons holds
    ''' the links as loaded.
    ''' </summary>
    Private ProductionSource As Production
    ''' <summary>
    ''' Same pair for the productions tab: BoutonEnCours.ListeProductions is edited, and
    ''' BoutonSource.ListeProductions keeps the loaded links.
    ''' </summary>
    Private BoutonEnCours As Bouton
    Private BoutonSource As Bouton
#End Region

#Region "Properties"
    ''' <summary>
    ''' Declared WithEvents, so assigning it at Loaded attaches NavigationServiceNavigating and
    ''' setting it to Nothing detaches it.
    ''' </summary>
    Private WithEvents navigation As NavigationService
#End Region

#Region "Constructeurs"
    ''' <summary>
    ''' Empty Production and Bouton objects are created first so that CopyFrom and
    ''' ModificationApportee have targets. The page then opens in consultation mode with both combo
    ''' boxes filled.
    ''' </summary>
    Sub New()

        ' Cet appel est requis par la conception.
        InitializeComponent()

        'Traduire
        TraduireForm(Me)

        Me.ucBandeauButtons.InitFermer()
        Me.ProductionEnCours = New Production
        Me.ProductionSource = New Production

        Me.BoutonEnCours = New Bouton()
        Me.BoutonSource = New Bouton()

        Me.EcranEnCours = EtatEcran.CONSULTATION_FICHE
        Me.AfficherEcran(EcranEnCours)

        Me.ChargerCboProduction()
        Me.ChargerCboBouton()
    End Sub
#End Region
#Region "Chargement Combobox"

    ''' <summary>
    ''' On failure the error is only logged and the combo stays empty, so btnOKProduction then does
    ''' nothing.
    ''' </summary>
    Private Sub ChargerCboProduction()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim LstProduction As List(Of Production) = ProductionViewModel.GetListeElements()
            Me.cboProduction.ItemsSource = LstProduction
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' Calls GetListeElementsUnique without an argument, while ChargerListeBouton passes False.
    ''' </summary>
    Private Sub ChargerCboBouton()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
        Dim LstBouton As List(Of Bouton) = BoutonViewModel.GetListeElementsUnique
        Me.cboBouton.ItemsSource = LstBouton
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Every button is shown; those whose code is among the linked codes are checked. Only
    ''' administrators get editable rows. It reads ProductionEnCours.Code_production, so it must run
    ''' after CopyFrom.
    ''' </summary>
    Private Sub ChargerListeBouton()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        'À partir d'un code_bouton, on récupère la liste des codes boutons associés dans la table Params_pourImpression
        'Puis pour chaque bouton de la liste associée, on construit un objet Bouton avec comme Liste de productions uniquement la Production en cours
        Try
            ' Both lists are replaced by new ones. Ticks then go to ProductionEnCours only, while
            ' ProductionSource keeps the loaded set; both start out holding the same Bouton
            ' objects.
            ProductionSource.ListeBoutons = New List(Of Bouton)
            ProductionEnCours.ListeBoutons = New List(Of Bouton)

            Dim listeGlbBtn As List(Of Bouton) = BoutonViewModel.GetListeElementsUnique(False)
            Dim listeIdBoutonsAssocies As List(Of Integer) = BoutonViewModel.GetListeCodesByProduction(ProductionEnCours.Code_production)

            ' Example: linked codes {2, 4} and buttons 1 to 5 give buttons 2 and 4 checked, and
            ' both lists hold those two with a count of 2 each.
            For Each codeBouton As Bouton In listeGlbBtn
                If listeIdBoutonsAssocies.Contains(codeBouton.Code_bouton) Then
                    codeBouton.Etat.EstSelectionne = True
                    ProductionEnCours.ListeBoutons.Add(codeBouton)
                    ProductionSource.ListeBoutons.Add(codeBouton)
                Else
                    codeBouton.Etat.EstSelectionne = False
                End If
                ' Rows with EstActive False are ignored by ListeBoutonClick and by the space-key
                ' handler, so non-administrators can only view the links.
                If Not ADMINISTRATEUR Then
                    codeBouton.Etat.EstActive = False
                Else
                    codeBouton.Etat.EstActive = True
                End If
            Next

            lvBouton.ItemsSource = listeGlbBtn
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            ' The caller's next AfficherEcran(EcranEnCours) then shows consultation mode instead
            ' of modification.
            Me.EcranEnCours = EtatEcran.CONSULTATION_FICHE
        End Try

    End Sub

    ''' <summary>
    ''' Mirror of ChargerListeBouton for BoutonEnCours. All productions are listed, the linked ones
    ''' are checked and added to both lists, and rows are editable for administrators or developers.
    ''' </summary>
    Private Sub ChargerListeProduction()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        'à partir du CodeBoutonEnCours : reques liste des productions associées et la lister dans le bas de la page
        Try
            BoutonSource.ListeProductions = New List(Of Production)
            BoutonEnCours.ListeProductions = New List(Of Production)

            Dim listeGlbProd As List(Of Production) = ProductionViewModel.GetListeElements
            Dim listeIdProdAssociees As List(Of Integer) = BoutonViewModel.GetListeCodesByBouton(BoutonEnCours.Code_bouton)

            For Each prodEnCours As Production In listeGlbProd
                If listeIdProdAssociees.Contains(prodEnCours.Code_production) Then
                    prodEnCours.Etat.EstSelectionne = True
                    BoutonEnCours.ListeProductions.Add(prodEnCours)
                    BoutonSource.ListeProductions.Add(prodEnCours)
                Else
                    prodEnCours.Etat.EstSelectionne = False
                End If
                If Not ADMINISTRATEUR And Not DEVELOPPEUR Then
                    prodEnCours.Etat.EstActive = False
                Else
                    prodEnCours.Etat.EstActive = True
                End If
            Next

            ' ToList gives the ListView a new list object rather than the one returned by
            ' GetListeElements.
            lvProduction.ItemsSource = listeGlbProd.ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Me.EcranEnCours = EtatEcran.CONSULTATION_FICHE
        End Try
    End Sub

    ''' <summary>
    ''' Sends every row of the open tab's ListView, each carrying its EstSelectionne state, for the
    ''' code being edited. It returns True on every path shown.
    ''' </summary>
    Private Function EnregistrerModifications() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If tabProduction.IsSelected Then
            BoutonViewModel.SauvegarderProductions(Me.BoutonEnCours.Code_bouton, lvProduction.ItemsSource)

        Else
            BoutonViewModel.SauvegarderBoutons(ProductionEnCours.Code_production, lvBouton.ItemsSource)

        End If

        Me.ucBandeauButtons.CacherBtnEnregistrer()

        Return True
    End Function

    ''' <summary>
    ''' Compares by codes only. A change is reported when one list is Nothing and the other is not,
    ''' when the counts differ, or when a source code is missing from the working list. Example:
    ''' source {3, 5} and working {5, 7} have equal counts, but 3 is not found, so the result is
    ''' True.
    ''' </summary>
    Private Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim estDifferent As Boolean

        If Me.tabProduction.IsSelected Then 'possibilité d'avoir BoutonFicheEnCours.code_bouton = Nothing si aucun bouton sélectionné
            If Not IsNothing(BoutonSource.ListeProductions) Then
                If IsNothing(BoutonEnCours.ListeProductions) Then
                    'on enlève tous les boutons
                    Return True
                End If
                If BoutonEnCours.ListeProductions.Count <> BoutonSource.ListeProductions.Count Then Return True
                For i As Integer = 0 To BoutonEnCours.ListeProductions.Count - 1
                    estDifferent = True
                    For j = 0 To BoutonSource.ListeProductions.Count - 1
                        ' The counts are equal here, so finding each source code in the working
                        ' list proves the two sets are the same, provided no code appears twice.
                        If BoutonSource.ListeProductions.Item(i).Code_production = BoutonEnCours.ListeProductions.Item(j).Code_production Then
                            estDifferent = False
                            Exit For
                        End If
                    Next
                    If estDifferent Then Return True
                Next
            Else
                If Not IsNothing(BoutonEnCours.ListeProductions) Then
                    'on ajoute au moins un bouton
                    Return True
                End If
            End If
            'Else possibilité d'avoir ProductionEnCours = Nothing si aucune production sélectionnée
            'à priori la valeur de ProductionSource ne sera pas Nothing puisqu'une production a été sélectionnée pour la modifier
        Else
            If Not IsNothing(ProductionSource.ListeBoutons) Then
                If IsNothing(ProductionEnCours.ListeBoutons) Then
                    'on enlève tous les boutons
                    Return True
                End If
                If ProductionEnCours.ListeBoutons.Count <> ProductionSource.ListeBoutons.Count Then Return True
                For i As Integer = 0 To ProductionSource.ListeBoutons.Count - 1
                    estDifferent = True
                    For j = 0 To ProductionSource.ListeBoutons.Count - 1
                        If ProductionSource.ListeBoutons.Item(i).Code_bouton = ProductionEnCours.ListeBoutons.Item(j).Code_bouton Then
                            estDifferent = False
                            Exit For
                        End If
                    Next
                    If estDifferent Then Return True
                Next
            Else
                If Not IsNothing(ProductionEnCours.ListeBoutons) Then
                    'on ajoute au moins un bouton
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Check-box handler for a row; the row item is reached through sender.DataContext.
    ''' </summary>
    Private Sub ChkProductionClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Me.ListeProductionClick(sender)
    End Sub
    Private Sub ChkBoutonClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Me.ListeBoutonClick(sender)
    End Sub

    ''' <summary>
    ''' Applies a tick or untick on a production row to BoutonEnCours.ListeProductions, then
    ''' refreshes the save button. Without a sender (space key), the selected row is used and its
    ''' EstSelectionne is inverted here. With a sender, the row's EstSelectionne is read as it
    ''' stands.
    ''' </summary>
    Private Sub ListeProductionClick(Optional ByVal sender As Object = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim data As System.Collections.IEnumerable = Me.lvProduction.ItemsSource
        If IsNothing(data) Then
            Return
        End If
        'Récupérer l'indice du data sur lequel on a cliqué
        'Récupération de son code Boutons
        'Coche du bouton qui est doit être affichée dans la listeBoutons de production

        Dim codeProd As Integer
        If IsNothing(sender) Then
            codeProd = Me.lvProduction.SelectedItem.Code_production
            'Forcer inversion de Selected
            Me.lvProduction.SelectedItem.Etat.EstSelectionne = Not Me.lvProduction.SelectedItem.Etat.EstSelectionne
        Else
            codeProd = sender.DataContext.Code_production
        End If

        ' Rows are Object here, so Code_production and Etat are resolved at run time. Only the
        ' active row with the clicked code is applied: a checked row is added and an unchecked one
        ' removed.
        For Each prod In data

            If prod.Code_production = codeProd And prod.Etat.EstActive Then
                If prod.Etat.EstSelectionne Then
                    BoutonEnCours.ListeProductions.Add(prod)
                Else
                    BoutonEnCours.ListeProductions.Remove(prod)
                End If
            End If
        Next

        'Vérifier si on revient à la liste initiale (si on a créé une erreur ou tout remis comme au départ => plus de modif)
        Me.lvProduction.ItemsSource = data
        ' Example: source links {3, 5}. Unticking 5 leaves a count of 1 and shows the save button;
        ' ticking it again restores {3, 5} and hides the button.
        If ModificationApportee() Then
            Me.ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            Me.ucBandeauButtons.CacherBtnEnregistrer()
        End If

    End Sub

    ''' <summary>
    ''' Counterpart of ListeProductionClick for the buttons tab; it edits
    ''' ProductionEnCours.ListeBoutons.
    ''' </summary>
    Private Sub ListeBoutonClick(Optional ByVal sender As Object = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim data As System.Collections.IEnumerable = Me.lvBouton.ItemsSource
        If IsNothing(data) Then
            Return
        End If

        Dim codeBtn As Integer
        If IsNothing(sender) Then
            codeBtn = Me.lvBouton.SelectedItem.Code_Bouton
            'Forcer inversion de Selected
            Me.lvBouton.SelectedItem.Etat.EstSelectionne = Not Me.lvBouton.SelectedItem.Etat.EstSelectionne
        Else
            codeBtn = sender.DataContext.Code_Bouton
        End If

        For Each btn In data
            If btn.Code_Bouton = codeBtn And btn.Etat.EstActive Then
                If btn.Etat.EstSelectionne Then
                    ProductionEnCours.ListeBoutons.Add(btn)
                Else
                    ProductionEnCours.ListeBoutons.Remove(btn)
                End If
            End If
        Next

        'Vérifier si on revient à la liste initiale (si on a créé une erreur ou tout remis comme au départ => plus de modif)
        Me.lvBouton.ItemsSource = data

        If ModificationApportee() Then
            Me.ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            Me.ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub
#Region "Gestion Événements"

    ''' <summary>
    ''' Consultation mode collapses both lists, so after saving the user must press OK again to
    ''' reload one.
    ''' </summary>
    Private Sub btnEnregistrerClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        EnregistrerModifications()
        Me.EcranEnCours = EtatEcran.CONSULTATION_FICHE
        Me.AfficherEcran(Me.EcranEnCours)
    End Sub

    ''' <summary>
    ''' Decides whether the page may be left; NavigationServiceNavigating also calls it with the
    ''' page as sender. With changes in modification mode it asks Yes/No/Cancel. Cancel returns
    ''' False, Yes saves and No clears DataContext. Every case except Cancel goes back to
    ''' consultation and returns True.
    ''' </summary>
    Private Function BtnFermerClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) As Boolean Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Select Case EcranEnCours
            Case EtatEcran.CONSULTATION_FICHE
                ' The Navigate below raises Navigating, whose handler calls back here with the
                ' page as sender. That call takes the Return True branch, so the navigation goes
                ' through without asking again.
                If sender.Equals(Me.ucBandeauButtons.btnFermer) Then
                    NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
                Else
                    Return True
                End If
            Case EtatEcran.MODIFICATION
                If Me.ModificationApportee() Then
                    ' The MessageBoxResult is held in an Integer and compared back against the
                    ' enum values.
                    Dim result As Integer = MessageBox.Show(TraitementChaines.Traduire("Voulez-vous enregistrer les modifications apportées  ?", False, False, ""), NOM_APPLI_AFFICHAGE, MessageBoxButton.YesNoCancel)
                    If result = MessageBoxResult.Yes Then
                        If Me.EnregistrerModifications() = False Then
                            Return False
                            'Else sortir de l'écran et passer dans l'Ecran Consultation Fiche
                        End If
                    ElseIf result = MessageBoxResult.Cancel Then
                        Return False
                    Else
                        'Sortir sans rien faire
                        Me.DataContext = Nothing
                    End If
                End If
                'sortir de l'écran et passer dans l'écran consultation fiche
                Me.EcranEnCours = EtatEcran.CONSULTATION_FICHE
                Me.AfficherEcran(Me.EcranEnCours)
                Return True
        End Select
        Return True
    End Function

    ''' <summary>
    ''' The mode is set to MODIFICATION before loading so that a failed load can reset it.
    ''' AfficherEcran runs last so it sees the final mode.
    ''' </summary>
    Private Sub BtnOkProductionClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnOKProduction.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If Not IsNothing(Me.cboProduction.SelectedItem) Then
            ProductionSource = Me.cboProduction.SelectedItem
            ProductionEnCours.CopyFrom(ProductionSource)
            EcranEnCours = EtatEcran.MODIFICATION
            ChargerListeBouton()
            Me.AfficherEcran(EcranEnCours)
        End If
    End Sub

    ''' <summary>
    ''' Same sequence for the productions tab, driven by the button picked in cboBouton.
    ''' </summary>
    Private Sub BtnOkBoutonClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnOKBouton.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If Not IsNothing(Me.cboBouton.SelectedItem) Then
            Me.BoutonSource = Me.cboBouton.SelectedItem
            Me.BoutonEnCours.CopyFrom(BoutonSource)
            EcranEnCours = EtatEcran.MODIFICATION
            ChargerListeProduction()
            Me.AfficherEcran(EcranEnCours)
        End If
    End Sub

    ''' <summary>
    ''' Consultation collapses both lists, hides the save button and re-enables both tabs and choice
    ''' grids. Modification disables the other tab together with one choice grid, and shows the open
    ''' tab's list.
    ''' </summary>
    Private Sub AfficherEcran(ByVal newEcran As EtatEcran)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Me.EcranEnCours = newEcran
        Select Case Me.EcranEnCours
            Case EtatEcran.CONSULTATION_FICHE
                Me.ucBandeauButtons.CacherBtnEnregistrer()
                Me.ucBandeauButtons.btnFermer.Visibility = System.Windows.Visibility.Visible
                Me.lvBouton.Visibility = Visibility.Collapsed
                Me.lvProduction.Visibility = Visibility.Collapsed

                Me.grdChoixBouton.IsEnabled = True
                Me.grdChoixProduction.IsEnabled = True
                Me.tabBoutons.IsEnabled = True
                Me.tabProduction.IsEnabled = True
            Case EtatEcran.MODIFICATION
                If tabProduction.IsSelected Then
                    Me.grdChoixBouton.IsEnabled = False
                    Me.tabBoutons.IsEnabled = False
                    Me.lvProduction.Visibility = Visibility.Visible
                Else
                    Me.grdChoixProduction.IsEnabled = False
                    Me.tabProduction.IsEnabled = False
                    Me.lvBouton.Visibility = Visibility.Visible
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Space on an active selected row toggles it through ListeBoutonClick without a sender, which
    ''' then inverts EstSelectionne itself.
    ''' </summary>
    Private Sub LvBoutonKeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles lvBouton.KeyUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If e.Key = System.Windows.Input.Key.Space And Not IsNothing(Me.lvBouton.SelectedItem) Then
            If Me.lvBouton.SelectedItem.Etat.EstActive Then
                ListeBoutonClick()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Production-side counterpart of LvBoutonKeyUp.
    ''' </summary>
    Private Sub LvProductionKeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles lvProduction.KeyUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If e.Key = System.Windows.Input.Key.Space And Not IsNothing(Me.lvProduction.SelectedItem) Then
            If Me.lvProduction.SelectedItem.Etat.EstActive Then
                ListeProductionClick()
            End If
        End If
    End Sub

#End Region

#Region "Gestion Navigation"

    ''' <summary>
    ''' S'abonner au NavigationService, pour tester de pouvoir fermer la page en cours avant de la quitter
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub NavigationServiceNavigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles navigation.Navigating
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' False means the user chose Cancel, so the navigation is stopped and the page stays in
        ' modification mode. Otherwise the handler is detached by clearing the WithEvents field,
        ' so this page does not check a later navigation again.
        If Not Me.BtnFermerClick(Me, New System.Windows.RoutedEventArgs) Then
            e.Cancel = True
        Else
            Me.navigation = Nothing
        End If
    End Sub

    Private Sub ParamAtelierLoaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Read at Loaded, once the page is hosted by a navigator. Assigning it to the WithEvents
        ' field attaches the Navigating handler.
        Me.navigation = NavigationService
    End Sub
#End Region

End Class
