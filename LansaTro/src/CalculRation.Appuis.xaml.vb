' Handles the side actions of the ration-calculation page: adding a product picked in the product
' picker, showing graphs in an overlay, choosing and printing a print model, and opening help on
' indicators. A picked product goes from ucListeProduits through
' RationEnCours.AjouterProduitCalcul into one of the product controls. The per-step refresh
' methods then rebuild the current step's product lists from those controls and call
' RecalculeTout. Graph overlays are opened by making a grid visible and disabling grdCalcul, and a
' click on the graph border closes them and re-enables it. Hovering an indicator sets an
' application-wide help cursor, and right-clicking it opens the matching help topic.
Imports System
Imports Torvoro.CWIcownic
Imports System.Drawing.Printing
Imports System.Printing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class CalculRation
    Inherits Page

#Region "Variables"

#End Region


    ''' <summary>
    ''' Adds the product picked in ucListeProduits to the current step: choice 1 is the fat-origin
    ''' slot, 2 the starch-origin slot and 3 the mineral slot. On step 5, the product already in the
    ''' slot is dropped first so the new one takes its place. The picked product ends up as two
    ''' objects, a current one and a cumulative copy, which go to the matching product control
    ''' before the step lists are rebuilt and the ration recalculated.
    ''' </summary>
    Private Sub UCListeProduitsValider(sender As Object, e As System.EventArgs) Handles ucListeProduits.Valider
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim ProduitArajouter As List(Of ProduitCalcul) = New List(Of ProduitCalcul)
        Dim listeProduitsActifs As List(Of Integer) = New List(Of Integer)
        ' The existing list is reused only on step number 5 when it already has products;
        ' otherwise ProduitArajouter stays an empty new list and nothing is removed.
        If RationEnCours.EtapeEnCours.Numero = 5 _
          AndAlso RationEnCours.EtapeEnCours.Donnees.ListeProduitCalcul.Count > 0 Then
            ' This is the step's own list, not a copy, so the Remove calls below change
            ' RationEnCours directly.
            ProduitArajouter = RationEnCours.EtapeEnCours.Donnees.ListeProduitCalcul
            If ucListeProduits.champChoixProduit = 1 Then  'Si c'est un produit d'origine gras'
                ' SingleOrDefault gives Nothing when no product has level 1, and Remove(Nothing)
                ' then simply returns False; two level-1 products would make it throw.
                Dim produitOrigineGras = (From source In ProduitArajouter
                                 Where source.Niveau = 1
                                 Select source).SingleOrDefault()
                ProduitArajouter.Remove(produitOrigineGras)
            Else
                ' Any choice other than 1 lands here and removes the level-2 product.
                Dim produitOrigineAmidon = (From source In ProduitArajouter
                                                 Where source.Niveau = 2
                                                 Select source).SingleOrDefault()

                ProduitArajouter.Remove(produitOrigineAmidon)
            End If
        End If


        If Not IsNothing(ProduitArajouter) Then
            ' The codes of the products left after the removal tell AjouterProduitCalcul which
            ' products are still active.
            listeProduitsActifs = (From item In ProduitArajouter Select item.Code_produit).ToList()
        End If


        Dim listeProduitACeJour As New List(Of ProduitCalcul)

        Dim listeProduitAajouter As List(Of ProduitExtended) = New List(Of ProduitExtended)
        ' Only the single picked product is wrapped for AjouterProduitCalcul, and it is looked up
        ' again by product code below.
        listeProduitAajouter.Add(New ProduitExtended() With {.Produit = ucListeProduits.resultatProduit})


        ' AjouterProduitCalcul receives the new product, the active codes and the remaining
        ' products, and returns the step's product list as it now stands.
        listeProduitACeJour = RationEnCours.AjouterProduitCalcul(listeProduitAajouter, listeProduitsActifs, ProduitArajouter)
        ' If the picked product's code appears more than once in the returned list,
        ' SingleOrDefault throws.
        Dim produitajouter = (From source In listeProduitACeJour
                                 Where source.Code_produit = ucListeProduits.resultatProduit.Code_produit
                                 Select source).SingleOrDefault()

        Dim produitCumuleAjouter As New ProduitCalcul

        ' A separate object filled by CopyFrom gives the control a current product and a
        ' cumulative product that can then change apart; both get the same Niveau below.
        produitCumuleAjouter.CopyFrom(produitajouter)


        ' Niveau tags the slot, 1 for fat origin and 2 for starch origin. The step-5 removal above
        ' searches for that tag on the next pick, so a product without it would not be replaced.
        ' The mineral choice sets no level.
        Select Case ucListeProduits.champChoixProduit
            Case = 1 'Origine Gras
                produitajouter.Niveau = 1
                produitCumuleAjouter.Niveau = 1
                ucProduit1.Init(produitajouter, produitCumuleAjouter)
            Case = 2
                produitajouter.Niveau = 2             'Origine Amidon
                produitCumuleAjouter.Niveau = 2
                ucProduit2.Init(produitajouter, produitCumuleAjouter)
            Case = 3
                ucMineral.Init(produitajouter, produitCumuleAjouter)
        End Select

        ' The fat and starch slots feed the step-5 lists and the mineral slot feeds the step-6
        ' lists, so each choice rebuilds only its own step's lists and recalculates.
        Select Case ucListeProduits.champChoixProduit
            Case 1, 2
                RafraichitListeProduitsEtape5()
            Case 3
                RafraichitListeProduitsEtape6()
        End Select

        ' Hides the picker grid and re-enables grdCalcul so the page accepts input again.
        grdListeProduitsEquilibre.Visibility = Windows.Visibility.Collapsed

        grdCalcul.IsEnabled = True
    End Sub


    ''' <summary>
    ''' Rebuilds the current step's cumulative and active product lists from the two product
    ''' controls, then recalculates. Entries with calculation-step code 7 are filtered out of the
    ''' old cumulative list and the products held by ucProduit1 and ucProduit2 are appended. The
    ''' active list ends up holding only those control products.
    ''' </summary>
    Private Sub RafraichitListeProduitsEtape5()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim listeProduitCumu As New List(Of ProduitCalcul)
        Dim listeProduitActif As New List(Of ProduitCalcul)
        Dim listeProduitInfo As List(Of ProduitExtended) = New List(Of ProduitExtended)

        For Each produit In RationEnCours.EtapeEnCours.Donnees.ListeProduitCumulee
            If produit.Code_etape_calcul <> 7 Then
                listeProduitCumu.Add(produit)
            End If
        Next

        ' A control with no DataContext has no product and adds nothing. Otherwise its DataContext
        ' goes to the cumulative list, its produitEnCours to the active list and its ProduitX to
        ' the info list.
        If Not IsNothing(ucProduit1.DataContext) Then
            listeProduitCumu.Add(DirectCast(ucProduit1.DataContext, ProduitCalcul))
            listeProduitActif.Add(ucProduit1.produitEnCours)
            listeProduitInfo.Add(New ProduitExtended() With {.Produit = ucProduit1.produitEnCours.ProduitX})
        End If

        If Not IsNothing(ucProduit2.DataContext) Then
            listeProduitCumu.Add(DirectCast(ucProduit2.DataContext, ProduitCalcul))
            listeProduitActif.Add(ucProduit2.produitEnCours)
            listeProduitInfo.Add(New ProduitExtended() With {.Produit = ucProduit2.produitEnCours.ProduitX})
        End If

        ' The info list is refreshed and both step lists replaced first, and RecalculeTout runs
        ' last so it works on the rebuilt lists.
        RationEnCours.RafrachitListeProduitCalculInfo(listeProduitInfo)
        RationEnCours.EtapeEnCours.Donnees.ListeProduitCumulee = listeProduitCumu
        RationEnCours.EtapeEnCours.Donnees.ListeProduitCalcul = listeProduitActif

        RationEnCours.RecalculeTout()
    End Sub

    ''' <summary>
    ''' Same rebuild as RafraichitListeProduitsEtape5, for the mineral slot: entries with step code
    ''' 9 are filtered out, and only ucMineral's product is appended and made active.
    ''' </summary>
    Private Sub RafraichitListeProduitsEtape6()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim listeProduitCumu As New List(Of ProduitCalcul)
        Dim listeProduitActif As New List(Of ProduitCalcul)
        Dim listeProduitInfo As List(Of ProduitExtended) = New List(Of ProduitExtended)


        For Each produit In RationEnCours.EtapeEnCours.Donnees.ListeProduitCumulee
            If produit.Code_etape_calcul <> 9 Then
                listeProduitCumu.Add(produit)
            End If
        Next


        If Not IsNothing(ucMineral.DataContext) Then
            listeProduitCumu.Add(DirectCast(ucMineral.DataContext, ProduitCalcul))
            listeProduitActif.Add(ucMineral.produitEnCours)
            listeProduitInfo.Add(New ProduitExtended() With {.Produit = ucMineral.produitEnCours.ProduitX})
        End If


        RationEnCours.RafrachitListeProduitCalculInfo(listeProduitInfo)
        RationEnCours.EtapeEnCours.Donnees.ListeProduitCumulee = listeProduitCumu
        RationEnCours.EtapeEnCours.Donnees.ListeProduitCalcul = listeProduitActif
        RationEnCours.RecalculeTout()

    End Sub

    ''' <summary>
    ''' Shows the breeder product list over the page, filled with the products of the CI view model,
    ''' and disables grdCalcul while it is shown.
    ''' </summary>
    Private Sub BtnChoisirProduitsClick(sender As Object, e As RoutedEventArgs) Handles ucComplementationVL.ChoisirProduit
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        grdListeProduits.Visibility = Windows.Visibility.Visible
        grdCalcul.IsEnabled = False
        Dim listeProduits As List(Of ProduitCalcul) = RationEnCours.CIViewModel.ListeProduitsCI
        ucListeProduitsEleveur.Init(listeProduits, 11, RationEnCours, Nothing)
    End Sub

    ''' <summary>
    ''' Each graph handler refreshes graphCI for its indicator from the current step, then shows
    ''' grdGrapheCI and disables grdCalcul; GraphCIBorderMouseDown undoes both.
    ''' </summary>
    Private Sub GrapheMSTIClick(sender As Object, e As RoutedEventArgs) Handles ucComplementationVL.GrapheMSTIClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        graphCI.RafraichitMSTI(RationEnCours.EtapeEnCours)
        grdGrapheCI.Visibility = Windows.Visibility.Visible
        grdCalcul.IsEnabled = False

    End Sub

    Private Sub GrapheUFClick(sender As Object, e As RoutedEventArgs) Handles ucComplementationVL.GrapheUFClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' IdealSystem picks the series: UFL when set, PDIN otherwise.
        If RationEnCours.CorrectionViewModel.IdealSystem Then
            graphCI.RafraichitUFL(RationEnCours.EtapeEnCours)
        Else
            graphCI.RafraichitPDIN(RationEnCours.EtapeEnCours)

        End If
        grdGrapheCI.Visibility = Windows.Visibility.Visible
        grdCalcul.IsEnabled = False

    End Sub


    Private Sub GrapheMATClick(sender As Object, e As RoutedEventArgs) Handles ucComplementationVL.GrapheMATClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If RationEnCours.CorrectionViewModel.IdealSystem Then
            ' Under IdealSystem the graph follows the protein system of the corrections. A system
            ' other than MAEff, MAT or PMS refreshes nothing, yet the overlay still opens showing
            ' whatever graphCI last drew.
            Select Case RationEnCours.CorrectionViewModel.CorrectionsCalcul.SystemeProteique
                Case SystemeProteique.MAEff
                    graphCI.RafraichitMaEff(RationEnCours.EtapeEnCours)
                Case SystemeProteique.MAT
                    graphCI.RafraichitMAT(RationEnCours.EtapeEnCours)
                Case SystemeProteique.PMS
                    graphCI.RafraichitPMS(RationEnCours.EtapeEnCours)
            End Select
        Else
            ' Without IdealSystem the protein system is ignored and PDIE is always drawn.
            graphCI.RafraichitPDIE(RationEnCours.EtapeEnCours)
        End If

        grdGrapheCI.Visibility = Windows.Visibility.Visible
        grdCalcul.IsEnabled = False
    End Sub

    Private Sub NiveauMaxChanged(sender As Object, e As RoutedEventArgs) Handles ucComplementationVL.NiveauMaxChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Keeps the graph's maximum equal to the ration's Niveau_maximum_complementation, so the
        ' next graph drawn uses it.
        graphCI.NiveauMax = RationEnCours.Niveau_maximum_complementation
    End Sub

    ''' <summary>
    ''' The BE graphs are drawn from the rows of the rationing table rather than from the current
    ''' step.
    ''' </summary>
    Private Sub GrapheCIUFLBEMouseDown(sender As Object, e As RoutedEventArgs) Handles ucComplementationBE.GrapheUFLClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        graphCI.RafraichitUFLRationnement(RationEnCours.TableauRationnement.ListeLignes)
        grdGrapheCI.Visibility = Windows.Visibility.Visible
        grdCalcul.IsEnabled = False

    End Sub

    Private Sub GrapheCIPMSBEMouseDown(sender As Object, e As RoutedEventArgs) Handles ucComplementationBE.GraphePMSClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Only MAEff and PMS draw here; with MAT, graphCI is not refreshed but the overlay still
        ' opens.
        Select Case RationEnCours.CorrectionViewModel.CorrectionsCalcul.SystemeProteique
            Case SystemeProteique.MAEff
                graphCI.RafraichitMaEffRationnement(RationEnCours.TableauRationnement.ListeLignes)
            Case SystemeProteique.PMS
                graphCI.RafraichitPMSRationnement(RationEnCours.TableauRationnement.ListeLignes)
        End Select
        grdGrapheCI.Visibility = Windows.Visibility.Visible
        grdCalcul.IsEnabled = False

    End Sub

    ''' <summary>
    ''' A left click on the graph border closes the overlay and gives input back to grdCalcul.
    ''' </summary>
    Private Sub GraphCIBorderMouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles graphCIBorder.MouseLeftButtonDown
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        grdGrapheCI.Visibility = Windows.Visibility.Collapsed
        grdCalcul.IsEnabled = True

    End Sub


#Region "Impression"

    ''' <summary>
    ''' Fills the print-model combo for the ration's production and reselects the ration's current
    ''' model. With no Code_production the combo gets an empty list. The model code is passed only
    ''' when a model is already chosen, and -1 otherwise.
    ''' </summary>
    Public Sub ChargerListeImpression()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim listeModeles As New List(Of Modele)
            If Not IsNothing(RationEnCours.Code_production) Then
                If Not IsNothing(RationEnCours.ModeleX) Then
                    listeModeles = ModeleProductionRepository.GetListeModeles(RationEnCours.Code_production, RationEnCours.Code_modele)
                Else
                    listeModeles = ModeleProductionRepository.GetListeModeles(RationEnCours.Code_production, -1)
                End If
            End If

            ' Assigning ItemsSource can raise SelectionChanged, whose handler writes
            ' RationEnCours.ModeleX, so the current model is kept aside first.
            Dim modeleChoisi = RationEnCours.ModeleX
            cboChoixImpression.ItemsSource = listeModeles
            ' Setting the selection runs CboChoixImpressionSelectionChanged, which writes the
            ' model and its code back into RationEnCours and the linked rations.
            If Not IsNothing(modeleChoisi) Then
                cboChoixImpression.SelectedItem = modeleChoisi
            Else
                cboChoixImpression.SelectedItem = Nothing
            End If

        Catch ex As Exception
            ' Failures are logged and swallowed, so the combo stays as far as the loading got.
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())

        End Try
    End Sub

    ''' <summary>
    ''' Opens the print-model screen modally for the breeder and the production's workshop code,
    ''' passing V_MS_ajoutee.
    ''' </summary>
    Private Sub BtnModeleImpressionClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnModeleImpressionClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        'Recuperer la V_MS_ajoutee
        Dim V_MS_ajoutee As Single = 1
        ' Without a step 4, V_MS_ajoutee stays 1. When step 4 exists it restarts at 0 and sums the
        ' Quantite_MB of step 4's cumulative products; for example quantities 2.5 and 3 give 5.5.
        ' Two step-4 entries would make SingleOrDefault throw.
        Dim etape4 As EtapeCalcul = (From source In RationEnCours.ListeEtapesCalcul
                                         Where source.Numero = 4
                                         Select source).SingleOrDefault()

        If Not IsNothing(etape4) Then
            V_MS_ajoutee = 0
            For Each produit In etape4.Donnees.ListeProduitCumulee
                ' Val converts each quantity to a number; for text, reading stops at the first
                ' character that cannot be part of a number, so a non-numeric value adds 0.
                V_MS_ajoutee = V_MS_ajoutee + Val(produit.Quantite_MB)
            Next
        End If

        'Afficher la fiche dans une Fenetre
        Dim ecranModeles As ModelesImpression = New ModelesImpression
        ecranModeles.Init(Me, RationEnCours.Code_eleveur, RationEnCours.ProductionX.Code_atelier, V_MS_ajoutee)

        ' The window is owned by the main window, and ShowDialog blocks this handler until the
        ' user closes it.
        Dim windowVideMP As WindowVide = New WindowVide With {.Owner = Declarations.MyMainWindow, .Content = ecranModeles}
        windowVideMP.ShowDialog()

    End Sub

#End Region

#Region "Appuis"
    ''' <summary>
    ''' The cursor shows whether the selected action has help. Codes 1, 2 and 5 get the arrow and
    ''' codes 3 and 4 the help cursor, matching the right-click handler, which opens no help for 1,
    ''' 2 and 5. Other codes leave the cursor as it was.
    ''' </summary>
    Private Sub AppuisActionMouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles cboActionCalcul.MouseEnter
        If Not IsNothing(cboActionCalcul.SelectedItem) Then
            If (Not (TypeOf sender Is ListView)) Then
                Dim code_action_calcul = cboActionCalcul.SelectedItem.Code_action_calcul
                Select Case True
                    Case code_action_calcul = 1 OrElse code_action_calcul = 2 OrElse code_action_calcul = 5
                        Mouse.OverrideCursor = Cursors.Arrow
                    Case code_action_calcul = 3 OrElse code_action_calcul = 4
                        Mouse.OverrideCursor = Cursors.Help
                End Select
            End If

        End If
    End Sub

    ''' <summary>
    ''' Mouse.OverrideCursor applies to the whole application, not just the hovered element, which
    ''' is why every control listed here also appears in AppuisMouseLeave to clear it.
    ''' </summary>
    Private Sub AppuisMouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles indiGR.MouseEnter, indiBaca.MouseEnter, indiEFFI4.MouseEnter, indiIdealPro.MouseEnter, indiEffiMat.MouseEnter, indiVerilait.MouseEnter, indiGpH.MouseEnter, indiECMMSI.MouseEnter, chkIdealSystem.MouseEnter, indiMGR.MouseEnter, indiMGP.MouseEnter, indiMPR.MouseEnter, indiMPI.MouseEnter, indiGLUF4.MouseEnter, indiMAF4.MouseEnter,
        ucMAFlashIcownic.MouseEnter, ucGLRumIcownic.MouseEnter, ucGLPassIcownic.MouseEnter, ucGLFlashIcownic.MouseEnter, ucMGRumIcownic.MouseEnter, ucMGPassIcownic.MouseEnter, ucMARumIcownic.MouseEnter, ucMAPassIcownic.MouseEnter, ucSynchroRuminaleIcownic.MouseEnter, ucRisqueAcidogeneIcownic.MouseEnter, ucBACAIcownic.MouseEnter

        Mouse.OverrideCursor = Cursors.Help
    End Sub

    Private Sub AppuisMouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles indiGR.MouseLeave, indiBaca.MouseLeave, indiEFFI4.MouseLeave, indiIdealPro.MouseLeave, indiEffiMat.MouseLeave, indiVerilait.MouseLeave, indiGpH.MouseLeave, indiECMMSI.MouseLeave, chkIdealSystem.MouseLeave, indiMGR.MouseLeave, indiMGP.MouseLeave, indiMPR.MouseLeave, indiMPI.MouseLeave, indiGLUF4.MouseLeave, indiMAF4.MouseLeave,
        ucMAFlashIcownic.MouseLeave, ucGLRumIcownic.MouseLeave, ucGLPassIcownic.MouseLeave, ucGLFlashIcownic.MouseLeave, ucMGRumIcownic.MouseLeave, ucMGPassIcownic.MouseLeave, ucMARumIcownic.MouseLeave, ucMAPassIcownic.MouseLeave, ucSynchroRuminaleIcownic.MouseLeave, ucRisqueAcidogeneIcownic.MouseLeave, ucBACAIcownic.MouseLeave, cboActionCalcul.MouseLeave
        ' Clearing the override lets each element show its own cursor again after leaving.
        Mouse.OverrideCursor = Nothing
    End Sub


    ''' <summary>
    ''' Opens help for the selected calculation action. Nothing is shown when no action is selected,
    ''' for codes 1, 2 and 5, or when the ration has no ProductionX. Errors are logged instead of
    ''' reaching the UI.
    ''' </summary>
    Private Sub LvChoixActionCalculMouseRightButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles cboActionCalcul.MouseRightButtonUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim actionChoisie As ActionCalcul = TryCast(cboActionCalcul.SelectedItem, ActionCalcul)
            If IsNothing(actionChoisie) Then Exit Sub
            If actionChoisie.Code_action_calcul = 1 Or actionChoisie.Code_action_calcul = 2 Or actionChoisie.Code_action_calcul = 5 Then Exit Sub
            If Not IsNothing(actionChoisie) Then
                If Not IsNothing(RationEnCours.ProductionX) Then
                    FunctionsApplication.AfficheAppui(Appuis.ActionCalcul, Me, RationEnCours.ProductionX, RationEnCours.ProductionX.AtelierX, actionChoisie.Code_action_calcul, Nothing)
                End If
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub


    ''' <summary>
    ''' Each right-click handler below opens one help topic through AfficheAppui, with the page, the
    ''' ration's production and its AtelierX, code 0 and no phase. Several topics can be reached
    ''' from two controls.
    ''' </summary>
    Private Sub ucGLFlashIcownicRightButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles ucGLFlashIcownic.MouseRightButtonUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        FunctionsApplication.AfficheAppui(Appuis.GLUF4, Me, RationEnCours.ProductionX, RationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub

    Private Sub ucMAFlashIcownicRightButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles ucMAFlashIcownic.MouseRightButtonUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        FunctionsApplication.AfficheAppui(Appuis.MAF4, Me, RationEnCours.ProductionX, RationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub

    Private Sub ucMGRumIcownicRightButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles ucMGRumIcownic.MouseRightButtonUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        FunctionsApplication.AfficheAppui(Appuis.MGR, Me, RationEnCours.ProductionX, RationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub

    Private Sub ucMGPassIcownicRightButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles ucMGPassIcownic.MouseRightButtonUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        FunctionsApplication.AfficheAppui(Appuis.MGP, Me, RationEnCours.ProductionX, RationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub

    Private Sub ucGLRumIcownicRightButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles ucGLRumIcownic.MouseRightButtonUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        FunctionsApplication.AfficheAppui(Appuis.GLRum, Me, RationEnCours.ProductionX, RationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub

    Private Sub ChkIdealSystemMouseRightButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles chkIdealSystem.MouseRightButtonUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        FunctionsApplication.AfficheAppui(Appuis.IdealSystem, Me, RationEnCours.ProductionX, RationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub

    Private Sub IndiECMMSIMouseRightButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles indiECMMSI.MouseRightButtonUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        FunctionsApplication.AfficheAppui(Appuis.ECMMSI, Me, RationEnCours.ProductionX, RationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub

    Private Sub IndiGLUF4MouseRightButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles indiGLUF4.MouseRightButtonUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        FunctionsApplication.AfficheAppui(Appuis.GLUF4, Me, RationEnCours.ProductionX, RationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub

    Private Sub IndiMAF4MouseRightButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles indiMAF4.MouseRightButtonUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        FunctionsApplication.AfficheAppui(Appuis.MAF4, Me, RationEnCours.ProductionX, RationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub

    ''' <summary>
    ''' The indicator and its companion control share this topic, and this is the only help call on
    ''' the page that passes the ration's phase.
    ''' </summary>
    Private Sub IndiBacaMouseRightButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles indiBaca.MouseRightButtonUp, ucBACAIcownic.MouseRightButtonUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        FunctionsApplication.AfficheAppui(Appuis.Baca, Me, RationEnCours.ProductionX, RationEnCours.ProductionX.AtelierX, 0, RationEnCours.PhaseX)
    End Sub

    Private Sub IndiGRMouseRightButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles indiGR.MouseRightButtonUp, ucGLPassIcownic.MouseRightButtonUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        FunctionsApplication.AfficheAppui(Appuis.GR, Me, RationEnCours.ProductionX, RationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub
    Private Sub IndiMGRMouseRightButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles indiMGR.MouseRightButtonUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        FunctionsApplication.AfficheAppui(Appuis.MGR, Me, RationEnCours.ProductionX, RationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub

    Private Sub IndiMGPMouseRightButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles indiMGP.MouseRightButtonUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        FunctionsApplication.AfficheAppui(Appuis.MGP, Me, RationEnCours.ProductionX, RationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub

    Private Sub IndiMPRMouseRightButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles indiMPR.MouseRightButtonUp, ucMARumIcownic.MouseRightButtonUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        FunctionsApplication.AfficheAppui(Appuis.MPR, Me, RationEnCours.ProductionX, RationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub

    Private Sub IndiMPIMouseRightButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles indiMPI.MouseRightButtonUp, ucMAPassIcownic.MouseRightButtonUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        FunctionsApplication.AfficheAppui(Appuis.MPI, Me, RationEnCours.ProductionX, RationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub

    Private Sub IndiEffi4MouseRightButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles indiEFFI4.MouseRightButtonUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        FunctionsApplication.AfficheAppui(Appuis.EFFI4, Me, RationEnCours.ProductionX, RationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub
    Private Sub IndiIdealProMouseRightButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles indiIdealPro.MouseRightButtonUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        FunctionsApplication.AfficheAppui(Appuis.IdealPro, Me, RationEnCours.ProductionX, RationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub

    Private Sub IndiEffiMATMouseRightButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles indiEffiMat.MouseRightButtonUp, ucSynchroRuminaleIcownic.MouseRightButtonUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        FunctionsApplication.AfficheAppui(Appuis.EffiMat, Me, RationEnCours.ProductionX, RationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub

    Private Sub IndiVerilaitMouseRightButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles indiVerilait.MouseRightButtonUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        FunctionsApplication.AfficheAppui(Appuis.Verilait, Me, RationEnCours.ProductionX, RationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub

    Private Sub IndiGpHMouseRightButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles indiGpH.MouseRightButtonUp, ucRisqueAcidogeneIcownic.MouseRightButtonUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        FunctionsApplication.AfficheAppui(Appuis.GpH, Me, RationEnCours.ProductionX, RationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub
#End Region

    ''' <summary>
    ''' Stores the oligo-element input on the ration; nothing is recalculated here.
    ''' </summary>
    Private Sub IndiPotentielColostralApportsOligoChanged(ByVal sender As Object, ByVal e As EventArgs) Handles indiPotentielColostral.ApportsOligoChanged
        RationEnCours.Apport_oligo_elements = indiPotentielColostral.GetApportsOligo()
    End Sub
    Private Sub IndiPotentielColostralMouseRightButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles indiPotentielColostral.MouseRightButtonUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        FunctionsApplication.AfficheAppui(Appuis.PotentielColostral, Me, RationEnCours.ProductionX, RationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub

    ''' <summary>
    ''' Runs when the user picks a model, and also when ChargerListeImpression replaces the items or
    ''' restores the selection. The chosen model and its code are written to RationEnCours, and both
    ''' are cleared when nothing is selected.
    ''' </summary>
    Private Sub CboChoixImpressionSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboChoixImpression.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        RationEnCours.ModeleX = cboChoixImpression.SelectedItem
        If Not IsNothing(RationEnCours.ModeleX) Then
            GestionApplication.EcritLog(CType(cboChoixImpression.SelectedItem, Modele).Nom)
            RationEnCours.Code_modele = RationEnCours.ModeleX.Code_modele
        Else
            RationEnCours.Code_modele = Nothing
        End If

        ' On the step whose calculation code is 15, the button banner is refreshed with the model.
        If RationEnCours.EtapeEnCours.Code_etape_calcul = 15 Then ucBandeauButtons.AfficherEtape9(RationEnCours.ModeleX)

        ' The same model is pushed to RationParent on the plan screen and to
        ' RationFinEngraissement when present, keeping the linked rations on one model.
        If RationEnCours.EcranPlanRationnement Then
            RationEnCours.RationParent.ModeleX = RationEnCours.ModeleX
        End If

        If Not IsNothing(RationEnCours.RationFinEngraissement) Then
            RationEnCours.RationFinEngraissement.ModeleX = RationEnCours.ModeleX
        End If

        ' Runs last, after every ration holds the new model.
        ValiderDisponibiliteCommentaire()
    End Sub
End Class
