' Loads the page's unit ("atelier") view: ChargerGridAtelier shows or hides tabs and option panels
' according to the current unit code and the breeder's productions and races, then fills the
' parameter grid and the ITK and epuisette lists. ChargerChoixTypeEpuisette runs first and either
' shows the epuisette-type chooser (unit 3) or sets intTypeEpuisetteSelectionne.
' ChargerListeEpuisette later reads that field, and only when the chooser stayed collapsed.
' Likewise intTypeITKSelectionne is set for units other than 3 before ChargerListeITK reads it.
' The criteria loaders read the codes selected in menuProductionView and show the copy button
' unless transfertBase is set.
Imports System.Windows.Controls.Primitives

Partial Public Class Param_Eleveur
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' Rebuilds the whole unit view for ViewModel.AtelierEnCours. Each visibility is reset or
    ''' recomputed here, so calling it again for another unit does not keep the previous unit's
    ''' layout.
    ''' </summary>
    Public Sub ChargerGridAtelier()
        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Reset before the unit-specific decisions below. ChargerChoixTypeEpuisette turns the
        ' chooser back on for unit 3.
        tabcrtlAtelier.Visibility = Windows.Visibility.Visible
        stcChoixTypeEpuisette.Visibility = Windows.Visibility.Collapsed

        BloquerBoutons()

        Call ChargerChoixTypeEpuisette()

        ' For a Heracles breeder, unit 3 gets the stock-type chooser. Other units with linked
        ' units keep only the stock-options tab, hiding parameters, criteria, rations, itineraries
        ' and Evremex. Both sides of this And are evaluated, since And does not short-circuit.
        If typePageAtelier = Declarations.EcranAtelier.Epuisette And HERACLES_PRESENT Then
            If ViewModel.EstEleveurHeracles Then
                If ViewModel.AtelierEnCours.Code_atelier = 3 Then
                    stcChoixTypeEpuisette.Visibility = Windows.Visibility.Visible
                Else
                    If ViewModel.AteliersLiesPresents Then
                        tabParametres.Visibility = Windows.Visibility.Collapsed
                        tabCriteres.Visibility = Windows.Visibility.Collapsed
                        tabRations.Visibility = Windows.Visibility.Collapsed
                        tabITK.Visibility = Windows.Visibility.Collapsed
                        tabEvremex.Visibility = Windows.Visibility.Collapsed
                    End If
                End If
            End If
        End If


        ' Unit 3 offers an ITK-type choice whose options depend on the production codes the
        ' breeder has (20, 24, 22, 26).
        If ViewModel.AtelierEnCours.Code_atelier = 3 Then
            Dim listeProductions As List(Of Integer) = ViewModel.GetListeProductionsEleveur

            If listeProductions.Contains(20) Then   'Jeunes Bovins 
                optITKJB.Visibility = Windows.Visibility.Visible
            Else
                optITKJB.Visibility = Windows.Visibility.Collapsed
            End If

            If listeProductions.Contains(24) Then   'Génisses primipares
                optITKGenisses.Visibility = Windows.Visibility.Visible
            Else
                optITKGenisses.Visibility = Windows.Visibility.Collapsed
            End If

            If listeProductions.Contains(22) Then    'Taries
                optITKVaches.Visibility = Windows.Visibility.Visible
            Else
                optITKVaches.Visibility = Windows.Visibility.Collapsed
            End If

            If listeProductions.Contains(26) Then    'Broutards / Repousses
                optITKBR.Visibility = Windows.Visibility.Visible
            Else
                optITKBR.Visibility = Windows.Visibility.Collapsed
            End If

            stpChoixTypeITK.Visibility = Windows.Visibility.Visible

            ' The default pick is JB, then Génisses, else Vaches. Vaches is checked even when it
            ' is collapsed, and BR is never the default. Example: productions {22, 26} hide JB and
            ' Génisses, so Vaches is checked while BR stays unchecked.
            If optITKJB.Visibility = Windows.Visibility.Visible Then
                optITKJB.IsChecked = True
            Else
                If optITKGenisses.Visibility = Windows.Visibility.Visible Then
                    optITKGenisses.IsChecked = True
                Else
                    optITKVaches.IsChecked = True
                End If
            End If

            If listeProductions.Contains(20) Then   'Jeunes Bovins 
                optJB.Visibility = Windows.Visibility.Visible
            Else
                optJB.Visibility = Windows.Visibility.Collapsed
            End If

            If listeProductions.Contains(26) Then    'Broutards / Repousses
                optBroutardRepousses.Visibility = Windows.Visibility.Visible
            Else
                optBroutardRepousses.Visibility = Windows.Visibility.Collapsed
            End If

            ' This second group prefers Broutards/Repousses over JB, the reverse of the ITK group.
            ' If neither production code is present, no option is checked.
            If optBroutardRepousses.Visibility = Windows.Visibility.Visible Then
                optBroutardRepousses.IsChecked = True
            Else
                If optJB.Visibility = Windows.Visibility.Visible Then
                    optJB.IsChecked = True
                End If
            End If

            ' optGenissesPrim is always collapsed, whatever the productions are.
            optGenissesPrim.Visibility = Windows.Visibility.Collapsed
        Else
            stpChoixTypeITK.Visibility = Windows.Visibility.Collapsed

            ' SingleOrDefault gives Nothing when the unit has no ITK type and throws when it has
            ' more than one. On Nothing, intTypeITKSelectionne keeps whatever value it already
            ' held.
            Dim tpITKAtelier As TypeITK = (From tpITK As TypeITK In db.TypeITK Where tpITK.Code_atelier = ViewModel.AtelierEnCours.Code_atelier Select tpITK).SingleOrDefault
            If Not IsNothing(tpITKAtelier) Then
                intTypeITKSelectionne = tpITKAtelier.Code_type_itk
            End If
        End If

        ' Unit 2 gets a race choice from race codes 11 and 12, with 11 preferred as the default.
        ' The panel is shown even when neither code is present, and then nothing is checked.
        If ViewModel.AtelierEnCours.Code_atelier = 2 Then
            'Charger choix race
            Dim listeRaces As List(Of Integer) = ViewModel.GetListeRacesEleveur
            If listeRaces.Contains(11) Then
                optRaceLaitiere.Visibility = Windows.Visibility.Visible
            Else
                optRaceLaitiere.Visibility = Windows.Visibility.Collapsed
            End If

            If listeRaces.Contains(12) Then
                optRaceAViande.Visibility = Windows.Visibility.Visible
            Else
                optRaceAViande.Visibility = Windows.Visibility.Collapsed
            End If

            stpChoixRace.Visibility = Windows.Visibility.Visible

            If optRaceLaitiere.Visibility = Windows.Visibility.Visible Then
                optRaceLaitiere.IsChecked = True
            Else
                If optRaceAViande.Visibility = Windows.Visibility.Visible Then
                    optRaceAViande.IsChecked = True
                End If
            End If
        Else
            stpChoixRace.Visibility = Windows.Visibility.Collapsed
        End If

        txtNomAtelier.Text = ViewModel.AtelierEnCours.NomTraduction
        lblNomAtelier.Visibility = Windows.Visibility.Visible
        txtNomAtelier.Visibility = Windows.Visibility.Visible

        ' The production menu is re-initialised for the new unit. The three criteria grids are
        ' emptied so criteria from a previously shown unit or selection do not remain visible.
        menuProductionView.InitByAtelier(ViewModel.AtelierEnCours.Code_atelier, False, ViewModel.EleveurEnCours, Nothing)

        dgCriteresEconomiques.ItemsSource = Nothing
        dgCriteresTechniques.ItemsSource = Nothing
        dgCriteresElevage.ItemsSource = Nothing

        Me.tabcrtlCriteres.Visibility = Windows.Visibility.Collapsed

        ' ChargerListeITK reads intTypeITKSelectionne, so it must run after the block above that
        ' may set it for units other than 3.
        Call ChargerListeCalculs(False)
        Call ChargerListeITK()
        Call ChargerListeEvremex()

        Call ChargerListeParametres()


        ' While transfertBase is set, the parameter grid is shown but cannot be edited.
        If transfertBase Then
            dgParametres.IsEnabled = False
        Else
            dgParametres.IsEnabled = True
        End If
        dgParametres.Visibility = Windows.Visibility.Visible

        ' The chooser is collapsed only for units other than 3, so only those units load their
        ' epuisette list here.
        If stcChoixTypeEpuisette.Visibility = Windows.Visibility.Collapsed Then
            Call ChargerListeEpuisette()
        End If

        ' Both operands of Or are evaluated. The tab is hidden when the unit has no epuisette type
        ' or the breeder is common. When VisibilityInterface is not Visible, the tab's visibility
        ' is left as it was.
        Dim nbTypeEpuisette As Integer = (From type As TypeEpuisette In db.TypeEpuisette Where type.Code_atelier = ViewModel.AtelierEnCours.Code_atelier Select type).Count
        If ViewModel.EleveurEnCours.VisibilityInterface = Windows.Visibility.Visible Then
            If nbTypeEpuisette = 0 Or ViewModel.EstEleveurCommun Then
                tabEpuisettes.Visibility = Windows.Visibility.Collapsed
            Else
                tabEpuisettes.Visibility = Windows.Visibility.Visible
            End If

        End If

        ' This can make tabITK visible again after the Heracles linked-units branch collapsed it,
        ' when the interface is visible and the unit has at least one ITK type.
        Dim nbTypeIts As Integer = (From type As TypeITK In db.TypeITK Where type.Code_atelier = ViewModel.AtelierEnCours.Code_atelier Select type).Count
        If ViewModel.EleveurEnCours.VisibilityInterface = Windows.Visibility.Visible Then
            If nbTypeIts = 0 Then
                tabITK.Visibility = Windows.Visibility.Collapsed
            Else
                tabITK.Visibility = Windows.Visibility.Visible
            End If
        End If

        Call MiseAJourAffichageBoutonAction()

    End Sub


    ''' <summary>
    ''' After every key released in the parameter grid, the save button follows
    ''' ModificationApportee: it is shown when a change exists and hidden otherwise.
    ''' </summary>
    Private Sub DgParametresKeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles dgParametres.KeyUp
        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    Public Sub ChargerListeParametres()
        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Clearing the source first makes the grid rebind even when the view model returns the
        ' same collection instance.
        dgParametres.ItemsSource = Nothing
        dgParametres.ItemsSource = ViewModel.ChargerListeParametreAtelierElevage
    End Sub

    Private Sub ChargerListeCritereProductionEleveur()
        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            ' Without a valid menu selection the grid is emptied and the copy button is left as it
            ' was. Any exception goes to ErrorMessage instead of propagating.
            If menuProductionView.EstSelectionValide Then
                Dim intCodeProduction As Integer = menuProductionView.CodeProduction
                Dim intCodeNiveau As Integer = menuProductionView.CodeNiveau
                Dim intCodeRace As Integer = menuProductionView.CodeRace
                Dim intCodeTypeRation As Integer = menuProductionView.CodeTypeRation
                Dim CodePhase As Integer = menuProductionView.CodePhase

                ' The five menu codes are passed to the view model in a different order than they
                ' are read: production, race, level, ration type, phase.
                dgCriteresTechniques.ItemsSource = ViewModel.ChargerListeCritereProductionEleveur(intCodeProduction, intCodeRace, intCodeNiveau, intCodeTypeRation, CodePhase)

                If Not transfertBase Then
                    ucBandeauButtons.AfficherBtnCopier()
                Else
                    ucBandeauButtons.CacherBtnCopier()
                End If
            Else
                dgCriteresTechniques.ItemsSource = Nothing
            End If
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub

    Private Sub ChargerListeCritereElevageEleveur()
        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            If menuProductionView.EstSelectionValide Then
                Dim intCodeProduction As Integer = menuProductionView.CodeProduction
                Dim intCodeNiveau As Integer = menuProductionView.CodeNiveau
                Dim intCodeRace As Integer = menuProductionView.CodeRace

                dgCriteresElevage.ItemsSource = ViewModel.ChargerListeCritereElevageEleveur(intCodeProduction, intCodeRace, intCodeNiveau)
                ' The environment control is loaded from the breeder code and the selected
                ' production, independently of the grid's contents.
                ucSaisieEnvironnement.ChargerEnvironnementEleveur(ViewModel.EleveurEnCours.Code_eleveur, intCodeProduction)

                'Charger le potentiel
                Dim critPot As TableauCriteresProduction = (From crit In dgCriteresElevage.ItemsSource Where crit.Code_critere = 5 Select crit).SingleOrDefault
                ucSaisiePotentiel.ChargerPotentielEleveur(critPot)


                If Not transfertBase Then
                    ucBandeauButtons.AfficherBtnCopier()
                Else
                    ucBandeauButtons.CacherBtnCopier()
                End If
            Else
                dgCriteresElevage.ItemsSource = Nothing
            End If
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub

    Private Sub ChargerListeCritereEconomiquesEleveur()
        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            If menuProductionView.EstSelectionValide Then
                Dim intCodeProduction As Integer = menuProductionView.CodeProduction
                Dim intCodeNiveau As Integer = menuProductionView.CodeNiveau
                Dim intCodeRace As Integer = menuProductionView.CodeRace

                dgCriteresEconomiques.ItemsSource = ViewModel.ChargerListeCritereEconomiquesEleveur(intCodeProduction, intCodeRace, intCodeNiveau)
                If Not transfertBase Then
                    ucBandeauButtons.AfficherBtnCopier()
                Else
                    ucBandeauButtons.CacherBtnCopier()
                End If
            Else
                dgCriteresEconomiques.ItemsSource = Nothing
            End If
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Overwrites every Valeur with its Valeur_ref in the grid of the selected criteria tab. Any
    ''' tab other than the technical or economic one falls through to the breeding grid.
    ''' </summary>
    Private Sub CopierCritereProductionReference()
        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        If tabDonneesTechniques.Equals(tabcrtlCriteres.SelectedItem) Then
            ' Committing first ends any cell still being edited, so the pending edit is not
            ' written back over the reference values.
            dgCriteresTechniques.CommitEdit()

            Dim listeCriteres As IEnumerable = dgCriteresTechniques.ItemsSource
            ' Rows are accessed late-bound, so each item must expose Valeur and Valeur_ref or the
            ' loop fails at run time.
            For Each crit In listeCriteres
                crit.Valeur = crit.Valeur_ref
            Next
        ElseIf tabDonneesEconomiques.Equals(tabcrtlCriteres.SelectedItem) Then
            dgCriteresEconomiques.CommitEdit()

            Dim listeCriteres As IEnumerable = dgCriteresEconomiques.ItemsSource
            For Each crit In listeCriteres
                crit.Valeur = crit.Valeur_ref
            Next
        Else
            dgCriteresElevage.CommitEdit()

            Dim listeCriteres As IEnumerable = dgCriteresElevage.ItemsSource
            For Each crit In listeCriteres
                crit.Valeur = crit.Valeur_ref
            Next
        End If
    End Sub

    ''' <summary>
    ''' Unit 3 lets the user pick the epuisette type through the chooser. Every other unit takes its
    ''' single type code from the database.
    ''' </summary>
    Private Sub ChargerChoixTypeEpuisette()
        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        If ViewModel.AtelierEnCours.Code_atelier = 3 Then
            stcChoixTypeEpuisette.Visibility = Windows.Visibility.Visible
        Else
            'Charger choix 
            intTypeEpuisetteSelectionne = (From tpEpuis As TypeEpuisette In db.TypeEpuisette Where tpEpuis.Code_atelier = ViewModel.AtelierEnCours.Code_atelier Select tpEpuis.Code_type_epuisette).SingleOrDefault
        End If
    End Sub

    ''' <summary>
    ''' Fills the epuisette list for intTypeEpuisetteSelectionne. When the result is empty, a
    ''' placeholder text replaces the list.
    ''' </summary>
    Public Sub ChargerListeEpuisette()
        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            lvEpuisettes.ItemsSource = Nothing
            lvEpuisettes.ItemsSource = ViewModel.ChargerListeEpuisette(intTypeEpuisetteSelectionne)

            If lvEpuisettes.Items.Count = 0 Then
                txtAucuneEpuisette.Visibility = Windows.Visibility.Visible
                lvEpuisettes.Visibility = Windows.Visibility.Collapsed
            Else
                txtAucuneEpuisette.Visibility = Windows.Visibility.Collapsed
                lvEpuisettes.Visibility = Windows.Visibility.Visible
            End If
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the ITK list for the selected ITK type and race. When the list is empty, the
    ''' placeholder is shown and both the list and its description are hidden.
    ''' </summary>
    Public Sub ChargerListeITK()
        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            lvITK.ItemsSource = Nothing
            lvITK.ItemsSource = ViewModel.ChargerListeITK(intTypeITKSelectionne, intRaceITKSelectionne)

            If lvITK.Items.Count = 0 Then
                txtAucunITK.Visibility = Windows.Visibility.Visible
                lvITK.Visibility = Windows.Visibility.Collapsed
                txtDescriptionITK.Visibility = Windows.Visibility.Collapsed
            Else
                txtAucunITK.Visibility = Windows.Visibility.Collapsed
                lvITK.Visibility = Windows.Visibility.Visible
                txtDescriptionITK.Visibility = Windows.Visibility.Visible
            End If
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub

End Class
