Imports System.ComponentModel
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input

Partial Public Class CalculRation
    Inherits Page

    Private Sub RafraichitTypeRation()
        ' Détermine si le JB peut avoir une ration entrées protéines ou non.

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Hidden first, so the warning shows only when this pass locks the combo.
        txtAvertissementJB.Visibility = Visibility.Collapsed
        ' Protection en cas de multiclic sur le bouton
        RationEnCours.CritereTypeRationChoisi = True
        ' SingleOrDefault throws if more than one criterion has code 19. When there is none, crit
        ' is Nothing and the whole method does nothing beyond hiding the warning.
        Dim crit = RationEnCours.CriteresViewModel.ListeCalculCritere.Where(Function(critere) critere.Code_critere = 19).SingleOrDefault()

        If Not (IsNothing(cboTypeRation.SelectedItem)) And Not (IsNothing(crit)) Then
            crit.IndexTypeRation = cboTypeRation.SelectedIndex
        Else
            If Not (IsNothing(crit)) Then
                ' The combo is set back from the stored index only while a saved calculation is
                ' loading. Otherwise an empty selection is left empty.
                If RationEnCours.ChargementCalcul Then
                    cboTypeRation.SelectedIndex = crit.IndexTypeRation
                End If

            End If
        End If
        If Not (IsNothing(crit)) Then
            If RationEnCours.Code_production = 20 Then
                crit.TypeRationDisponible = True        ' Par defaut l'indicateur qui determine si la ration est permise est à vrai
                If (Not IsNothing(RationEnCours.RationFinEngraissement)) Or (Not IsNothing(RationEnCours.RationAlternative)) Then
                    crit.TypeRationDisponible = False   ' Les rations EngFin ou Rationalternative ne peuvent pas etre de type entrées protéines
                End If
                ' With no type selected, the combo stays available even for EngFin or alternative
                ' rations. This overrides the rule just above.
                If IsNothing(cboTypeRation.SelectedItem) Then
                    crit.TypeRationDisponible = True
                Else

                    'ici il faut recuper la valeur de l'étape

                    Dim et4 As EtapeCalcul = RationEnCours.ListeEtapesCalcul.Where(Function(et) et.Numero = 4).SingleOrDefault
                    If Not IsNothing(et4) Then
                        If Not (IsNothing(et4.Donnees.ListeProduitCumulee.Count)) Then
                            ' Step 5 is checked only when step 4 has no products, and step 6 only
                            ' when steps 4 and 5 are both empty. A product in any of the three
                            ' locks the ration type.
                            Select Case et4.Donnees.ListeProduitCumulee.Count
                                Case Is <> 0 ' 0
                                    crit.TypeRationDisponible = False ' On empéche la premiere boucle
                                Case Else
                                    Dim et5 As EtapeCalcul = RationEnCours.ListeEtapesCalcul.Where(Function(et) et.Numero = 5).SingleOrDefault
                                    If Not IsNothing(et5) Then
                                        If Not (IsNothing(et5.Donnees.ListeProduitCumulee.Count)) Then
                                            Select Case et5.Donnees.ListeProduitCumulee.Count
                                                Case Is <> 0 ' 0/0
                                                    crit.TypeRationDisponible = False ' On empéche la premiere boucle
                                                Case Else
                                                    ' on doit aussi calculer et6 
                                                    Dim et6 As EtapeCalcul = RationEnCours.ListeEtapesCalcul.Where(Function(et) et.Numero = 6).SingleOrDefault
                                                    If Not IsNothing(et6) Then
                                                        If Not (IsNothing(et6.Donnees.ListeProduitCumulee.Count)) Then
                                                            Select Case et6.Donnees.ListeProduitCumulee.Count
                                                                Case Is <> 0 ' 0/0/0
                                                                    crit.TypeRationDisponible = False ' On empéche la premiere boucle
                                                            End Select
                                                        End If
                                                    End If
                                            End Select
                                        End If
                                    End If
                            End Select
                        End If

                    End If
                End If

                ' Activation ou desactivation de la combobox Type de ration
                If crit.TypeRationDisponible Then
                    cboTypeRation.IsEnabled = True
                Else
                    cboTypeRation.IsEnabled = False
                    txtAvertissementJB.Visibility = Visibility.Visible
                End If
            Else ' Lorsque la production n'est pas JB => cboTypeRation.SelectedIndex = 0
                ' For any other production, the combo is forced back to the first type.
                cboTypeRation.SelectedIndex = 0
            End If
        End If
    End Sub

    Private Sub ChkRationDataChecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkRationData.Checked
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Checked can be raised while the XAML is still loading, before stpDateApplication exists.
        If Not IsNothing(stpDateApplication) Then stpDateApplication.Visibility = Visibility.Visible
    End Sub

    Private Sub ChkRationDataUnchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkRationData.Unchecked
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Same guard as for Checked.
        If Not IsNothing(stpDateApplication) Then stpDateApplication.Visibility = Visibility.Collapsed
    End Sub

    Private Sub TxtDateApplicationLostFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles txtDateApplication.LostFocus
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' A valid date is rewritten in the current culture's date format. Any other text is
        ' cleared.
        If IsDate(txtDateApplication.Text) Then
            txtDateApplication.Text = CDate(txtDateApplication.Text)
        Else
            txtDateApplication.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Permet d'exporter la ration en cours vers PMS
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks> 
    Private Sub BtnBasculePMSClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnBasculePMSClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim strMessagePMS = TraitementChaines.Traduire("Voulez-vous vraiment convertir cette ration de 'MAT' vers 'PMS' ?")
        If MessageBox.Show(strMessagePMS, Declarations.NOM_APPLI, MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
            Dim strMessage As String = TraitementChaines.Traduire("Voullez-vous conserver la ration initiale (elle sera automatiquement archivée) ?")
            If MessageBox.Show(strMessage, Declarations.NOM_APPLI, MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                Dim idCalc = RationEnCours.Code_calcul
                ' The copy name is the start of the name plus "_MAT", 50 characters at most. For
                ' example, "Ration hiver" becomes "Ration hiver_MAT". If that name is taken, it
                ' becomes "Ration hiver1_MAT", then "Ration hiver2_MAT".
                Dim nomCalcul As String = Left(RationEnCours.Nom, 46) & "_MAT"
                Dim nomInitial = RationEnCours.Nom
                Dim sauve As Boolean = False
                Dim i As Integer = 1
                ' The breeder's list is reloaded on every pass. The loop ends only when the
                ' candidate name is not used by any of that breeder's rations.
                While Not sauve
                    Dim lstCalculs As List(Of Calcul) = CalculRepository.GetListeCalculByEleveur(RationEnCours.Code_eleveur)
                    If (lstCalculs.Any(Function(selection As Calcul) selection.Nom = nomCalcul)) Then
                        nomCalcul = Left(RationEnCours.Nom, 45) & i & "_MAT"
                        i = i + 1
                    Else
                        sauve = True
                    End If
                End While


                ' Name and archive flags are changed only for the archived save, then restored on
                ' the ration being converted.
                RationEnCours.Nom = nomCalcul

                RationEnCours.Archive = True
                RationEnCours.Date_archivage = Date.Now()
                SauvegarderRation()

                RationEnCours.Nom = nomInitial
                RationEnCours.Archive = False
                RationEnCours.Date_archivage = Nothing

                ' The protein system is switched only after the archived save, so the archived
                ' copy keeps its MAT values.
                RationEnCours.CorrectionViewModel.CorrectionsCalcul.SystemeProteique = SystemeProteique.PMS
                RationEnCours.RecalculeTout()

                ' When the user is on step 7 or 8, that step is re-initialised after the
                ' recalculation.
                If RationEnCours.EtapeEnCours.Numero = 7 Or RationEnCours.EtapeEnCours.Numero = 8 Then
                    InitialiserEtape7(False)
                End If

                ' The codes of the ration and of its linked rations are zeroed after the archived
                ' save. The second save then does not carry the codes of the archived copy.
                RationEnCours.Code_calcul = 0
                RationEnCours.Code_calcul_prec = 0
                RationEnCours.Code_calcul_fin = 0
                If Not IsNothing(RationEnCours.RationAlternative) Then
                    RationEnCours.RationAlternative.Code_calcul = 0
                End If
                If Not IsNothing(RationEnCours.RationFinEngraissement) Then
                    RationEnCours.RationFinEngraissement.Code_calcul = 0
                End If

                SauvegarderRation()
            Else
                RationEnCours.CorrectionViewModel.CorrectionsCalcul.SystemeProteique = SystemeProteique.PMS
                RationEnCours.RecalculeTout()

                If RationEnCours.EtapeEnCours.Numero = 7 Or RationEnCours.EtapeEnCours.Numero = 8 Then
                    InitialiserEtape7(False)
                End If

                SauvegarderRation()
            End If
            ' The button is hidden after either kind of conversion, but not when the first
            ' question is answered No.
            ucBandeauButtons.CacherBtnBasculePMS()
        End If
    End Sub

    ''' <summary>
    ''' Permet d'avoir un récapitulatif dans les logs de la ration en cours
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks> 
    Private Sub BtnLogClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnExcelClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim log As RecapLogger = New RecapLogger()
        log.LogRation(RationEnCours)

    End Sub

#Region "Menu popup Aide"

    ''' <summary>
    ''' Supprime le curseur souris de type interrogation quand la zone de texte de la cellule dg n est plus dans la dg
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DgCriteresProductionMouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles dgCriteresElevage.MouseLeave, dgCriteresProduction.MouseLeave
        Mouse.OverrideCursor = Nothing
    End Sub
    ''' <summary>
    ''' This handler has the same help lookup as the breeding criteria grid, but only for criterion
    ''' 8. It has no check-box filter and no THI panel.
    ''' </summary>
    Private Sub DgCboCriteresElevageMouseRightButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        'verification qu'on est sur le bon control: boutton classique of datagrid
        Dim b = e.OriginalSource.DataContext

        If Not IsNothing(b) Then
            'verifier qu'on est pas sur une ligne vide
            If (Not b.Equals(RationEnCours)) Then
                'verifier qu'on est sur une ligne de type critere
                If (TypeOf b Is CalculCritereElevage) Then
                    Select Case b.Code_critere_elevage
                        Case 8
                            'Aucun aide sur les autres criteres pour le moment
                            If RationEnCours.Code_production = 10 Then
                                FunctionsApplication.AfficheAppui(Declarations.Appuis.NEC, Me, RationEnCours.ProductionX, RationEnCours.ProductionX.AtelierX, 0, Nothing)
                            End If
                    End Select
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' clique droit dans le dgridview des critères d'élevage
    ''' si on clique sur une cellule critere dans le datagrid
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DgCriteresElevageMouseRightButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles dgCriteresElevage.MouseRightButtonDown
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        'verification qu'on est sur le bon control: boutton classique of datagrid
        Dim b = e.OriginalSource.DataContext

        If Not IsNothing(b) Then
            'verifier qu'on est pas sur une ligne vide
            If (Not b.Equals(RationEnCours)) Then
                'verifier qu'on est sur une ligne de type critere
                If (TypeOf b Is CalculCritereElevage) Then
                    'si la ligne est une check box, on ne fait rien
                    If b.EstCheckBox Then
                        Exit Sub
                    End If
                    Select Case b.Code_critere_elevage
                        ' Criterion 10 shows the THI panel.
                        Case 10
                            CacherBorders()
                            THIBorder.Visibility = Visibility.Visible
                            grdCriteresInfo.Visibility = Visibility.Visible
                        Case 8
                            'Aucun aide sur les autres criteres pour le moment
                            If RationEnCours.Code_production = 10 Then
                                FunctionsApplication.AfficheAppui(Declarations.Appuis.NEC, Me, RationEnCours.ProductionX, RationEnCours.ProductionX.AtelierX, 0, Nothing)
                            End If
                    End Select
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' clique droit dans le dgridview des critères de production
    ''' si on clique sur une cellule critere dans le datagrid
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DgCriteresMouseRightButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles dgCriteresProduction.MouseRightButtonDown
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        'verification qu'on est sur le bon control: boutton classique of datagrid
        Dim b = e.OriginalSource.DataContext
        ' Code_production can be unset. Leaving here avoids reading Value on the next line.
        If IsNothing(RationEnCours.Code_production) Then Exit Sub
        'Seulement pour les productions viandes 
        If Not {Declarations.CodesProductions.BLDL, Declarations.CodesProductions.BL2Mois, Declarations.CodesProductions.BLML, Declarations.CodesProductions.BLFL}.Contains(CType(RationEnCours.Code_production.Value, Declarations.CodesProductions)) Then Exit Sub

        If Not IsNothing(b) Then
            'verifier qu'on est pas sur une ligne vide
            If (Not b.Equals(RationEnCours)) Then
                'verifier qu'on est sur une ligne de type critere
                If (TypeOf b Is CalculCritere) Then
                    Select Case b.code_critere
                        ' Criteria 5 and 4 both show the ewe panel.
                        Case 5
                            CacherBorders()
                            BrebisBorder.Visibility = Visibility.Visible
                            grdCriteresInfo.Visibility = Visibility.Visible
                        Case 4
                            CacherBorders()
                            BrebisBorder.Visibility = Visibility.Visible
                            grdCriteresInfo.Visibility = Visibility.Visible
                    End Select
                End If
            End If
        End If


    End Sub

    ''' <summary>
    ''' All help panels and their container are hidden. Callers then show exactly one panel and the
    ''' container again.
    ''' </summary>
    Private Sub CacherBorders()
        PVBorder.Visibility = Visibility.Collapsed
        CIBorder.Visibility = Visibility.Collapsed
        BrebisBorder.Visibility = Visibility.Collapsed
        GMQBorder.Visibility = Visibility.Collapsed
        GMQBorder2019.Visibility = Visibility.Collapsed
        THIBorder.Visibility = Visibility.Collapsed
        grdCriteresInfo.Visibility = Visibility.Collapsed
    End Sub

#End Region

    ''' <summary>
    ''' Fermer la page
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub LblAccueilMouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lblAccueil.MouseLeftButtonUp
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        BtnFermerClick(lblAccueil, New RoutedEventArgs)
    End Sub


    ''' <summary>
    ''' Quand l'utilisateur change une des indications de production permise à l'accueil
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks> 
    Private Sub indiProductionPermise_PLChanged(sender As Object, e As RoutedEventArgs) Handles indiProductionPermise.PLChanged, ucProductionPermise.PLChanged
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        RationEnCours.InitialiserCriteres() 'Les critères ne doivent pas être écrasés
        RationEnCours.RecalculeTout()
    End Sub

    ''' <summary>
    ''' Quand l'utilisateur change l'action calcul
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub cboActionCalcul_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboActionCalcul.SelectionChanged
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        RationEnCours.ActionCalculViewModel.InitActionCalcul(cboActionCalcul.SelectedItem)
        RationEnCours.RecalculeTout()
    End Sub

    ''' <summary>
    ''' Clique sur un bouton du menu droit
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param> 
    ''' <remarks></remarks>
    Private Sub btnSupprimerAction_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnSupprimerAction.Click
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' When an item was selected, clearing the selection raises SelectionChanged.
        ' cboActionCalcul_SelectionChanged then runs with Nothing and the ration is recalculated.
        cboActionCalcul.SelectedItem = Nothing
        If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
            grdActionCalcul.Visibility = Windows.Visibility.Collapsed
            grdEffetZootechnique.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Clique sur un bouton du menu droit
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub btnAjouterEffetZootechnique_MouseRightButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles btnAjouterEffetZootechnique.MouseLeftButtonDown
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' The panels are swapped only when the button is active.
        If btnAjouterEffetZootechnique.IsActiv Then
            grdEffetZootechnique.Visibility = Windows.Visibility.Collapsed
            grdActionCalcul.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    Private Sub RationEnCours_ListeEtapesChanged(sender As Object, e As System.EventArgs) Handles RationEnCours.ListeEtapesChanged
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Collapsed first, so the tab stays hidden when no step 11, 13 or 16 is in the list.
        tbEtape7.Visibility = Windows.Visibility.Collapsed
        'cette methode permet de gerer l'affichage de l'etape 7.
        'l'etape 7 est affichee si au moins l'etape 11, 13 ou 16 est presente dans la liste des etapes
        If Not IsNothing(RationEnCours.ListeEtapesCalcul) Then
            If RationEnCours.ListeEtapesCalcul.Count > 0 Then
                For Each etape In RationEnCours.ListeEtapesCalcul
                    ' If the list holds both 11 or 13 and 16, the header of the last matching step
                    ' in list order wins.
                    If etape.Code_etape_calcul = 11 Or etape.Code_etape_calcul = 13 Then
                        tbEtape7.Visibility = Windows.Visibility.Visible
                        tbEtape7.Header = TraitementChaines.Traduire("Complémentation")
                    End If
                    If etape.Code_etape_calcul = 16 Then
                        tbEtape7.Visibility = Windows.Visibility.Visible
                        tbEtape7.Header = TraitementChaines.Traduire("Plan engraissement")
                    End If
                Next
            End If
        End If


    End Sub

    Public Function FermeturePage(bouton As Boolean) As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Set before any window is closed so that parentWindow_Closing does not run this method a
        ' second time. It is set back to False when the user refuses to abandon, which is the
        ' only path that returns False, and when the page goes back to step 4.5 instead of closing.
        fermeture = True
        If Not RationEnCours.EcranPlanRationnement And Not RationEnCours.EcranRationAlternative Then
            ' On step 1 the ration is dropped without asking for confirmation.
            If RationEnCours.EtapeEnCours.Numero = 1 Then
                RationEnCours = Nothing
                RationSource = Nothing
                ucProduitRation.dgRation.ItemsSource = Nothing
                ucComplementationBE.DataContext = Nothing
                ucComplementationVLMultipares.DataContext = Nothing
                ucComplementationVLPremipares.DataContext = Nothing
                If bouton Then
                    CType(Me.Parent, Window).Close()
                End If
            Else
                ' In Icownic, on steps 11, 13, 15 or 16, the user goes back to step 4.5 instead of
                ' being asked to abandon. This path still returns True, so a close started from
                ' the window itself goes ahead.
                If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic AndAlso (RationEnCours.EtapeEnCours.Code_etape_calcul = 11 Or RationEnCours.EtapeEnCours.Code_etape_calcul = 13 Or RationEnCours.EtapeEnCours.Code_etape_calcul = 15 Or RationEnCours.EtapeEnCours.Code_etape_calcul = 16) Then
                    RationEnCours.SetEtapeByNumero(4.5)
                    ValiderChangementEtape(True)
                    fermeture = False
                Else

                    If FunctionsApplication.MsgBox(TraitementChaines.Traduire("Etes-vous sûr de vouloir abandonner les calculs en cours ?"), vbYesNo, Declarations.NOM_APPLI_AFFICHAGE) = MsgBoxResult.Yes Then
                        ' Pending inserts, deletes and updates are dropped before the page is
                        ' reset or closed, so nothing from the abandoned calculation is written
                        ' later.
                        GestionBase.DiscardInsertsAndDeletes()
                        GestionBase.DiscardUpdates()
                        If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
                            Dim accueil = MenuIcownicView.Instance
                            accueil.CalculLance = False
                            If bouton Then
                                CType(Me.Parent, Window).Close()
                            End If
                        Else
                            RationEnCours = New Ration With {.EtapeEnCours = New EtapeCalcul}
                            RationSource = New Ration

                            ucProduitRation.dgRation.ItemsSource = Nothing
                            RationEnCours.InitialiserPremiereEtape()

                            cboNiveau.SelectedItem = Nothing
                            cboChoixProduction.SelectedItem = Nothing
                            cboRace.SelectedItem = Nothing
                            ucComplementationBE.DataContext = Nothing
                            ucComplementationVLMultipares.DataContext = Nothing
                            ucComplementationVLPremipares.DataContext = Nothing
                            cboActionCalcul.SelectedItem = Nothing
                            cboTypeRation.SelectedItem = Nothing
                            cboGMQ.ItemsSource = Nothing
                            cboTypeRationVL.SelectedItem = Nothing
                            dgCriteresConduite.ItemsSource = Nothing
                            dgCriteresProductionJB.ItemsSource = Nothing
                            dgPeriodeEngraissementJB.ItemsSource = Nothing
                            ucProduitRation.dgBilanRation.ItemsSource = Nothing
                            cboChoixImpression.SelectedItem = Nothing
                            cboChoixImpression.ItemsSource = Nothing
                            ucProduitRation.txtPourcentageRation.Text = ""
                            ViewModel = Nothing
                            ucPremiereEtape.RechargerPremiereEtape()

                            ' Déselection de tous le tabs
                            tbEtapesCalcul.SelectedIndex = RationEnCours.EtapeEnCours.Numero_tab
                            For Each litem As TabItem In {tbEtape1, tbEtape2, tbEtape4, tbEtape5, tbEtape6, tbEtape7, tbEtape8}
                                litem.IsEnabled = False
                            Next
                            tbEtape7.Visibility = Visibility.Collapsed

                            ' Only the tab selected above is enabled again.
                            tbEtapesCalcul.SelectedItem.IsEnabled = True

                            MiseAJourAffichageBoutonAction()
                            MiseAJoursAffichageIndicateurs()

                            ' Suppression des fichiers PDF enregistrés temporairement
                            If IO.File.Exists(fileNameImpressionEtape45) Then IO.File.Delete(fileNameImpressionEtape45)
                            If IO.File.Exists(fileNameImpressionEtape78) Then IO.File.Delete(fileNameImpressionEtape78)

                            ' Outside Icownic, the window closes only when the page was opened
                            ' from a breeder. Otherwise it stays open on a blank first step.
                            If ChargementDepuisEleveur Then
                                If bouton Then
                                    CType(Me.Parent, Window).Close()
                                End If
                            End If
                        End If

                    Else
                        fermeture = False
                        Return False
                    End If
                End If
            End If
        Else
            ' An alternative ration refreshes the banknote indicator of its parent page with the
            ' parent ration's data before closing.
            If RationEnCours.EcranRationAlternative Then
                'Impact onglet rapide et entrée
                CType(parentPage, CalculRation).indiBilletBanque.Rafraichit(RationEnCours.RationParent.EtapeEnCours.Donnees, RationEnCours.RationParent.CriteresViewModel.ListeCalculCritereEconomique, RationEnCours.RationParent.Code_production.Value, RationEnCours.RationParent, RationEnCours.RationParent.EcranRationAlternative Or RationEnCours.RationParent.EcranPlanRationnement)


                If bouton Then
                    CType(Me.Parent, Window).Close()
                End If
            Else
                If bouton Then
                    CType(Me.Parent, Window).Close()
                End If
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' The Closing event reaches this method only when closing did not start here. A refusal to
    ''' abandon cancels the close. Every other path returns True and lets the window close.
    ''' </summary>
    Private Sub parentWindow_Closing(sender As Object, e As CancelEventArgs) Handles parentWindow.Closing
        If fermeture = False Then
            If Not FermeturePage(False) Then
                e.Cancel = True
            End If
        End If
    End Sub

    Private Sub CalculRation_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Assigning the WithEvents field attaches parentWindow_Closing. Before Loaded, closing the
        ' window does not reach FermeturePage.
        parentWindow = Me.Parent
    End Sub

End Class
