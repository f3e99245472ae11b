' Handles user actions on the breeder settings page: breed checkboxes, the ITK and épuisette
' lists, the three criteria grids and the visibility of the page's panels. A breed click is
' checked against saved calculations, the number of breeds still selected in the atelier and
' whether the breeder is the common one. It is then either rolled back or mirrored into
' ViewModel.EleveurEnCours.ListeRaces. A criteria edit is checked against its bounds and either
' restored from ValeurPrecedent or committed through ViewModel.CalculCritereElevage. The handlers
' share transfertBase, currentCritereCell and the save button in ucBandeauButtons, which is shown
' only while changes remain.
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Input
Imports System.Linq

Imports LansaTro.TraitementChaines


Partial Public Class Param_Eleveur
    Inherits System.Windows.Controls.Page

#Region "DECLARATIONS VARIABLES"

#End Region


    ''' <summary>
    ''' Without a sender, this method toggles EstSelectionne on the selected lvProdRace item itself.
    ''' With a sender, it uses the sender's DataContext and does not toggle it. The checks below
    ''' read the flag's new state, and a refused change toggles it back.
    ''' </summary>
    Private Sub ListeRacesClick(Optional sender As Object = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim mListeRaces As IEnumerable = lvProdRace.ItemsSource
        If IsNothing(mListeRaces) Then Exit Sub
        ' These exits come before any toggle, so nothing has to be undone.
        If EcranEnCours = Declarations.EtatEcran.CONSULTATION_FICHE Then Exit Sub
        If transfertBase Then Exit Sub


        Dim selectionAutorisee As Boolean = True
        Dim Code_atelier As Integer
        Dim Code_race As Integer
        Dim mRaceAtelier As RaceAtelier

        If IsNothing(sender) Then
            ' Expects lvProdRace to have a selected item, because every member is read late-bound
            ' from SelectedItem.
            Code_atelier = lvProdRace.SelectedItem.Code_atelier
            Code_race = lvProdRace.SelectedItem.Code_Race
            lvProdRace.SelectedItem.Etat.EstSelectionne = Not lvProdRace.SelectedItem.Etat.EstSelectionne
            mRaceAtelier = lvProdRace.SelectedItem
        Else
            Code_atelier = sender.DataContext.Code_atelier
            Code_race = sender.DataContext.Code_Race
            mRaceAtelier = sender.DataContext
        End If


        ' VERIFICATION QU'IL NE S'AGIT PAS D'UNE RACE NOUVELLEMENT CREEE
        Dim nouvelleAjout As Boolean = True
        ' nouvelleAjout stays True only when this atelier and breed pair is not yet held by the
        ' breeder, which means the click is adding a breed.
        For Each raceActive In ViewModel.EleveurEnCours.ListeRaces
            If raceActive.Code_race = Code_race And raceActive.Code_atelier = Code_atelier Then
                nouvelleAjout = False
            End If
        Next

        ' On vérifie que la race ne puisse pas etre décochée si cette dernière est utilisée pour des calculs
        Dim lstCalculs = CalculRepository.GetListeCalculsByRace(ViewModel.EleveurEnCours.Code_eleveur, ViewModel.EleveurEnCours.Code_user, ViewModel.EleveurEnCours.Code_region_user, Code_atelier, Code_race)
        ' EstSelectionne is already False here when the user is unchecking, so only an uncheck is
        ' blocked, and only when at least one calculation exists for this breeder, atelier and
        ' breed.
        If lstCalculs.Count > 0 And selectionAutorisee = True And mRaceAtelier.Etat.EstSelectionne = False Then
            MsgBox(TraitementChaines.Traduire("Vous ne pouvez pas décocher cette race car au moins un calcul est enregistré pour cet éleveur"))
            selectionAutorisee = False
        End If
        ' On vérifie via une condition qu'il reste au moins une race de sélectionnée
        Dim nbAutres As Integer = 0
        If Not IsNothing(ViewModel.EleveurEnCours.ListeRaces) Then
            For Each Race As RaceAtelier In ViewModel.EleveurEnCours.ListeRaces
                ' A breed being unchecked is still in ListeRaces but is no longer selected, so it
                ' is not counted. Example: with A and B both selected, unchecking A counts 1 and
                ' is allowed. Unchecking B afterwards counts 0 and is refused, because B is
                ' already held.
                If Race.Code_atelier = Code_atelier And Race.Etat.EstSelectionne And Race.Etat.Visible = Visibility.Visible Then
                    nbAutres += 1
                End If
            Next
        End If

        If nbAutres = 0 And nouvelleAjout = False Then
            MsgBox(TraitementChaines.Traduire("Impossible de décocher toutes les races d'un atelier!"))
            selectionAutorisee = False
        End If

        ' For the common breeder, every click is reverted and a message is shown, whatever the
        ' checks above found.
        If Not ViewModel.EstEleveurCommun() Then
            If Not IsNothing(mListeRaces) Then
                For Each el In mListeRaces
                    ' Only active entries matching the atelier and breed are changed. A refused
                    ' change flips the flag back. An allowed one adds the entry to or removes it
                    ' from the breeder's list, following the new state.
                    If el.Code_Race = Code_race And el.Code_atelier = Code_atelier And el.Etat.EstActive Then
                        If selectionAutorisee = False Then
                            el.Etat.EstSelectionne = Not el.Etat.EstSelectionne
                        End If
                        If selectionAutorisee Then
                            If el.Etat.EstSelectionne Then
                                ViewModel.EleveurEnCours.ListeRaces.Add(el)
                            Else
                                ViewModel.EleveurEnCours.ListeRaces.Remove(el)
                            End If
                        End If
                    End If
                Next
            End If
            ' Reassigning the same collection refreshes the list view.
            lvProdRace.ItemsSource = mListeRaces
            If ModificationApportee() Then ucBandeauButtons.AfficherBtnEnregistrer() Else ucBandeauButtons.CacherBtnEnregistrer()
        Else
            mRaceAtelier.Etat.EstSelectionne = Not mRaceAtelier.Etat.EstSelectionne
            MsgBox(TraitementChaines.Traduire("Vous ne pouvez pas décocher les races pour l'éleveur 'COMMUN'"))
        End If

    End Sub

    ''' <summary>
    ''' A double-click acts like the modify button, but only when an item is selected and no
    ''' transfer is running.
    ''' </summary>
    Private Sub LvITKMouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lvITK.MouseDoubleClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If transfertBase Then Exit Sub

        If IsNothing(lvITK.SelectedItem) Then Exit Sub

        BtnModifierClick(sender, New RoutedEventArgs)
    End Sub

    Private Sub LvITKSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lvITK.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' The action buttons are refreshed before the null check, so clearing the selection also
        ' updates them.
        MiseAJourAffichageBoutonAction()

        If IsNothing(lvITK.SelectedItem) Then Exit Sub

        ' Shows the comment of the selected ITK entry in the description box.
        txtDescriptionITK.Text = lvITK.SelectedItem.Commentaire
    End Sub

    ''' <summary>
    ''' Same behaviour as the ITK double-click, applied to the épuisettes list.
    ''' </summary>
    Private Sub LvEpuisetteMouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lvEpuisettes.MouseDoubleClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If transfertBase Then Exit Sub

        If IsNothing(lvEpuisettes.SelectedItem) Then Exit Sub

        BtnModifierClick(sender, New RoutedEventArgs)
    End Sub

    Private Sub LvEpuisetteSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lvEpuisettes.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        MiseAJourAffichageBoutonAction()

        If IsNothing(lvEpuisettes.SelectedItem) Then Exit Sub


    End Sub

#Region "ONGLET CRITERES"

    Private Sub DgCriteresElevageBeginningEdit(sender As Object, e As DataGridBeginningEditEventArgs) Handles dgCriteresElevage.BeginningEdit
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' Only the value column is intercepted. Edits in other columns proceed normally.
            If Not e.Column.Equals(ValeurCritereElevageColumn) Then Exit Sub

            Dim critere As Object = e.Row.DataContext
            If IsNothing(critere) = False Then
                ' Criteria with codes 4 and 5 are never edited inline. The edit is cancelled and a
                ' dedicated entry panel is opened instead.
                If critere.Code_critere = 4 Then
                    e.Cancel = True
                    grdSaisieEnvironnement.Visibility = Visibility.Visible
                End If

                If critere.Code_critere = 5 Then
                    e.Cancel = True
                    grdSaisiePotentiel.Visibility = Visibility.Visible
                End If
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' Shared by the technical, economic and breeding criteria grids.
    ''' </summary>
    Private Sub DgCriteresCellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs) Handles dgCriteresTechniques.CellEditEnding, dgCriteresEconomiques.CellEditEnding, dgCriteresElevage.CellEditEnding
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If IsNothing(e) Then Exit Sub
        Dim critere As Object = e.EditingElement.DataContext
        If IsNothing(critere) Then Exit Sub
        If IsNothing(critere.Valeur) Then Exit Sub

        ' On vérifie que les valeurs bornent bien la valeur du critere
        If Val(critere.Valeur_Min) <> 0 And Val(critere.Valeur_Max) <> 0 Then
            If critere.Valeur < critere.Valeur_Min OrElse critere.Valeur > critere.Valeur_Max Then
                MsgBox(Traduire("La valeur ne respecte pas les bornes") & " (" & critere.Valeur_Min & "-" & critere.Valeur_Max & ")")
                e.Cancel = True
            End If
        Else
            If Val(critere.Valeur_Max <> 0) Then
                If critere.Valeur > critere.Valeur_Max Then
                    MsgBox(Traduire("La valeur ne respecte pas les bornes") & " (" & critere.Valeur_Min & "-" & critere.Valeur_Max & ")")


                    e.Cancel = True
                End If
            End If

            If Val(critere.Valeur_Min <> 0) Then
                If critere.Valeur < critere.Valeur_Min Then
                    MsgBox(Traduire("La valeur ne respecte pas les bornes") & " (" & critere.Valeur_Min & "- ... )")
                    e.Cancel = True
                End If
            End If
        End If

        ' e.Cancel serves only as a rejection flag. On rejection, the value is restored from
        ' ValeurPrecedent and Cancel is reset so the cell still closes. On acceptance, the
        ' breeding results are recalculated and the value becomes the new baseline for the next
        ' rollback.
        If e.Cancel Then
            e.EditingElement.DataContext.Valeur = e.EditingElement.DataContext.ValeurPrecedent
            e.Cancel = False
        Else
            ViewModel.CalculCritereElevage()
            e.EditingElement.DataContext.ValeurPrecedent = e.EditingElement.DataContext.Valeur
        End If

        ' The save button depends on whether any of the three grids differs from its stored
        ' values, not just the grid that was edited.
        If ViewModel.ModificationCriteresApportee(dgCriteresTechniques.ItemsSource, dgCriteresEconomiques.ItemsSource, dgCriteresElevage.ItemsSource) Then ucBandeauButtons.AfficherBtnEnregistrer() Else ucBandeauButtons.CacherBtnEnregistrer()

        ' Returns keyboard focus to the grid that raised the edit.
        sender.Focus()
    End Sub
    Private Sub DgCriteresEconomiquesCurrentCellChanged(ByVal sender As Object, ByVal e As EventArgs) Handles dgCriteresEconomiques.CurrentCellChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If dgCriteresEconomiques.Equals(sender) Then

        End If
    End Sub
    Private Sub DgCriteresTechniquesSelectedCellsChanged(sender As Object, e As SelectedCellsChangedEventArgs) Handles dgCriteresTechniques.SelectedCellsChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' currentCritereCell holds the current item of whichever of the three criteria grids last
        ' changed its selected cells.
        currentCritereCell = dgCriteresTechniques.CurrentItem

    End Sub
    Private Sub DgCriteresEconomiquesSelectedCellsChanged(sender As Object, e As SelectedCellsChangedEventArgs) Handles dgCriteresEconomiques.SelectedCellsChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        currentCritereCell = dgCriteresEconomiques.CurrentItem

    End Sub

    Private Sub DgCriteresElevageMouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles dgCriteresElevage.MouseDoubleClick

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' A double-click opens the same panels as BeginningEdit for codes 4 and 5, in any column.
        Dim critere As Object = e.OriginalSource.DataContext
        If IsNothing(critere) = False Then
            If critere.Code_critere = 4 Then grdSaisieEnvironnement.Visibility = Visibility.Visible
            If critere.Code_critere = 5 Then grdSaisiePotentiel.Visibility = Visibility.Visible
        End If
    End Sub

    Private Sub DgCriteresElevageMouseUp(sender As Object, e As MouseButtonEventArgs) Handles dgCriteresElevage.MouseUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' Only clicks that land on a Border toggle a value. Clicks on other elements of the
            ' grid are ignored.
            If Not TypeOf e.OriginalSource Is Border Then Exit Sub

            Dim critere As Object = e.OriginalSource.DataContext
            If IsNothing(critere) = False Then
                If TypeOf critere Is TableauCriteresProduction Then

                    If critere.EstCheckBox Then
                        ' For checkbox-style criteria, any nonzero value counts as checked. A
                        ' value of "2" becomes 0, and an empty value becomes 1.
                        If Val(critere.Valeur) = 0 Then
                            critere.Valeur = 1
                        Else
                            critere.Valeur = 0
                        End If

                    End If
                End If
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub


    Private Sub DgCriteresElevageSelectedCellsChanged(ByVal sender As Object, ByVal e As SelectedCellsChangedEventArgs) Handles dgCriteresElevage.SelectedCellsChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        currentCritereCell = dgCriteresElevage.CurrentItem
    End Sub

#End Region

    ''' <summary>
    ''' MiseAJourAffichageBoutonAction may hide the save button. Its visibility is recorded before
    ''' that call and restored after, so switching panels does not lose the pending-save indicator.
    ''' </summary>
    Private Sub GridIsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles grdSurface.IsVisibleChanged, grdStock.IsVisibleChanged, grdCriteres.IsVisibleChanged, grdRations.IsVisibleChanged, grdEpuisettes.IsVisibleChanged, grdITK.IsVisibleChanged, grdListe.IsVisibleChanged, grdFiche.IsVisibleChanged, grdEvremexAtelier.IsVisibleChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim showEnregistrer As Boolean = False
        If ucBandeauButtons.btnEnregistrer.Visibility = Visibility.Visible Then showEnregistrer = True
        MiseAJourAffichageBoutonAction()
        If showEnregistrer Then ucBandeauButtons.AfficherBtnEnregistrer()
    End Sub


    Private Sub GridAtelierIsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles grdProdAtelier.IsVisibleChanged, grdProduction.IsVisibleChanged, grdRace.IsVisibleChanged, grdSystemes.IsVisibleChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Acts only when the sender's Visibility is Visible. Lists are rebuilt in cascade order:
        ' ateliers from systems first, then productions or breeds from the refreshed ateliers.
        If sender.Visibility = Visibility.Visible Then
            If sender.Equals(grdProdAtelier) Then
                lvAteliers.ItemsSource = ViewModel.ModifierListeAtelier(lvAteliers.ItemsSource, lvSystemes.ItemsSource)
            End If
            If sender.Equals(grdProduction) Then
                lvAteliers.ItemsSource = ViewModel.ModifierListeAtelier(lvAteliers.ItemsSource, lvSystemes.ItemsSource)
                lvProductions.ItemsSource = ViewModel.ModifierListeProduction(lvProductions.ItemsSource, lvAteliers.ItemsSource)
            End If

            If sender.Equals(grdRace) Then
                lvAteliers.ItemsSource = ViewModel.ModifierListeAtelier(lvAteliers.ItemsSource, lvSystemes.ItemsSource)
                lvProdRace.ItemsSource = ViewModel.ModifierListeRaces(lvProdRace.ItemsSource, lvAteliers.ItemsSource)
            End If
        End If
    End Sub

End Class
