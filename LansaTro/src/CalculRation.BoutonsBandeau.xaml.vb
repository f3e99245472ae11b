' Handles the ration page's ribbon buttons and its production choice. It shows the comment panels
' of the selected print model, reloads the page when the production changes, prints according to
' the current step, and opens the bilan, plan, alternative-ration and comparison pages in modal
' WindowVide dialogs. A production change runs from the event handler into the parameterless
' overload, which clears dependent choices and reloads the page in a fixed order.
' ChangementParametreEtape2 is set during that reload so that VerifierSuppressionRationAlternative
' stays silent. Errors are logged through Logger, and the mouse cursor is set back to the arrow.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Reflection
Imports CaltalinClass
Imports System.Windows.Input

Partial Public Class CalculRation
    Inherits Page

    ''' <summary>
    ''' Shows grdCommentaire only when the print model selected in cboChoixImpression has
    ''' ModeleBouton rows with button code 2 for the same model, user and user-region codes. Each
    ''' row's No_page reveals one panel. For example, rows with No_page 0 and 2 show ucComment1 and
    ''' ucComment3 and leave ucComment2 hidden. Any other No_page value reveals nothing.
    ''' </summary>
    Private Sub ValiderDisponibiliteCommentaire()
        Call Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' SelectedItem is converted implicitly to Modele; with no selection the grid is hidden
        ' below.
        Dim curmodele As Modele = cboChoixImpression.SelectedItem

        Try
            If Not IsNothing(curmodele) Then
                Dim listeModeleComments As List(Of ModeleBouton) = (From source In db.ModeleBouton
                                                                    Where source.Code_modele = curmodele.Code_modele _
                                                                        And source.Code_user = curmodele.Code_user _
                                                                        And source.Code_region_user = curmodele.Code_region_user _
                                                                        And source.Code_bouton = 2).ToList()


                If listeModeleComments.Count > 0 Then
                    grdCommentaire.Visibility = Windows.Visibility.Visible
                    ' All three panels are hidden first, so only the pages listed by the query end
                    ' up visible, even after a model that showed more.
                    ucComment1.Visibility = Windows.Visibility.Hidden
                    ucComment2.Visibility = Windows.Visibility.Hidden
                    ucComment3.Visibility = Windows.Visibility.Hidden

                    For Each modele In listeModeleComments
                        Select Case modele.No_page
                            Case 0
                                ucComment1.Visibility = Windows.Visibility.Visible
                            Case 1
                                ucComment2.Visibility = Windows.Visibility.Visible
                            Case 2
                                ucComment3.Visibility = Windows.Visibility.Visible
                        End Select
                    Next

                    ' The ration's comment list is replaced by an empty one before the three
                    ' controls are initialised with page indexes 0 to 2. All three are initialised
                    ' even when hidden.
                    RationEnCours.ListeCommentaires = New List(Of CommentaireCalcul)
                    ucComment1.Init(RationEnCours, 0, curmodele)
                    ucComment2.Init(RationEnCours, 1, curmodele)
                    ucComment3.Init(RationEnCours, 2, curmodele)
                Else
                    grdCommentaire.Visibility = Windows.Visibility.Hidden
                End If
            Else
                grdCommentaire.Visibility = Windows.Visibility.Hidden
            End If
        Catch ex As Exception
            ' A failure in the query or in Init is logged and the log is sent, then the grid is
            ' hidden so no half-built comment area stays on screen.
            Call EcritLog(ex.Message)
            Call EnvoieLog(True)
            grdCommentaire.Visibility = Windows.Visibility.Hidden
        End Try
    End Sub

    ''' <summary>
    ''' Serves both the combo change and RationEnCours.ProductionChanged. The previous production
    ''' code is read before ProductionX is replaced, so the test below compares old and new. For
    ''' example, going from 3 to 5 triggers the full reload, while a repeat of the same production
    ''' only runs ChangerProduction and the image refresh.
    ''' </summary>
    Private Sub CboChoixProductionSelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboChoixProduction.SelectionChanged, RationEnCours.ProductionChanged
        Call Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        If Not IsNothing(cboChoixProduction.SelectedItem) Then
            Call EcritLog(DirectCast(cboChoixProduction.SelectedItem, Production).Nom)
            Dim codeProductionActuelle As Integer = Val(RationEnCours.Code_production)
            RationEnCours.ProductionX = cboChoixProduction.SelectedItem
            RationEnCours.ChangerProduction()
            If (DirectCast(cboChoixProduction.SelectedItem, Production).Code_production <> codeProductionActuelle) Then
                Call CboChoixProductionSelectionChanged()
            End If
        End If
        ' Images are refreshed even when nothing is selected.
        Call MisAJourAffichageImages()
    End Sub

    ''' <summary>
    ''' Full reload after a production change. Niveau, Race, TypeRation and Phase are cleared
    ''' because they belong to the old production. The environment, GMQ, dispersion, actions,
    ''' corrections, ideal system, print list and criteria are then reloaded in this order.
    ''' </summary>
    Private Sub CboChoixProductionSelectionChanged()
        Call Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        If Not IsNothing(cboChoixProduction.SelectedItem) Then
            Call EcritLog(DirectCast(cboChoixProduction.SelectedItem, Production).Nom)
            ' While this flag is True, VerifierSuppressionRationAlternative returns without
            ' asking, so combos refreshed during the reload raise no prompt.
            ChangementParametreEtape2 = True

            RationEnCours.ProductionX = DirectCast(cboChoixProduction.SelectedItem, Production)
            RationEnCours.NiveauX = Nothing
            RationEnCours.RaceX = Nothing
            RationEnCours.TypeRationX = Nothing
            RationEnCours.PhaseX = Nothing

            menuProductionView.ChangerProduction()
            ChargerEnvironnementEleveur(True)
            RafraichitGMQ()
            AfficheDispersionElevee()
            ChargerListeActionsCalcul()

            ' While a saved calculation is loading, its ideal system is kept. Otherwise the ideal
            ' system is cleared before InitialiserCorrections, so corrections restart from the new
            ' production.
            If Not RationEnCours.ChargementCalcul Then
                RationEnCours.CorrectionViewModel.IdealSystem = Nothing
            End If
            RationEnCours.InitialiserCorrections()
            AfficheIdealSystem()
            ChargerListeImpression()
            RafraichitListeCriteres(True)

            ' The flag is reset before the check below, so the production change itself can still
            ' ask about the alternative ration.
            ChangementParametreEtape2 = False

            VerifierSuppressionRationAlternative(cboChoixProduction)
            AfficheProjetData()
        End If
        Call MisAJourAffichageImages()
    End Sub

    ''' <summary>
    ''' Asks whether to drop the alternative ration after a base-ration parameter changes. It asks
    ''' only when VERSION_TEST is set or a fixed cut-off date has passed, outside the reload,
    ''' outside the loading of a saved calculation, and when an alternative exists. A change on the
    ''' Niveau, Race, TypeRationVL or Phase combo returns without asking while the matching ...Vide
    ''' flag is set.
    ''' </summary>
    Private Sub VerifierSuppressionRationAlternative(sender As Object)
        Call Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        If VERSION_TEST Or DateTime.Now > New DateTime(2015, 7, 1) Then

            If Not ChangementParametreEtape2 Then

                If Not RationEnCours.ChargementCalcul Then
                    If Not IsNothing(RationEnCours.RationAlternative) Then

                        If sender.Equals(cboNiveau) AndAlso NiveauVide Then
                            Return
                        ElseIf sender.Equals(cboRace) AndAlso RaceVide Then
                            Return
                        ElseIf sender.Equals(cboTypeRationVL) AndAlso TypeRationVide Then
                            Return
                        ElseIf sender.Equals(cboPhase) AndAlso PhaseVide Then
                            Return
                        End If

                        If MsgBox(Traduire("Vous venez de modifier la production de la ration de base, voulez-vous supprimer la ration alternative précédemment définie ?"), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                            ' Both values are reset together, so BtnComparaisonClick never sees a
                            ' permutation without an alternative ration from this path.
                            RationEnCours.RationAlternative = Nothing
                            RationEnCours.PermutationEffectuee = False
                        End If
                    End If
                End If
            End If
        End If
    End Sub

#Region "Impression"

    ''' <summary>
    ''' With the Icownic flag, steps 4 and any step other than 4.5 and 9 print the page through
    ''' ImprimerPageIcownic. Step 4.5 prints and then moves the ration to step 9. Step 9 prints the
    ''' chosen model. Without the flag, only steps 8.5 and 9 print anything.
    ''' </summary>
    Private Sub BtnImprimerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnImprimerClick
        Call Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            Select Case RationEnCours.EtapeEnCours.Numero
                Case 4
                    Call ImprimerPageIcownic()
                Case 4.5
                    Call ImprimerPageIcownic()
                    ' After printing at step 4.5, the ration jumps to step 9, and InitNewEtape
                    ' rebuilds the page for it.
                    RationEnCours.SetEtapeByNumero(9)
                    Call InitNewEtape()
                Case 9
                    Try
                        Select Case RationEnCours.EtapeEnCours.Numero
                            Case 9
                                If Not IsNothing(cboChoixImpression.SelectedItem) Then
                                    Try
                                        Call Impression.ImprimerModele(RationEnCours)
                                    Catch ex As Exception
                                        Call Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
                                        Mouse.OverrideCursor = Cursors.Arrow
                                    End Try
                                End If
                            Case Else
                                Call ImprimerPageIcownic()
                        End Select
                    Catch ex As Exception

                    End Try
                Case Else
                    Call ImprimerPageIcownic()
            End Select
        Else
            Try
                Select Case RationEnCours.EtapeEnCours.Numero
                    ' Step 8.5 prints only once dgComposition2019 has an ItemsSource.
                    ' ImpressionRationnement receives the ration, its TableauRationnement and the
                    ' bilan list before Imprimer runs.
                    Case 8.5
                        If Not IsNothing(ucComplementationBE.dgComposition2019.ItemsSource) Then
                            Try
                                Dim impression As New ImpressionRationnement()
                                impression.SetRation(RationEnCours)
                                impression.SetTableauRationnement(RationEnCours.TableauRationnement)
                                impression.SetBilanRationnement(RationEnCours.TableauRationnement.ListeBilan)
                                impression.Imprimer("", True)
                            Catch ex As Exception
                                Call Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
                                Mouse.OverrideCursor = Cursors.Arrow
                            End Try
                        End If
                    Case 9
                        ' Nothing is printed until a print model is chosen in cboChoixImpression.
                        If Not IsNothing(cboChoixImpression.SelectedItem) Then
                            Try
                                Call Impression.ImprimerModele(RationEnCours)
                            Catch ex As Exception
                                Call Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
                                ' The cursor override is set back to the arrow after a failure, so
                                ' no cursor set during printing stays on the page.
                                Mouse.OverrideCursor = Cursors.Arrow
                            End Try
                        End If
                End Select
            Catch ex As Exception
                Call Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
                Mouse.OverrideCursor = Cursors.Arrow
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Outside Icownic, step 4.5 prints fileNameImpressionEtape45 and every other step prints
    ''' fileNameImpressionEtape78. InitialiserImpression must return True before ImpressionEtape45
    ''' prints that file; on False the method leaves without printing.
    ''' </summary>
    Private Sub BtnImprimerEtape4Click(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnImprimerEtape4Click
        Call Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            Try
                Call ImprimerPageIcownic()
            Catch ex As Exception
                Call Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
                Mouse.OverrideCursor = Cursors.Arrow
            End Try
        Else
            Try
                Dim fileNameImpression As String
                If RationEnCours.EtapeEnCours.Numero = 4.5 Then
                    fileNameImpression = fileNameImpressionEtape45
                Else
                    fileNameImpression = fileNameImpressionEtape78
                End If
                If Not InitialiserImpression(fileNameImpression, False) Then Exit Sub
                Dim impression As New ImpressionEtape45()
                impression.SetFileName(fileNameImpression)
                impression.Imprimer("", True)
            Catch ex As Exception
                Call Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
                Mouse.OverrideCursor = Cursors.Arrow
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Prepares fileNameImpressionEtapeIcownic with InitialiserImpression and prints it with
    ''' ImpressionEtape45. Outside step 9, InitialiserImpression runs again before printing. A False
    ''' from either call stops the method without printing.
    ''' </summary>
    Private Sub ImprimerPageIcownic()
        Call Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        Try
            If Not InitialiserImpression(fileNameImpressionEtapeIcownic, True) Then Exit Sub
            Dim impression As New ImpressionEtape45()
            impression.SetFileName(fileNameImpressionEtapeIcownic)
            If Not RationEnCours.EtapeEnCours.Numero = 9 Then
                If Not InitialiserImpression(fileNameImpressionEtapeIcownic, True) Then Exit Sub
            End If
            impression.Imprimer("", True)
        Catch ex As Exception
            Call Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
            Mouse.OverrideCursor = Cursors.Arrow
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' PUBLICATION_CDC_NOV_2018 chooses Rationnement2019 over Rationnement. Either one is
    ''' initialised with this page and the current ration, hosted in a WindowVide owned by the main
    ''' window, and shown modally, so the method returns only once that window closes.
    ''' </summary>
    Private Sub BtnBilanRationnementClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnBilanRationnementClick
        Call Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        If PUBLICATION_CDC_NOV_2018 Then
            Dim rationnement As New Rationnement2019()
            Dim newwindow As New WindowVide()
            newwindow.Owner = MyMainWindow
            newwindow.Content = rationnement
            rationnement.Init(Me, RationEnCours)
            newwindow.ShowDialog()
        Else
            Dim rationnement As New Rationnement()
            Dim newwindow As New WindowVide()
            newwindow.Owner = MyMainWindow
            newwindow.Content = rationnement
            rationnement.Init(Me, RationEnCours)
            newwindow.ShowDialog()
        End If

    End Sub

    ''' <summary>
    ''' Opens a second CalculRation set up by InitRationFinEngraissement from the current ration.
    ''' InitParent hands the page its hosting window before ShowDialog.
    ''' </summary>
    Private Sub BtnPlanRationnementClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnPlanRationnementClick
        Call Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        Dim newfinenglist As New CalculRation()
        newfinenglist.InitRationFinEngraissement(RationEnCours)

        Dim newwindow As New WindowVide()
        newwindow.Owner = MyMainWindow
        newwindow.Content = newfinenglist
        newfinenglist.InitParent(newwindow)
        newwindow.ShowDialog()

    End Sub

    ''' <summary>
    ''' Reached from both the Icownic button and the ribbon. The new CalculRation receives the
    ''' current ration and this page, then opens modally in the same way as the plan.
    ''' </summary>
    Private Sub BtnRationAlternativeClick(sender As Object, e As RoutedEventArgs) Handles btnRationAlternativeIcownic.Click, ucBandeauButtons.BtnRationAlternativeClick
        Call Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        Dim newwindowCalcul As New CalculRation()
        newwindowCalcul.InitRationAlternative(RationEnCours, Me)

        Dim newwindow As New WindowVide()
        newwindow.Owner = MyMainWindow
        newwindow.Content = newwindowCalcul
        newwindowCalcul.InitParent(newwindow)
        newwindow.ShowDialog()
    End Sub

    ''' <summary>
    ''' Works in three phases: it rebuilds a permuted alternative ration that was loaded from a
    ''' saved calculation, copies cumulated quantities into the current step's product list, then
    ''' opens the comparison page.
    ''' </summary>
    Private Sub BtnComparaisonClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnComparaisonClick
        Call Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        Try
            ' The rebuild follows the base ration's settings. Criteria come from its period, type
            ' and bi-phase choice, and actions from the alternative's own Code_calcul. Corrections
            ' and steps are cloned, products are loaded, and indicators are cloned. The step with
            ' code 1 becomes current, the content is loaded, and then the links, flags and shared
            ' settings are set. RecalculeTout runs last, once every input is in place.
            If RationEnCours.PermutationEffectuee Then
                If RationEnCours.RationAlternative.ChargementCalcul Then
                    Mouse.OverrideCursor = Cursors.Wait
                    RationEnCours.RationAlternative.CriteresViewModel.ChargerCriteres(False,
                                                                                      RationEnCours.PeriodeEngraissementViewModel,
                                                                                      RationEnCours.CritereTypeRationChoisi,
                                                                                      RationEnCours.RationBiPhase)
                    RationEnCours.RationAlternative.CriteresViewModel.ChargerCriteresEconomiques(False,
                                                                                      RationEnCours.PeriodeEngraissementViewModel)
                    RationEnCours.RationAlternative.CriteresViewModel.ChargerCriteresElevage(False)

                    RationEnCours.RationAlternative.ActionCalculViewModel.ChargerActionsSauvegardees(RationEnCours.RationAlternative.Code_calcul)
                    RationEnCours.RationAlternative.ActionCalculViewModel.InitValeursActionCalcul()

                    RationEnCours.RationAlternative.CorrectionViewModel = DirectCast(RationEnCours.CorrectionViewModel.Clone(), CorrectionViewModel)
                    ' After the clone, CorrectionsCalcul is assigned again from the base ration's
                    ' CorrectionViewModel.
                    RationEnCours.RationAlternative.CorrectionViewModel.CorrectionsCalcul = RationEnCours.CorrectionViewModel.CorrectionsCalcul
                    'On clone la liste des étapes pour éviter de la modifier (cela évite notamment de modifier la liste des producitns de la ration de base !!!
                    RationEnCours.RationAlternative.ListeEtapesCalcul = CloneListe(Of EtapeCalcul)(RationEnCours.ListeEtapesCalcul)

                    RationEnCours.RationAlternative.InitialiserProduitsCalcul()
                    RationEnCours.RationAlternative.ChargerProduitsCalcul()
                    RationEnCours.RationAlternative.IndicateurViewModel = DirectCast(CloneObjet(RationEnCours.IndicateurViewModel), IndicateursViewModel)
                    RationEnCours.RationAlternative.IndicateurEconomiqueViewModel = DirectCast(CloneObjet(RationEnCours.IndicateurEconomiqueViewModel), IndicateursEconomiquesViewModel)
                    ' SingleOrDefault gives Nothing when no step has code 1 and throws if several
                    ' do; a throw lands in the Catch below.
                    RationEnCours.RationAlternative.EtapeEnCours = (From source In RationEnCours.RationAlternative.ListeEtapesCalcul
                                                                    Where source.Code_etape_calcul = 1).SingleOrDefault()
                    RationEnCours.RationAlternative.ChargerContenuRation()
                    RationEnCours.RationAlternative.RationParent = RationEnCours
                    RationEnCours.RationAlternative.PrixLitre = RationEnCours.RationAlternative.IndicateurViewModel.GetPrixLitre(RationEnCours.RationAlternative.PrixLitre)
                    RationEnCours.RationAlternative.EcranRationAlternative = True
                    ' ChargementCalcul is turned off, so later comparisons skip this rebuild.
                    RationEnCours.RationAlternative.ChargementCalcul = False
                    RationEnCours.RationAlternative.CorrectionViewModel.IdealSystem = RationEnCours.CorrectionViewModel.IdealSystem
                    RationEnCours.RationAlternative.CorrectionViewModel.MethodeAdditive = RationEnCours.CorrectionViewModel.MethodeAdditive
                    RationEnCours.RationAlternative.PeriodeEngraissementViewModel = RationEnCours.PeriodeEngraissementViewModel
                    RationEnCours.RationAlternative.RecalculeTout()
                    Mouse.OverrideCursor = Cursors.Arrow
                End If
            End If
        Catch ex As Exception
            ' A rebuild failure is logged without a message box and the cursor is reset; the
            ' comparison window still opens.
            Call Logger.ErrorWithoutMessage(ex, MethodInfo.GetCurrentMethod)
            Mouse.OverrideCursor = Cursors.Arrow
        End Try

        Try
            ' For each cumulated product, Quantite_MS and Quantite_MB are copied to the product in
            ' ListeProduitCalcul with the same Code_produit and Code_groupe_produit. A product
            ' without a match is skipped. A duplicate match makes SingleOrDefault throw, which is
            ' logged and stops the remaining copies.
            If Not IsNothing(RationEnCours) AndAlso Not IsNothing(RationEnCours.EtapeEnCours) AndAlso Not IsNothing(RationEnCours.EtapeEnCours.Donnees) AndAlso Not IsNothing(RationEnCours.EtapeEnCours.Donnees.ListeProduitCumulee) Then
                For Each curproduitcalcul As ProduitCalcul In RationEnCours.EtapeEnCours.Donnees.ListeProduitCumulee
                    Dim curproduitcalcul2 As ProduitCalcul = (From source In RationEnCours.EtapeEnCours.Donnees.ListeProduitCalcul
                                                              Where source.Code_produit = curproduitcalcul.Code_produit _
                                                                And source.Code_groupe_produit = curproduitcalcul.Code_groupe_produit
                                                              Select source).SingleOrDefault()
                    If Not IsNothing(curproduitcalcul2) Then
                        curproduitcalcul2.Quantite_MS = curproduitcalcul.Quantite_MS
                        curproduitcalcul2.Quantite_MB = curproduitcalcul.Quantite_MB
                    End If
                Next
            End If
        Catch ex As Exception
            Call Logger.ErrorWithoutMessage(ex, MethodInfo.GetCurrentMethod)
        End Try

        ' Declared As Object, so the Init calls below are late-bound and work for both
        ' ComparaisonIcownic and Comparaison.
        Dim newwindowCalcul As Object
        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            newwindowCalcul = New ComparaisonIcownic()
        Else
            newwindowCalcul = New Comparaison()
        End If

        ' Without a permutation, the parent ration is compared with the current one. After a
        ' permutation, the current ration is compared with its alternative, and the extra True
        ' argument is passed.
        If Not RationEnCours.PermutationEffectuee Then
            newwindowCalcul.Init(RationEnCours.RationParent, RationEnCours, Me)
        Else
            newwindowCalcul.Init(RationEnCours, RationEnCours.RationAlternative, Me, True)
        End If

        Dim newwindow As New WindowVide()
        newwindow.Owner = MyMainWindow
        newwindow.Content = newwindowCalcul
        newwindow.ShowDialog()
    End Sub

End Class
