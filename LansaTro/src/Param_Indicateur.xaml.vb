' Lets a user browse, view, add, edit and delete indicators, and set for each one which
' production, phase and race combinations it applies to, with their min/max values and X/Y
' positions. EcranEnCours, set through AfficherEcran, decides which grid is shown and which branch
' the save and close logic takes; the button band events move the page between states. Edits go
' into working copies (IndicateurEnCours and ProdValeursEnCours) of originals (IndicateurSource
' and ProdValeursSource), so ModificationApportee can compare them to show or hide the save
' button. Saving validates, copies the working values into the originals and persists them through
' the repositories and db.SubmitChanges; on an exception, pending changes are discarded.
' Navigation away from the page runs through BtnFermerClick so unsaved edits are prompted for.
Imports System.Windows.Controls.Primitives
Imports System.Windows.Navigation
Imports System.Windows.Ink
Imports LansaTro.Declarations.GestionInterfaces

Partial Public Class Param_Indicateur
    Inherits Page

    ''' <summary>
    ''' Written only by AfficherEcran and by EnregistrerModifications after a successful add; it
    ''' drives the title, the visible grid and the branches of BtnFermerClick and
    ''' EnregistrerModifications.
    ''' </summary>
    Private EcranEnCours As EtatEcran               'Etat de l'écran courant
    ''' <summary>
    ''' Working copy bound as DataContext; form edits land here and reach IndicateurSource only when
    ''' saving.
    ''' </summary>
    Private IndicateurEnCours As Indicateur         'indicateur en cours de manipulation
    ''' <summary>
    ''' Original indicator: the selected list item when viewing or editing, or a new empty
    ''' Indicateur when adding. ModificationApportee compares it with IndicateurEnCours, and it is
    ''' the object handed to the repository on insert.
    ''' </summary>
    Private IndicateurSource As Indicateur          'Indicateur de base
    ''' <summary>
    ''' Name-ordered query bound to cboIllustration.
    ''' </summary>
    Private ListeIllustration As IOrderedQueryable(Of Illustration)

    'Listes de valeurs atelier
    Private AtelValeursEnCours As List(Of IndicateurAtelier)
    ''' <summary>
    ''' Compared pairwise by index in ModificationApportee, so the working and source lists must
    ''' keep the same length and order.
    ''' </summary>
    Private AtelValeursSource As List(Of IndicateurAtelier)

    'Listes de valeurs production
    Private ProdValeursEnCours As List(Of IndicateurProduction)
    ''' <summary>
    ''' Source rows are built by ChargerListeValeursProdIndic; working rows are per-index copies
    ''' bound to dgProduction. ModificationApportee and SauvegarderProduction both rely on index i
    ''' meaning the same row in both lists.
    ''' </summary>
    Private ProdValeursSource As List(Of IndicateurProduction)

    ''' <summary>
    ''' Declared WithEvents so NavigationServiceNavigating can intercept navigation; it is captured
    ''' in the Loaded handler once the page is hosted.
    ''' </summary>
    Private WithEvents navigation As NavigationService

#Region "Init écran"
    ''' <summary>
    ''' Constructeur
    ''' </summary>
    Public Sub New()

        InitializeComponent()
        ' Runs after InitializeComponent so the named controls exist when their texts are
        ' translated.
        GestionApplication.TraduireForm(Me)
        ucBandeauButtons.InitParametrage()
        ' The working indicator and the four value lists are allocated before any change handler
        ' can run, because those handlers call ModificationApportee, which reads the lists' Count.
        IndicateurEnCours = New Indicateur
        AtelValeursEnCours = New List(Of IndicateurAtelier)
        AtelValeursSource = New List(Of IndicateurAtelier)
        ProdValeursEnCours = New List(Of IndicateurProduction)
        ProdValeursSource = New List(Of IndicateurProduction)
        ' The page starts in list mode; AfficherEcran already refreshes the buttons, so the next
        ' call refreshes them a second time.
        AfficherEcran(EtatEcran.CONSULTATION_LISTE)
        MiseAJourAffichageBoutonAction()
        ChargerListeElement()
        ChargerListeIllustration()
        ' When the Icownic flag of ApplicationJalveLio is set, the illustration area is hidden.
        If GestionInterfaces.ApplicationJalveLio.Icownic Then grdIllustration.Visibility = Windows.Visibility.Collapsed

    End Sub

    ''' <summary>
    ''' charge la liste des éléments à paramétrer
    ''' </summary>
    Private Sub ChargerListeElement()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' If loading throws, the error is logged and the list keeps its previous ItemsSource.
            Dim listetoup = IndicateurRepository.GetListeElements
            lvIndicateurs.ItemsSource = listetoup

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

#End Region

#Region "Manipulation base"
    ''' <summary>
    ''' ajout de l'élément en base
    ''' </summary>
    ''' <returns>boolean de réusite</returns>
    Private Function AjouterIndicateur() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' ValiderProduction runs only if the indicator's own fields pass Valider for the current
        ' screen state.
        If IndicateurEnCours.Valider(EcranEnCours) AndAlso ValiderProduction() Then
            ' The code is assigned before the copy, so IndicateurSource carries it into the insert
            ' and SauvegarderProduction uses the same IndicateurEnCours.Code_indicateur for the
            ' production rows.
            IndicateurEnCours.SetCodeIndicateur()
            ' IndicateurSource is the fresh Indicateur created by BtnAjouterClick; it goes to the
            ' repository, while the working copy stays bound to the form.
            IndicateurSource.CopyFrom(IndicateurEnCours)
            Try
                ' If the repository reports failure, production rows are not saved and the method
                ' returns False; an exception discards pending inserts and deletes.
                If IndicateurRepository.AjouterElement(IndicateurSource) Then
                    Return SauvegarderProduction()
                End If
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                GestionBase.DiscardInsertsAndDeletes()
            End Try
        End If
        Return False
    End Function

    ''' <summary>
    ''' Validation de la présence d'une position X & Y
    ''' </summary>
    Private Function ValiderProduction() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' Only active rows are checked, so inactive rows may leave X and Y empty. Example: an
            ' active row with X filled and Y Nothing shows the message and stops the save.
            For Each prodInd As IndicateurProduction In dgProduction.ItemsSource
                If prodInd.EstActive Then
                    If IsNothing(prodInd.X) Or IsNothing(prodInd.Y) Then
                        MsgBox(Traduire("Vous devez saisir position X et position Y !"))
                        Return False
                    End If
                End If
            Next
        Catch ex As Exception
            ' Any exception while scanning the grid is logged, pending inserts and deletes are
            ' dropped, and validation fails.
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Modification de l'élément en base
    ''' </summary>
    ''' <returns>booleen de réusite</returns>
    Private Function ModifierIndicateur() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            If IndicateurEnCours.Valider(EcranEnCours) AndAlso ValiderProduction() Then
                ' Only administrators write the indicator itself, with Statut forced to 2 before
                ' the copy; non-administrators still reach the production save below.
                If ADMINISTRATEUR Then
                    IndicateurEnCours.Statut = 2
                    IndicateurSource.CopyFrom(IndicateurEnCours)
                    ' Persists the tracked IndicateurSource entity after it receives the working
                    ' values.
                    db.SubmitChanges()
                End If
                Return SauvegarderProduction()
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            ' Only pending updates are discarded here, unlike the add and delete paths, which
            ' discard inserts and deletes.
            GestionBase.DiscardUpdates()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' suppression de l'élément et de ces liens atelier/indicateur
    ''' </summary>
    Private Sub SupprimerIndicateur()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim IndicateurUtilise As String = ""
        Dim ProductionUtilise As String = ""
        Try
            ' Each selected indicator is judged on its own: one with no atelier link and no
            ' production link is queued for deletion, and the others are collected by name for the
            ' message.
            For Each ind As Indicateur In lvIndicateurs.SelectedItems
                IndicateurEnCours.CopyFrom(ind)
                ' The atelier check comes first; the production list is only consulted when no
                ' atelier uses the indicator.
                If Not IndicateurProductionRepository.IsIndicateurAtelierUtilise(IndicateurEnCours.Code_indicateur) Then
                    ' The full list of production links is loaded again for each selected
                    ' indicator and searched for a matching code.
                    If Not IndicateurProductionRepository.GetListeElements().Any(Function(p) p.Code_indicateur = IndicateurEnCours.Code_indicateur) Then
                        IndicateurRepository.SupprimerElement(ind)
                    Else
                        ProductionUtilise &= ind.Nom & vbNewLine
                    End If
                Else : IndicateurUtilise &= ind.Nom & vbNewLine
                End If
            Next ind
            ' When both kinds of refusal exist, the production message replaces the atelier one
            ' and lists both sets of names. Example: A blocked by an atelier and B by a production
            ' gives "B", then "A", under the production wording.
            If IndicateurUtilise <> "" Or ProductionUtilise <> "" Then
                Dim msg As String = ""
                'si un indicateur atelier existe
                If IndicateurUtilise <> "" Then
                    msg = Traduire("Impossible de supprimer indicateurs : ") & vbNewLine & IndicateurUtilise _
                    & vbNewLine & Traduire("un atelier au moins en fait partie !") & vbNewLine
                End If
                'si un indicateur production existe
                If ProductionUtilise <> "" Then
                    msg = Traduire("Impossible de supprimer indicateurs : ") & vbNewLine & ProductionUtilise & IndicateurUtilise _
                    & vbNewLine & Traduire("une production au moins en fait partie !") & vbNewLine
                End If
                MsgBox(msg)
            End If
            ' Deletions queued by SupprimerElement are submitted even when some indicators were
            ' refused, so the allowed ones are still removed.
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub
    'cette fonction charge la liste déroulante des illustrations
    Sub ChargerListeIllustration()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim query As IOrderedQueryable(Of Illustration)

        Try
            ' The combo box is unbound before the new query is assigned.
            cboIllustration.ItemsSource = Nothing
            ' LINQ queries run deferred, so the illustrations are read when the combo box
            ' enumerates its ItemsSource.
            query = From ill In db.Illustration Select ill Order By ill.Nom
            ListeIllustration = query
            cboIllustration.ItemsSource = ListeIllustration
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    Private Function EnregistrerModifications() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Only MODIFICATION and AJOUT save anything; in any other state the list is reloaded and
        ' True is returned.
        Select Case EcranEnCours
            Case EtatEcran.MODIFICATION
                If ModifierIndicateur() Then
                    ucBandeauButtons.CacherBtnEnregistrer()
                Else : Return False
                End If

            Case EtatEcran.AJOUT
                If AjouterIndicateur() Then
                    ' After a successful insert the state becomes MODIFICATION, so a second save
                    ' updates instead of inserting again.
                    EcranEnCours = EtatEcran.MODIFICATION
                    ucBandeauButtons.CacherBtnEnregistrer()
                Else : Return False
                End If

        End Select
        ' The list is reloaded so a new or renamed indicator appears in it.
        ChargerListeElement()
        Return True

    End Function
    ''' <summary>
    ''' sauvegarde la liste de valeur prod selectionnée
    ''' </summary>
    Private Function SauvegarderProduction() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' The grid's ItemsSource (ProdValeursEnCours) is passed whole, inactive rows included,
            ' with the indicator code as it stands after SetCodeIndicateur. A failed save is
            ' reported by the repository and returns False.
            If Not IndicateurProductionRepository.SauvegarderProduction(dgProduction.ItemsSource, IndicateurEnCours.Code_indicateur) Then Return False
            ' After a successful save, each working row is copied back into the source row at the
            ' same index, so ModificationApportee then finds no difference; this needs both lists
            ' to be the same length.
            For i = 0 To ProdValeursEnCours.Count - 1

                ProdValeursSource(i).CopyFrom(ProdValeursEnCours(i))

            Next
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            ' On an exception, pending inserts and deletes are discarded and False is returned.
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
        Return True
    End Function

#End Region

#Region "boutons bandeau"
    ''' <summary>
    ''' Changement de sélection de valeurs dans l'IHM
    ''' </summary>
    Private Sub LvIndicateurSelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lvIndicateurs.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' The available buttons depend on the selected index, so they are refreshed on every
        ' selection change.
        MiseAJourAffichageBoutonAction()
    End Sub

    ''' <summary>
    ''' event click du bouton enregistrer (bandeau)
    ''' </summary>
    Private Sub BtnEnregistrerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' After a successful save the state is MODIFICATION, so the close logic runs: with nothing
        ' left unsaved it returns to the list view; otherwise it prompts.
        If EnregistrerModifications() Then
            BtnFermerClick(ucBandeauButtons, New RoutedEventArgs)
        End If

    End Sub


    ''' <summary>
    ''' event click sur le bouton Fiche (bandeau)
    ''' </summary>
    Private Sub BtnAfficherFicheClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnAfficherFicheClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        AfficherEcran(EtatEcran.CONSULTATION_FICHE)
        ' This is the read-only sheet, so input controls are disabled and the required-field
        ' asterisks are hidden below.
        ActiverSaisie(False)
        MiseAJourAffichageBoutonAction()
        ' The list item itself becomes the source; the form is bound to a copy, so nothing typed
        ' reaches the list object directly.
        IndicateurSource = CType(lvIndicateurs.SelectedItem, Indicateur)
        IndicateurEnCours.CopyFrom(IndicateurSource)
        DataContext = IndicateurEnCours
        dgProduction.Visibility = Windows.Visibility.Visible
        lblasterisqueNom.Visibility = Windows.Visibility.Collapsed
        lblasterisqueIllustration.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' event click sur le bouton fermer (bandeau)
    ''' </summary>
    Private Function BtnFermerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) As Boolean Handles ucBandeauButtons.BtnFermerClick
        ' Returns whether the current state may be left; False makes NavigationServiceNavigating
        ' cancel the navigation.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Select Case EcranEnCours
            Case EtatEcran.CONSULTATION_FICHE
                AfficherEcran(EtatEcran.CONSULTATION_LISTE)
                MiseAJourAffichageBoutonAction()
                Return True
            Case EtatEcran.CONSULTATION_LISTE
                ' In list mode only the band's own Fermer button navigates to the empty page. That
                ' navigation re-enters here from NavigationServiceNavigating with Me as sender and
                ' gets True, which lets it proceed.
                If sender.Equals(ucBandeauButtons.btnFermer) Then
                    NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
                Else : Return True
                End If

            Case EtatEcran.MODIFICATION, EtatEcran.AJOUT
                ' Yes saves and, on success, falls through to the list view; Cancel keeps the user
                ' on the form; No drops the edits and clears the form binding.
                If ModificationApportee() Then
                    Select Case MsgBox(Traduire("Voulez-vous enregistrer les modifications apportées  ?"), MsgBoxStyle.YesNoCancel)
                        Case MsgBoxResult.Yes
                            If EnregistrerModifications() = False Then
                                Return False
                            End If
                        Case MsgBoxResult.Cancel
                            Return False
                        Case Else
                            AfficherEcran(EtatEcran.CONSULTATION_LISTE)
                            DataContext = Nothing
                            Return True
                    End Select
                End If
                ' Reached when nothing changed or after a successful save.
                AfficherEcran(EtatEcran.CONSULTATION_LISTE)
                Return True

        End Select
        Return True

    End Function
    ''' <summary>
    ''' event click sur le bouton supprimer (bandeau)
    ''' </summary>
    Private Sub BtnSupprimerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnSupprimerClick

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim msg As String
        Dim resultat As Integer
        ' The single selected item supplies the name for the one-element message; with several
        ' selected, every name is appended. Example: selecting A and B gives the question followed
        ' by "A" and "B" on separate lines.
        IndicateurSource = CType(lvIndicateurs.SelectedItem, Indicateur)
        If lvIndicateurs.SelectedItems.Count = 1 Then
            msg = Traduire("Voulez-vous supprimer l'élément sélectionné ?") & vbNewLine & vbNewLine & IndicateurSource.Nom
        Else
            msg = Traduire("Voulez-vous supprimer les éléments sélectionnés ?") & vbNewLine & vbNewLine
            msg = lvIndicateurs.SelectedItems.Cast(Of Indicateur).Aggregate(msg, Function(current, item) current & (item.Nom & vbNewLine))
        End If
        resultat = MsgBox(msg, MsgBoxStyle.YesNo)

        If resultat = MsgBoxResult.Yes Then
            ' After deletion the list is reloaded and the form unbound, so a deleted indicator is
            ' no longer displayed.
            SupprimerIndicateur()
            If EcranEnCours = EtatEcran.MODIFICATION Then AfficherEcran(EtatEcran.CONSULTATION_LISTE)
            ChargerListeElement()
            DataContext = Nothing
        End If
    End Sub

    ''' <summary>
    ''' event click sur le bouton modifier (bandeau)
    ''' </summary>
    Private Sub BtnModifierClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnModifierClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' The wait cursor is reset to the arrow at the end of the method.
        Mouse.OverrideCursor = Cursors.Wait
        ' A new working object receives a copy of the selected item before it is bound to the
        ' form.
        IndicateurEnCours = New Indicateur
        IndicateurSource = CType(lvIndicateurs.SelectedItem, Indicateur)
        IndicateurEnCours.CopyFrom(IndicateurSource)
        DataContext = IndicateurEnCours
        dgProduction.Visibility = Windows.Visibility.Visible
        ' Must run after IndicateurEnCours holds the selected indicator's code, because existing
        ' links are matched on that code and the AfficheParPhase and AfficheParRace flags are set
        ' on this object.
        ChargerListeValeursProdIndic()
        AfficherEcran(EtatEcran.MODIFICATION)
        ActiverSaisie(True)
        txtNom.Focus()
        lblasterisqueNom.Visibility = Windows.Visibility.Visible
        lblasterisqueIllustration.Visibility = Windows.Visibility.Visible
        Mouse.OverrideCursor = Cursors.Arrow
    End Sub
    ''' <summary>
    ''' event click sur le bouton Ajouter (bandeau)
    ''' </summary>
    Private Sub BtnAjouterClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Both objects are new, so ModificationApportee compares two empty indicators until the
        ' user types something.
        IndicateurEnCours = New Indicateur
        IndicateurSource = New Indicateur
        DataContext = IndicateurEnCours
        ' Builds one row per production, phase and race; rows become active only where an existing
        ' link matches the new object's code.
        ChargerListeValeursProdIndic()
        dgProduction.Visibility = Windows.Visibility.Visible
        AfficherEcran(EtatEcran.AJOUT)
        ActiverSaisie(True)
        txtNom.Focus()
        MiseAJourAffichageBoutonAction()
        lblasterisqueNom.Visibility = Windows.Visibility.Visible
        lblasterisqueIllustration.Visibility = Windows.Visibility.Visible
    End Sub

#End Region

    ''' <summary>
    ''' evenement click sur la checkbox de selection totale
    ''' </summary>
    Private Sub ClickCheckedAll(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' The grid is expected to hold a List(Of IndicateurProduction); if it holds nothing, the
        ' click does nothing.
        Dim listeprod = CType(dgProduction.ItemsSource, List(Of IndicateurProduction))
        ' IsChecked is read late-bound from the sender.
        Dim bool As Boolean = CBool(sender.IsChecked)
        If IsNothing(listeprod) Then Exit Sub
        For Each Iprod As IndicateurProduction In listeprod
            Iprod.EstActive = bool
        Next
        ' The working list is rebuilt as copies of the updated rows in the same order, so index
        ' alignment with ProdValeursSource holds, and rebinding through Nothing makes the grid
        ' redraw every checkbox.
        ProdValeursEnCours = Nothing
        ProdValeursEnCours = New List(Of IndicateurProduction)
        For i = 0 To listeprod.Count - 1
            Dim prod As New IndicateurProduction
            prod.CopyFrom(listeprod(i))
            ProdValeursEnCours.Add(prod)
        Next
        dgProduction.ItemsSource = Nothing
        dgProduction.ItemsSource = ProdValeursEnCours
        ' After a select-all, the save button reflects whether any row now differs from its
        ' source.
        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else : ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub
    ''' <summary>
    ''' evenement click sur la checkbox de la production
    ''' </summary>
    Private Sub ClickChkProduction(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim bool As Boolean = CBool(sender.IsChecked)
        ' The save button state is computed before the row's EstActive is assigned from the
        ' checkbox below.
        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else : ucBandeauButtons.CacherBtnEnregistrer()
        End If
        If bool Then
            ' The checkbox's DataContext is its grid row, so this sets EstActive on that row
            ' directly.
            CType(CType(sender, FrameworkElement).DataContext, IndicateurProduction).EstActive = True
        Else
            CType(CType(sender, FrameworkElement).DataContext, IndicateurProduction).EstActive = False
        End If
    End Sub
    ''' <summary>
    ''' teste si une modification a été apportée dans l'ihm
    ''' </summary>
    Private Sub TxtNomTextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtNom.TextChanged, txtNbMax.TextChanged

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else : ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    ''' <summary>
    ''' teste si une modification a été apportée via le controle combobox dans l'ihm
    ''' </summary>
    Private Sub CboSelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles cboIllustration.SelectionChanged


        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else : ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub
    ''' <summary>
    ''' verifie si une modification a été apportée dans l'ihm
    ''' </summary>
    Private Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Indicator fields are compared first, then each working row against the source row at the
        ' same index; the first difference returns True. Example: with three production rows where
        ' only the second changed EstActive, True is returned at i = 1.
        If Not IndicateurEnCours.EstEgal(IndicateurSource) Then
            Return True
        Else
            If AtelValeursEnCours.Count <> 0 Then
                For i = 0 To AtelValeursEnCours.Count - 1
                    If Not AtelValeursEnCours(i).EstEgal(AtelValeursSource(i)) Then
                        Return True
                    End If
                Next

            End If
            If ProdValeursEnCours.Count <> 0 Then
                For i = 0 To ProdValeursEnCours.Count - 1
                    If Not ProdValeursEnCours(i).EstEgal(ProdValeursSource(i)) Then
                        Return True
                    End If
                Next

            End If
            Return False
        End If

    End Function

    ''' <summary>
    ''' Mise à jour de l'affichage des boutons
    ''' </summary>
    Private Sub MiseAJourAffichageBoutonAction()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Passes the state, the selected index (-1 when nothing is selected) and the MONDIAL
        ' location to the button band.
        ucBandeauButtons.MiseAJourAffichageBoutonAction(EcranEnCours, lvIndicateurs.SelectedIndex,
                                                                Declarations.Location.MONDIAL)
    End Sub


#Region "Gestion graphique"

    ''' <summary>
    ''' Affichage de l'écran correspondant de l'état passé en paramètre
    ''' </summary>
    ''' <param name="newEcran">nouvel état de l'écran</param>
    Private Sub AfficherEcran(ByVal newEcran As EtatEcran)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' The state is stored first so the button refresh at the end sees the new state.
        EcranEnCours = newEcran
        Select Case EcranEnCours
            Case EtatEcran.CONSULTATION_LISTE
                txtbTitre.Text = Traduire("Gestion des indicateurs")
                grdListe.Visibility = Windows.Visibility.Visible
                grdFiche.Visibility = Windows.Visibility.Collapsed

            ' The sheet, edit and add states share the detail grid and differ only by their title.
            Case EtatEcran.CONSULTATION_FICHE
                txtbTitre.Text = Traduire("Fiche indicateur")
                grdListe.Visibility = Windows.Visibility.Collapsed
                grdFiche.Visibility = Windows.Visibility.Visible
            Case EtatEcran.MODIFICATION
                txtbTitre.Text = Traduire("Modification indicateur")
                grdListe.Visibility = Windows.Visibility.Collapsed
                grdFiche.Visibility = Windows.Visibility.Visible
            Case EtatEcran.AJOUT
                txtbTitre.Text = Traduire("Ajout indicateur")
                grdListe.Visibility = Windows.Visibility.Collapsed
                grdFiche.Visibility = Windows.Visibility.Visible
        End Select
        MiseAJourAffichageBoutonAction()
    End Sub
    ''' <summary>
    ''' event changement de cellule programactique/direct
    ''' </summary>
    Private Sub DgProductionCurrentCellChanged(sender As Object, e As EventArgs) Handles dgProduction.CurrentCellChanged


        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Moving between grid cells is where grid edits are re-checked against the source rows.
        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else : ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    Private Sub LvIndicateursMouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lvIndicateurs.MouseDoubleClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Administrators open the edit form; other users open the read-only sheet.
        If IsNothing(lvIndicateurs.SelectedItem) Then Exit Sub
        Mouse.OverrideCursor = Cursors.Wait
        If ADMINISTRATEUR Then
            BtnModifierClick(sender, New RoutedEventArgs())
        Else
            BtnAfficherFicheClick(sender, New RoutedEventArgs())
        End If

        Mouse.OverrideCursor = Cursors.Arrow
    End Sub
    ''' <summary>
    ''' affiche les valeurs par défaut des indicateurs pour une mission
    ''' </summary>
    Private Sub ChargerListeValeursProdIndic()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Both lists are cleared together so they are rebuilt in step.
        ProdValeursEnCours.Clear()
        ProdValeursSource.Clear()
        Dim ListeElement = ProductionViewModel.GetListeElements()
        Dim IndicateurP As IndicateurProduction
        Dim IndProdTmp As IndicateurProduction
        ' All existing production links are loaded once and filtered in memory for each
        ' combination.
        Dim ProdUtilisees = IndicateurProductionRepository.GetListeElements()
        Dim prodsparPhase As Boolean = False
        Dim prodsparRace As Boolean = False
        ' One row per production × phase × race. Example: a production with 2 phases whose atelier
        ' has 3 races gives 6 rows; a production with no phases or no races gives none.
        For Each prod As Production In ListeElement
            Dim codeProd = prod.Code_production
            Dim codeAtel = prod.Code_atelier
            Dim ListeRace = RaceViewModel.GetListeElementsByAtelier(codeAtel)
            Dim ListePhase = PhaseViewModel.GetListeElementsByProduction(codeProd, False)
            For Each phase As Phase In ListePhase
                For Each race As Race In ListeRace

                    Dim codeRace = race.Code_race
                    Dim codePhase = phase.Code_phase
                    ' Matches on indicator, production, race and phase; FirstOrDefault keeps the
                    ' first match if there are several.
                    IndicateurP = (From prIndic In ProdUtilisees
                                   Where prIndic.Code_indicateur = IndicateurEnCours.Code_indicateur And
                                       prIndic.Code_production = codeProd And
                                       prIndic.Code_race = codeRace And
                                       prIndic.Code_phase = codePhase
                                   Select prIndic).FirstOrDefault

                    ' With no existing link, a new inactive row is built carrying the codes and
                    ' the production, race and phase objects.
                    If IsNothing(IndicateurP) Then
                        IndProdTmp = New IndicateurProduction
                        IndProdTmp.Code_production = codeProd
                        IndProdTmp.ProductionX = prod
                        IndProdTmp.Code_race = codeRace
                        IndProdTmp.Code_phase = codePhase
                        IndProdTmp.RaceX = race
                        IndProdTmp.PhaseX = phase
                        IndProdTmp.Code_indicateur = IndicateurEnCours.Code_indicateur
                        IndProdTmp.EstActive = False
                    Else
                        ' Any existing link with a non-zero phase or race code switches the
                        ' indicator to per-phase or per-race display; an existing link is shown as
                        ' active.
                        If IndicateurP.Code_phase <> 0 Then prodsparPhase = True
                        If IndicateurP.Code_race <> 0 Then prodsparRace = True
                        IndProdTmp = IndicateurP
                        IndProdTmp.EstActive = True
                    End If
                    ProdValeursSource.Add(IndProdTmp)
                Next
            Next
        Next
        ' The flags are set on the working indicator before the grid is built, so the checkboxes
        ' reflect the saved links.
        IndicateurEnCours.AfficheParPhase = prodsparPhase
        IndicateurEnCours.AfficheParRace = prodsparRace

        ' Visibility rule: rows with race 0 and phase 0 are always shown; per-phase adds rows with
        ' a phase but no race, per-race adds rows with a race but no phase, and both together show
        ' every row. Example: with per-phase only, a row with race 0 and phase 5 is shown, while a
        ' row with race 3 and phase 5 is hidden.
        For i = 0 To ProdValeursSource.Count - 1
            Dim prod As New IndicateurProduction
            If ProdValeursSource(i).Code_race = 0 And ProdValeursSource(i).Code_phase = 0 Then
                ProdValeursSource(i).Etat.Visible = Windows.Visibility.Visible
            Else
                ProdValeursSource(i).Etat.Visible = Windows.Visibility.Collapsed
            End If

            If prodsparPhase Then
                If ProdValeursSource(i).Code_phase <> 0 And ProdValeursSource(i).Code_race = 0 Then
                    ProdValeursSource(i).Etat.Visible = Windows.Visibility.Visible
                End If
            End If
            If prodsparRace Then
                If ProdValeursSource(i).Code_race <> 0 And ProdValeursSource(i).Code_phase = 0 Then
                    ProdValeursSource(i).Etat.Visible = Windows.Visibility.Visible
                End If
            End If
            If prodsparPhase And prodsparRace Then
                ProdValeursSource(i).Etat.Visible = Windows.Visibility.Visible
            End If

            ' Each working copy is appended at the same index as its source row.
            prod.CopyFrom(ProdValeursSource(i))
            ProdValeursEnCours.Add(prod)
        Next
        ' Rebinding through Nothing forces the grid to redraw from the new list.
        dgProduction.ItemsSource = Nothing
        dgProduction.ItemsSource = ProdValeursEnCours
        grdProduction.Visibility = Windows.Visibility.Visible
    End Sub


    Private Sub TxtNbMinTextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtNbMin.TextChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else : ucBandeauButtons.CacherBtnEnregistrer()
        End If
        ' Nb_min from 0 to 3 shows that many of columns 4 to 6, from left to right; any other
        ' value leaves the columns as they are.
        Select Case IndicateurEnCours.Nb_min
            Case 0
                dgProduction.Columns(4).Visibility = Windows.Visibility.Collapsed
                dgProduction.Columns(5).Visibility = Windows.Visibility.Collapsed
                dgProduction.Columns(6).Visibility = Windows.Visibility.Collapsed
            Case 1
                dgProduction.Columns(4).Visibility = Windows.Visibility.Visible
                dgProduction.Columns(5).Visibility = Windows.Visibility.Collapsed
                dgProduction.Columns(6).Visibility = Windows.Visibility.Collapsed
            Case 2
                dgProduction.Columns(4).Visibility = Windows.Visibility.Visible
                dgProduction.Columns(5).Visibility = Windows.Visibility.Visible
                dgProduction.Columns(6).Visibility = Windows.Visibility.Collapsed
            Case 3
                dgProduction.Columns(4).Visibility = Windows.Visibility.Visible
                dgProduction.Columns(5).Visibility = Windows.Visibility.Visible
                dgProduction.Columns(6).Visibility = Windows.Visibility.Visible
        End Select

    End Sub

    Private Sub TxtNbMaxTextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtNbMax.TextChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else : ucBandeauButtons.CacherBtnEnregistrer()
        End If
        ' Empty text stops before the column update. Nb_max from 0 to 3 shows that many of columns
        ' 7 to 9; other values change nothing.
        If txtNbMax.Text = "" Then Exit Sub
        Select Case IndicateurEnCours.Nb_max
            Case 0
                dgProduction.Columns(7).Visibility = Windows.Visibility.Collapsed
                dgProduction.Columns(8).Visibility = Windows.Visibility.Collapsed
                dgProduction.Columns(9).Visibility = Windows.Visibility.Collapsed
            Case 1
                dgProduction.Columns(7).Visibility = Windows.Visibility.Visible
                dgProduction.Columns(8).Visibility = Windows.Visibility.Collapsed
                dgProduction.Columns(9).Visibility = Windows.Visibility.Collapsed
            Case 2
                dgProduction.Columns(7).Visibility = Windows.Visibility.Visible
                dgProduction.Columns(8).Visibility = Windows.Visibility.Visible
                dgProduction.Columns(9).Visibility = Windows.Visibility.Collapsed
            Case 3
                dgProduction.Columns(7).Visibility = Windows.Visibility.Visible
                dgProduction.Columns(8).Visibility = Windows.Visibility.Visible
                dgProduction.Columns(9).Visibility = Windows.Visibility.Visible
        End Select

    End Sub

    Private Sub ActiverSaisie(boolaction As Boolean)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' One switch for every input on the detail form, used with False for the sheet and True
        ' for editing and adding.
        txtNom.IsEnabled = boolaction
        txtNbMax.IsEnabled = boolaction
        txtNbMin.IsEnabled = boolaction
        cboIllustration.IsEnabled = boolaction
        dgProduction.IsEnabled = boolaction
    End Sub

    Private Sub NavigationServiceNavigating(ByVal sender As System.Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles navigation.Navigating
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Any navigation away first runs the close logic with Me as sender; False cancels it. Once
        ' it is allowed, clearing the WithEvents field detaches this handler.
        If Not BtnFermerClick(Me, New RoutedEventArgs) Then e.Cancel = True : Exit Sub
        navigation = Nothing
    End Sub

    Private Sub ParamAtelierLoaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Taken at Loaded, once the page has a NavigationService; a later Loaded attaches the
        ' handler again.
        navigation = Me.NavigationService
    End Sub

    Private Sub DgProductionMouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles dgProduction.MouseDoubleClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim valeur As String = ""
        ' Double-clicks on nothing, on the checkbox column or without a current cell are ignored.
        If IsNothing(dgProduction.SelectedItem) Then Exit Sub
        If dgProduction.CurrentColumn.Equals(colChk) Then Exit Sub
        If dgProduction.SelectedItem.Equals(Nothing) Or IsNothing(dgProduction.CurrentCell) Then Exit Sub
        ' Only the six Min and Max columns open the equation editor; the property read matches the
        ' header, for example "Max2" reads Max2.
        Select Case dgProduction.CurrentCell.Column.Header
            Case "Min1"
                valeur = dgProduction.SelectedItem.Min
            Case "Min2"
                valeur = dgProduction.SelectedItem.Min2
            Case "Min3"
                valeur = dgProduction.SelectedItem.Min3
            Case "Max1"
                valeur = dgProduction.SelectedItem.Max
            Case "Max2"
                valeur = dgProduction.SelectedItem.Max2
            Case "Max3"
                valeur = dgProduction.SelectedItem.Max3
            Case Else
                Exit Sub
        End Select

        Dim type As Integer = 5
        ' The editor title is built from the indicator name, the production name of the clicked
        ' row and the column header.
        Dim msg As String = Traduire("Indicateur ") & IndicateurEnCours.Nom & " "
        msg &= Traduire("Production") & " : " & CType(dgProduction.CurrentCell.Item, IndicateurProduction).ProductionX.Nom & " "
        msg &= dgProduction.CurrentCell.Column.Header
        Dim reglageEquation = New EquationValidation
        ' Init receives the page itself, the current equation text and the row's production.
        reglageEquation.Init(Me, valeur, type, dgProduction.SelectedItem.ProductionX, Nothing, -1, -1, msg, Nothing)

        Dim fen = New WindowVide
        fen.Owner = MyMainWindow
        fen.Content = reglageEquation
        ' ShowDialog blocks until the editor window is closed.
        fen.ShowDialog()

    End Sub

    Public Sub SetEquation(ByVal equation As String)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Writes to the same property the double-click handler read, chosen by the current cell's
        ' header; other headers change nothing.
        If dgProduction.SelectedItem.Equals(Nothing) Or IsNothing(dgProduction.CurrentCell) Then Exit Sub
        Select Case dgProduction.CurrentCell.Column.Header
            Case "Min1"
                dgProduction.SelectedItem.Min = equation
            Case "Min2"
                dgProduction.SelectedItem.Min2 = equation
            Case "Min3"
                dgProduction.SelectedItem.Min3 = equation
            Case "Max1"
                dgProduction.SelectedItem.Max = equation
            Case "Max2"
                dgProduction.SelectedItem.Max2 = equation
            Case "Max3"
                dgProduction.SelectedItem.Max3 = equation
            Case Else
        End Select
        ' Commits the pending grid edit so the row keeps the new value.
        dgProduction.CommitEdit()
    End Sub

    Private Sub chkAfficheParPhase_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkAfficheParPhase.Click, chkAfficheParRace.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Applies the same visibility rule as ChargerListeValeursProdIndic, but to the working
        ' rows and using the indicator flags bound to the two checkboxes.
        For i = 0 To ProdValeursEnCours.Count - 1
            Dim prod As New IndicateurProduction
            If ProdValeursEnCours(i).Code_race = 0 And ProdValeursEnCours(i).Code_phase = 0 Then
                ProdValeursEnCours(i).Etat.Visible = Windows.Visibility.Visible
            Else
                ProdValeursEnCours(i).Etat.Visible = Windows.Visibility.Collapsed
            End If

            If IndicateurEnCours.AfficheParPhase Then
                If ProdValeursEnCours(i).Code_phase <> 0 And ProdValeursEnCours(i).Code_race = 0 Then
                    ProdValeursEnCours(i).Etat.Visible = Windows.Visibility.Visible
                End If
            End If
            If IndicateurEnCours.AfficheParRace Then
                If ProdValeursEnCours(i).Code_race <> 0 And ProdValeursEnCours(i).Code_phase = 0 Then
                    ProdValeursEnCours(i).Etat.Visible = Windows.Visibility.Visible
                End If
            End If
            If IndicateurEnCours.AfficheParPhase And IndicateurEnCours.AfficheParRace Then
                ProdValeursEnCours(i).Etat.Visible = Windows.Visibility.Visible
            End If

        Next
    End Sub

#End Region

End Class
