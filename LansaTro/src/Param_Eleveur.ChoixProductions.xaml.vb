' Handles the selection controls of the breeder settings page: the country and region combos and
' the check lists of rearing systems, workshops and productions. Most handlers finish by asking
' ModificationApportee whether the form has changed, and they show or hide the save button in
' ucBandeauButtons to match. The list handlers share one pattern. They find the clicked item from
' the sender's DataContext or from the list's selected item, then run refusal checks that clear
' aValider. Finally they either flip the item back or copy the change into
' ViewModel.EleveurEnCours.
Imports System.Windows.Controls
Imports System.Windows

Partial Public Class Param_Eleveur
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' Rebuilds the region combo for the chosen country, falling back to a wider list at each step.
    ''' The first fallback is every region of the country. The last is the single base region.
    ''' </summary>
    Private Sub CboPaysSelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboPays.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If

        ' A null selection leaves the region combo as it was and only refreshes the save button.
        If IsNothing(cboPays.SelectedItem) = False Then

            Dim Code_pays As String = CType(cboPays.SelectedItem, Pays).Code_pays

            ' Unfiltered list of all regions linked to the country through PaysRegion, sorted by
            ' name. It is used only when the presentation filter below finds nothing.
            Dim ListeRegion As List(Of Region) = (From reg In db.PaysRegion Where reg.Code_pays = Code_pays Select reg.RegionX Order By RegionX.Nom).ToList()

            ' SelectMany builds every PresentationRegion × PaysRegion pair. The Where clause then
            ' keeps pairs whose region codes match, whose presentation is the running
            ' application's, which are active and which belong to the country. The result is the
            ' country's regions enabled for this presentation.
            Dim ListeRegionFiltree = (From source In db.PresentationRegion.SelectMany(Function(sourcePR) db.PaysRegion, Function(source, sourcePR) New With {.source = source, .sourcePR = sourcePR}) _
                                      Where source.source.Code_presentation = GestionInterfaces.ApplicationJalveLio.Code_presentation _
                                             And source.source.Inactif = False _
                                             And source.sourcePR.Code_region = source.source.Code_region _
                                             And source.sourcePR.Code_pays = Code_pays _
                                      Select source.sourcePR.RegionX _
                                      Order By RegionX.Nom).ToList()

            ' First fallback: no region is enabled for the presentation, so offer all of the
            ' country's regions.
            If ListeRegionFiltree.Count = 0 Then
                ListeRegionFiltree = ListeRegion
            End If

            'si aucun élément contenu dans la liste filtrée alors il faut récupérer la région de base
            If ListeRegionFiltree.Count = 0 Then
                ' Second fallback for a country with no PaysRegion rows. The list then holds just
                ' the region looked up by CODE_REGION_BASE, so the combo always gets at least one
                ' item.
                ListeRegionFiltree = (New Region() {RegionRepository.GetElementByCode(Declarations.CODE_REGION_BASE)}).ToList()
            End If

            ' The combo is given its own copy of the list rather than the query result itself.
            cboRegion.ItemsSource = (From source In ListeRegionFiltree).ToList()

            'si pas de région alors on ne l'affiche pas
            If cboRegion.Items.Count = 1 Then
                ' With one choice, the choice is made automatically and the combo, its label and
                ' the required-field asterisk are hidden. Example: a country with no regions ends
                ' up with only the base region, selected and invisible. Setting SelectedItem also
                ' raises CboRegionSelectionChanged, which refreshes the save button.
                cboRegion.SelectedItem = cboRegion.Items(0)
                cboRegion.Visibility = Windows.Visibility.Collapsed
                lblRegion.Visibility = Windows.Visibility.Collapsed
                lblasterisqueRegion.Visibility = Windows.Visibility.Collapsed
            Else
                ' Two or more regions need a visible choice, so the controls that an earlier
                ' country may have hidden are shown again.
                cboRegion.Visibility = Windows.Visibility.Visible
                lblRegion.Visibility = Windows.Visibility.Visible
                lblasterisqueRegion.Visibility = Windows.Visibility.Visible
            End If
        End If
    End Sub

    ''' <summary>
    ''' A region change has no side effects beyond refreshing the save button.
    ''' </summary>
    Private Sub CboRegionSelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboRegion.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    ''' <summary>
    ''' Shared by the prospect, project-data and inactive check boxes, which only affect whether
    ''' there is something to save.
    ''' </summary>
    Private Sub ChkProspectClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkProspect.Click, chkProjetData.Click, chkInactif.Click
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    ''' <summary>
    ''' Forwards the clicked check box as sender, so ListeSystemesClick reads the item from its
    ''' DataContext.
    ''' </summary>
    Private Sub ChkSystemesClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        'Forcer le clic sur la checkBox
        ListeSystemesClick(sender)
    End Sub

    ''' <summary>
    ''' With no sender, the selected list item is the target and its state is flipped here. With a
    ''' sender, the item's current EstSelectionne is taken as the new state. A refused change flips
    ''' the item back.
    ''' </summary>
    Private Sub ListeSystemesClick(Optional ByVal sender As Object = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        Dim listeSystemes = CType(Me.lvSystemes.ItemsSource, List(Of SystemeElevage))
        ' The handler works on a new list instance, and that instance is what gets assigned back
        ' to ItemsSource at the end.
        listeSystemes = listeSystemes.ToList
        Dim Code_Systeme_Elevage As Integer
        Dim Systeme_a_modifier As SystemeElevage

        If IsNothing(listeSystemes) Then Exit Sub
        ' Nothing is checked or changed during a database transfer or when the record is only
        ' being viewed.
        If transfertBase Then Exit Sub
        If EcranEnCours = Declarations.EtatEcran.CONSULTATION_FICHE Then Exit Sub

        Dim cpt_systeme_selectionne As Integer = 0
        Dim aValider As Boolean = True

        ' Si aucun émetteur n'est fourni
        If IsNothing(sender) Then
            Code_Systeme_Elevage = Me.lvSystemes.SelectedItem.Code_systeme_elevage
            Me.lvSystemes.SelectedItem.Etat.EstSelectionne = Not (Me.lvSystemes.SelectedItem.Etat.EstSelectionne)
            Systeme_a_modifier = CType(Me.lvSystemes.SelectedItem, SystemeElevage)
        Else
            Code_Systeme_Elevage = sender.DataContext.Code_systeme_elevage
            Systeme_a_modifier = CType(sender.DataContext, SystemeElevage)
        End If

        'Vérification zero systemesd'élevage
        For Each s As SystemeElevage In listeSystemes
            ' The count reflects the state after the click. Example: unchecking the only selected
            ' system gives 0, so the change is refused and later flipped back.
            If s.Etat.EstSelectionne() Then cpt_systeme_selectionne = cpt_systeme_selectionne + 1
        Next

        If cpt_systeme_selectionne = 0 Then
            MsgBox(TraitementChaines.Traduire("Vous devez choisir au moins un système d'élevage", False))
            aValider = False
        End If

        ' The variable is reused to hold the breeder's calculation count for this system code. It
        ' is the sum of the two queries, one with True and one with False.
        cpt_systeme_selectionne = CalculRepository.GetListeCalculByEleveurAtelier(ViewModel.EleveurEnCours.Code_eleveur, Code_Systeme_Elevage, True).Count + CalculRepository.GetListeCalculByEleveurAtelier(ViewModel.EleveurEnCours.Code_eleveur, Code_Systeme_Elevage, False).Count

        ' The calculation rule applies only when the item is now unchecked and no earlier rule has
        ' already refused it. This way, at most one message is shown.
        If cpt_systeme_selectionne > 0 And aValider And Systeme_a_modifier.Etat.EstSelectionne = False Then
            MsgBox(TraitementChaines.Traduire("Vous ne pouvez pas décocher ce système d'élevage car au moins un calcul est enregistré pour cet éleveur"))
            aValider = False
        End If

        ' For the shared breeder 'COMMUN' only a message is shown. The item's state and the
        ' breeder's lists are not touched.
        If ViewModel.EstEleveurCommun() = False Then
            'on coche ou on décoche
            For Each Systeme As SystemeElevage In listeSystemes
                ' Only active items with the clicked code are processed. If the change was
                ' refused, the item is restored. Otherwise the breeder's system list gains or
                ' loses it.
                If Systeme.Code_systeme_elevage = Code_Systeme_Elevage And Systeme.Etat.EstActive Then
                    If aValider = False Then
                        Systeme.Etat.EstSelectionne = Not (Systeme.Etat.EstSelectionne)
                    Else
                        If Systeme.Etat.EstSelectionne Then
                            ViewModel.EleveurEnCours.ListeSystemes.Add(Systeme)
                        Else
                            ViewModel.EleveurEnCours.ListeSystemes.Remove(Systeme)
                        End If
                    End If
                End If
            Next

            'affectation de la liste des Systemes cochés au DataGrid
            Me.lvSystemes.ItemsSource = listeSystemes

            If ModificationApportee() Then
                ucBandeauButtons.AfficherBtnEnregistrer()
            Else
                ucBandeauButtons.CacherBtnEnregistrer()
            End If
        Else
            MsgBox(TraitementChaines.Traduire("Vous ne pouvez pas décocher les systèmes d'élevage pour l'éleveur 'COMMUN'"))
        End If
    End Sub

    ''' <summary>
    ''' Forwards the clicked check box so ListeAteliersClick reads the workshop from its
    ''' DataContext.
    ''' </summary>
    Private Sub ChkAteliersClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ListeAteliersClick(sender)
    End Sub

    ''' <summary>
    ''' Follows the same toggle, refuse or restore pattern as ListeSystemesClick. It has no
    ''' at-least-one-selected rule, and an accepted change also reloads the dependent lists.
    ''' </summary>
    Private Sub ListeAteliersClick(Optional ByVal sender As Object = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        Dim ListeAteliers As List(Of Atelier) = CType(Me.lvAteliers.ItemsSource, List(Of Atelier))
        Dim Atelier_a_modifier As Atelier
        Dim Code_Atelier As Integer

        If transfertBase Then Exit Sub
        If IsNothing(ListeAteliers) Then Exit Sub
        If EcranEnCours = Declarations.EtatEcran.CONSULTATION_FICHE Then Exit Sub

        Dim aValider As Boolean = True

        ' Si aucun émetteur n'est fourni
        If IsNothing(sender) Then
            Code_Atelier = Me.lvAteliers.SelectedItem.Code_Atelier
            Me.lvAteliers.SelectedItem.Etat.EstSelectionne = Not (Me.lvAteliers.SelectedItem.Etat.EstSelectionne)
            Atelier_a_modifier = CType(Me.lvAteliers.SelectedItem, Atelier)
        Else
            Code_Atelier = sender.DataContext.Code_Atelier
            Atelier_a_modifier = CType(sender.DataContext, Atelier)
        End If

        ' Counts the breeder's saved calculations for this workshop from both variants of the
        ' query. Any calculation blocks unchecking.
        Dim nombreCalculsAtelier As Integer = CalculRepository.GetListeCalculByEleveurAtelier(ViewModel.EleveurEnCours.Code_eleveur, Code_Atelier, True).Count + CalculRepository.GetListeCalculByEleveurAtelier(ViewModel.EleveurEnCours.Code_eleveur, Code_Atelier, False).Count

        If nombreCalculsAtelier > 0 And aValider And Atelier_a_modifier.Etat.EstSelectionne = False Then
            MsgBox(TraitementChaines.Traduire("Vous ne pouvez pas décocher cet atelier car au moins un calcul est enregistré pour cet éleveur"))
            aValider = False
        End If

        If ViewModel.EstEleveurCommun() = False Then
            'on coche ou on décoche
            For Each Atelier As Atelier In ListeAteliers
                If Atelier.Code_atelier = Code_Atelier And Atelier.Etat.EstActive Then
                    If aValider = False Then
                        Atelier.Etat.EstSelectionne = Not (Atelier.Etat.EstSelectionne)
                    Else
                        If Atelier.Etat.EstSelectionne Then
                            ViewModel.EleveurEnCours.ListeAteliers.Add(Atelier)
                        Else
                            ViewModel.EleveurEnCours.ListeAteliers.Remove(Atelier)
                        End If

                        'Actualisation des productions et produitsRace
                        lvProductions.ItemsSource = ViewModel.ChargerListeProduction(transfertBase)
                        lvProdRace.ItemsSource = ViewModel.ChargerListeRaces(lvProdRace.ItemsSource, transfertBase)
                    End If
                End If
            Next

            'affectation de la liste des produits cochés au DataGrid
            Me.lvAteliers.ItemsSource = ListeAteliers

            If ModificationApportee() Then
                ucBandeauButtons.AfficherBtnEnregistrer()
            Else
                ucBandeauButtons.CacherBtnEnregistrer()
            End If
        Else
            MsgBox(TraitementChaines.Traduire("Vous ne pouvez pas décocher les ateliers pour l'éleveur 'COMMUN'"))
        End If
    End Sub

    Private Sub ChkProductionsClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ListeProductionsClick(sender)
    End Sub

    ''' <summary>
    ''' Like the other list handlers, but the check box itself is not reverted on refusal. Two rules
    ''' can refuse a change: the production still has calculations, or the change would leave its
    ''' workshop with no selected production.
    ''' </summary>
    Private Sub ListeProductionsClick(Optional ByVal sender As Object = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' ItemsSource is kept untyped, so the items below are reached through late binding.
        Dim ListeProductions = Me.lvProductions.ItemsSource
        Dim Code_Atelier As Integer
        Dim Code_Production As Integer

        If IsNothing(ListeProductions) Then Exit Sub
        If EcranEnCours = Declarations.EtatEcran.CONSULTATION_FICHE Then Exit Sub
        If transfertBase Then Exit Sub

        Dim aValider As Boolean = True

        ' Si aucun émetteur n'est fourni
        If IsNothing(sender) Then
            Code_Production = Me.lvProductions.SelectedItem.Code_production
            Me.lvProductions.SelectedItem.Etat.EstSelectionne = Not (Me.lvProductions.SelectedItem.Etat.EstSelectionne)
        Else
            Code_Production = sender.DataContext.Code_production
        End If

        ' A production absent from the breeder's current list is being added. Both refusal rules
        ' are skipped for it.
        Dim ProductionALaCreation As Boolean = True
        For Each production As Production In ViewModel.EleveurEnCours.ListeProductions
            If production.Code_production = Code_Production Then ProductionALaCreation = False
        Next

        Dim cpt_calcul As Integer
        ' Both queries take the production code wrapped in a one-element list and differ only in
        ' the last flag. Their counts are summed.
        cpt_calcul = CalculRepository.GetListeCalculsEleveurProduction(ViewModel.EleveurEnCours.Code_eleveur, (New List(Of Integer) From {Code_Production}), True, True).Count + CalculRepository.GetListeCalculsEleveurProduction(ViewModel.EleveurEnCours.Code_eleveur, (New List(Of Integer) From {Code_Production}), True, False).Count
        If cpt_calcul > 0 And ProductionALaCreation <> True Then
            MsgBox(TraitementChaines.Traduire("Vous ne pouvez pas décocher cette production car au moins un calcul est enregistré pour cet éleveur"))
            aValider = False
        End If

        ' The workshop of the production is looked up through ProductionViewModel, since only the
        ' code is known at this point.
        Dim Producion_a_modifier As Production = ProductionViewModel.GetElementByCode(Code_Production)
        Code_Atelier = Producion_a_modifier.Code_atelier

        Dim cpt_Atelier_selectionnes As Integer = 0
        ' Counts the breeder's productions in the same workshop that are still selected, after the
        ' click. Example: a workshop with one checked production that gets unchecked counts 0, so
        ' the change is refused.
        For Each production As Production In ViewModel.EleveurEnCours.ListeProductions
            If production.Code_atelier = Code_Atelier And production.Etat.EstSelectionne Then
                cpt_Atelier_selectionnes = cpt_Atelier_selectionnes + 1
            End If
        Next

        If cpt_Atelier_selectionnes = 0 And ProductionALaCreation <> True Then
            MsgBox(TraitementChaines.Traduire("Impossible de décocher toutes les productions d'un atelier!"))
            aValider = False
        End If

        If ViewModel.EstEleveurCommun() = False Then
            'on coche ou on décoche
            For Each Production As Object In ListeProductions
                ' On refusal the item is flipped back. On acceptance the late-bound item is added
                ' to or removed from the breeder's production list.
                If Production.Code_Production = Code_Production And Production.Etat.EstActive Then
                    If aValider = False Then
                        Production.Etat.EstSelectionne = Not (Production.Etat.EstSelectionne)
                    Else
                        If Production.Etat.EstSelectionne Then
                            ViewModel.EleveurEnCours.ListeProductions.Add(Production)
                        Else
                            ViewModel.EleveurEnCours.ListeProductions.Remove(Production)
                        End If
                    End If
                End If
            Next
            'affectation de la liste des produits cochés au DataGrid
            Me.lvProductions.ItemsSource = ListeProductions

            If ModificationApportee() Then
                ucBandeauButtons.AfficherBtnEnregistrer()
            Else
                ucBandeauButtons.CacherBtnEnregistrer()
            End If
        Else
            MsgBox(TraitementChaines.Traduire("Vous ne pouvez pas décocher les productions pour l'éleveur 'COMMUN'"))
        End If
    End Sub

    ''' <summary>
    ''' Forwards the clicked check box to ListeRacesClick.
    ''' </summary>
    Private Sub ChkRacesClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ListeRacesClick(sender)
    End Sub

End Class
