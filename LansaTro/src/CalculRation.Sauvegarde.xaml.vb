' Lays out and refreshes the indicator controls of the ration calculation page, reacts to a change
' of price per litre, and drives the save, add-product, mix-extraction and product-selection
' overlays. Every handler reads or updates the page's shared RationEnCours. The overlay handlers
' show a grid and disable grdCalcul, and the overlay's Fermer or Valider event hides the grid and
' enables grdCalcul again. Saving runs from BtnEnregistrerClick through ucSasieNom's Valider event
' to SauvegarderRation, which checks product prices with ValiderPrixProduits before the ration
' saves itself. Quantity changes in the product controls trigger a full recalculation.
Imports LansaTro.TraitementChaines
Imports Torvoro.GestionErreur
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class CalculRation
    Inherits Page
    'Projet : Calcul de ration et mélanges

#Region "Variables Chargement ration"
    ''' <summary>
    ''' Walks the indicators of the current ration and, for each one that has a layout entry, shows
    ''' the matching control, places it on the canvas and refreshes it with the current step's data.
    ''' It then sets the logo and the phase label from the ration's production, type and screen
    ''' flags.
    ''' </summary>
    Private Sub PositionnerIndicateurs()

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        For Each indicateur As IndicateurCalcul In RationEnCours.IndicateurViewModel.ListeIndicateur
            Dim LeftCi As Single
            Dim TopCi As Single
            Dim ligne As Integer = indicateur.Code_indicateur

            ' The layout entry depends on production, breed, phase and indicator code together, so
            ' the same indicator can sit at different places, or be absent, from one ration to
            ' another.
            Dim IndicateurProduction = IndicateurProductionRepository.GetElement(RationEnCours.Code_production, RationEnCours.Code_race, ligne, RationEnCours.Code_phase, -1)

            ' An indicator with no layout entry for this production, breed and phase is skipped,
            ' and the remaining indicators, the RoboPratik logo and the phase label below are
            ' still updated.
            If IsNothing(IndicateurProduction) Then Continue For

            ' The stored X and Y are scaled down and offset to canvas units; for example X = 700
            ' and Y = 286 give Left = 70 + 50 = 120 and Top = 15 + 20 = 35.
            LeftCi = 70 + (IndicateurProduction.X / 14)
            TopCi = 15 + (IndicateurProduction.Y / 14.3)

            ' Each branch only sets Visibility to Visible, so a control made visible by an earlier
            ' call is not hidden again by this loop when its indicator is missing from the list.
            Select Case indicateur.Code_indicateur
                Case CodesIndicateurs.GLUF4
                    indiGLUF4.Visibility = Visibility.Visible
                    Canvas.SetLeft(indiGLUF4, LeftCi)
                    Canvas.SetTop(indiGLUF4, TopCi)
                    indiGLUF4.Rafraichit(RationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, RationEnCours, False)
                Case CodesIndicateurs.MAF4
                    indiMAF4.Visibility = Visibility.Visible
                    Canvas.SetLeft(indiMAF4, LeftCi)
                    Canvas.SetTop(indiMAF4, TopCi)
                    indiMAF4.Rafraichit(RationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, RationEnCours, False)
                Case CodesIndicateurs.GR
                    indiGR.Visibility = Visibility.Visible
                    Canvas.SetLeft(indiGR, LeftCi)
                    Canvas.SetTop(indiGR, TopCi)
                    indiGR.Rafraichit(RationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, RationEnCours, False)
                ' These two codes share one control, so if both are in the list the later one in
                ' list order decides the position and the refreshed value.
                Case CodesIndicateurs.IndMakG, CodesIndicateurs.IndMiG
                    indiMGR.Visibility = Visibility.Visible
                    Canvas.SetLeft(indiMGR, LeftCi)
                    Canvas.SetTop(indiMGR, TopCi)
                    indiMGR.Rafraichit(RationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, RationEnCours, False)
                Case CodesIndicateurs.MGP
                    indiMGP.Visibility = Visibility.Visible
                    Canvas.SetLeft(indiMGP, LeftCi)
                    Canvas.SetTop(indiMGP, TopCi)
                    indiMGP.Rafraichit(RationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, RationEnCours, False)
                Case CodesIndicateurs.MPRC
                    indiMPR.Visibility = Visibility.Visible
                    Canvas.SetLeft(indiMPR, LeftCi)
                    Canvas.SetTop(indiMPR, TopCi)
                    indiMPR.Rafraichit(RationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, RationEnCours, False)
                Case CodesIndicateurs.MPIC
                    indiMPI.Visibility = Visibility.Visible
                    Canvas.SetLeft(indiMPI, LeftCi)
                    Canvas.SetTop(indiMPI, TopCi)
                    indiMPI.Rafraichit(RationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, RationEnCours, False)
                Case CodesIndicateurs.PP
                    ' For the BemAlBaisser production the PP control is neither shown, moved nor
                    ' refreshed.
                    If RationEnCours.Code_production <> CodesProductions.BemAlBaisser Then
                        indiProductionPermise.Visibility = Visibility.Visible
                        Canvas.SetLeft(indiProductionPermise, LeftCi)
                        Canvas.SetTop(indiProductionPermise, TopCi)
                        indiProductionPermise.Rafraichit(RationEnCours, False)
                    End If
                Case CodesIndicateurs.GPH
                    indiGpH.Visibility = Visibility.Visible
                    Canvas.SetLeft(indiGpH, LeftCi)
                    Canvas.SetTop(indiGpH, TopCi)
                    indiGpH.Rafraichit(RationEnCours)
                ' Codes with an empty branch here have no control to place.
                Case CodesIndicateurs.Indic45GP
                Case CodesIndicateurs.PuissanceToni
                    indiToni.Visibility = Visibility.Visible
                    Canvas.SetLeft(indiToni, LeftCi)
                    Canvas.SetTop(indiToni, TopCi)
                    indiToni.Rafraichit(RationEnCours)
                Case CodesIndicateurs.IdealPro
                    indiIdealPro.Visibility = Visibility.Visible
                    Canvas.SetLeft(indiIdealPro, LeftCi)
                    Canvas.SetTop(indiIdealPro, TopCi)
                    indiIdealPro.Rafraichit(RationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, RationEnCours, False)
                Case CodesIndicateurs.IndTenor
                    ' For these three productions IndTenor uses its own control and position; for
                    ' any other production the indiGMQvache control is shown instead.
                    If {CodesProductions.BAGest, CodesProductions.BALact, CodesProductions.AEEngr}.Contains(CType(RationEnCours.Code_production, CodesProductions)) Then
                        indiTenor.Visibility = Visibility.Visible
                        Canvas.SetLeft(indiTenor, LeftCi)
                        Canvas.SetTop(indiTenor, TopCi)
                        indiTenor.Rafraichit(RationEnCours)
                    Else
                        ' SingleOrDefault returns Nothing when no PP entry exists and throws if
                        ' the list holds more than one.
                        Dim IndPP = (From ind As IndicateurCalcul In RationEnCours.IndicateurViewModel.ListeIndicateur Where ind.Code_indicateur = CodesIndicateurs.PP Select ind).SingleOrDefault()
                        If Not IsNothing(IndPP) Then
                            ' When PP is in the list and has a layout entry, indiGMQvache takes
                            ' PP's position; otherwise it keeps the position computed for
                            ' IndTenor.
                            IndicateurProduction = IndicateurProductionRepository.GetElement(RationEnCours.Code_production, RationEnCours.Code_race, IndPP.Code_indicateur, RationEnCours.Code_phase, -1)

                            If Not IsNothing(IndicateurProduction) Then
                                LeftCi = 70 + (IndicateurProduction.X / 14)
                                TopCi = 15 + (IndicateurProduction.Y / 14.3)
                            End If
                        End If
                        indiGMQvache.Visibility = Visibility.Visible
                        Canvas.SetLeft(indiGMQvache, LeftCi)
                        Canvas.SetTop(indiGMQvache, TopCi)
                        indiGMQvache.Rafraichit(RationEnCours)
                    End If
                Case CodesIndicateurs.EFFI4
                    indiEFFI4.Visibility = Visibility.Visible
                    Canvas.SetLeft(indiEFFI4, LeftCi)
                    Canvas.SetTop(indiEFFI4, TopCi)
                    indiEFFI4.Rafraichit(RationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, RationEnCours, False)
                Case CodesIndicateurs.BACA
                    indiBaca.Visibility = Visibility.Visible
                    Canvas.SetLeft(indiBaca, LeftCi)
                    Canvas.SetTop(indiBaca, TopCi)
                    indiBaca.Rafraichit(RationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, RationEnCours, False)
                Case CodesIndicateurs.Verilait
                    indiVerilait.Visibility = Visibility.Visible
                    Canvas.SetLeft(indiVerilait, LeftCi)
                    Canvas.SetTop(indiVerilait, TopCi)
                    indiVerilait.Rafraichit(RationEnCours, RationEnCours.EtapeEnCours.Donnees)
                Case CodesIndicateurs.ECMKGMSI
                    indiECMMSI.Visibility = Visibility.Visible
                    Canvas.SetLeft(indiECMMSI, LeftCi)
                    Canvas.SetTop(indiECMMSI, TopCi)
                    indiECMMSI.Rafraichit(RationEnCours)
                Case CodesIndicateurs.IndEFO
                ' This control is made visible and refreshed but not moved, so it keeps whatever
                ' canvas position it already has.
                Case CodesIndicateurs.PotentielColostral
                    indiPotentielColostral.Visibility = Visibility.Visible
                    indiPotentielColostral.Rafraichit(RationEnCours)
                Case CodesIndicateurs.Appetit
                    indiAppetit.Visibility = Visibility.Visible
                    Canvas.SetLeft(indiAppetit, LeftCi)
                    Canvas.SetTop(indiAppetit, TopCi)
                    indiAppetit.Rafraichit(RationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, RationEnCours, False)
                Case CodesIndicateurs.EFFIMAT
                    indiEffiMat.Visibility = Visibility.Visible
                    Canvas.SetLeft(indiEffiMat, LeftCi)
                    Canvas.SetTop(indiEffiMat, TopCi)
                    indiEffiMat.Rafraichit(RationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, RationEnCours, False)
                ' Through the end of this Select, these codes are accepted without any display
                ' change.
                Case CodesIndicateurs.Tx0P_quantité
                Case CodesIndicateurs.Tx0P_dhache
                Case CodesIndicateurs.Tx0P_Quantigraine
                Case CodesIndicateurs.AA_minimum
                Case CodesIndicateurs.AA_minimum_et_maximum
                Case CodesIndicateurs.AA_MAT_minimum
                Case CodesIndicateurs.AA_MAT_minimum_et_maximum
                Case CodesIndicateurs.Alim_calcaire
                Case CodesIndicateurs.Remplissage
                Case CodesIndicateurs.R_E
                Case CodesIndicateurs.Adaptation_de_la_ration
                Case CodesIndicateurs.UCL_Volaille
                Case CodesIndicateurs.Mares_et_jars
                Case CodesIndicateurs.Difference_d_indicateurs
            End Select
        Next

        'Affichage logo RoboPratik
        If RationEnCours.Code_production = 51 Or (Val(RationEnCours.Code_type_ration) = 3 And
            RationEnCours.Code_production = CodesProductions.Lait) Then
            ' Val turns Code_type_ration into a number, so a value such as "3" matches. With Or,
            ' both sides are always evaluated.
            imgRoboPratik.Visibility = Visibility.Visible
        Else
            imgRoboPratik.Visibility = Visibility.Collapsed
        End If

        'Affichage bi-phase JB
        If RationEnCours.Code_production = CodesProductions.BEJB AndAlso RationEnCours.RationBiPhase Then
            ' For a two-phase BEJB ration, PremierePhase picks which translated label is shown.
            ' The alternative-ration label is only reached when this case does not apply.
            txtJBBiPhase.Visibility = Visibility.Visible
            If RationEnCours.PremierePhase Then
                txtJBBiPhase.Text = Traduire("Ration Croissance", False, False, "")
            Else
                txtJBBiPhase.Text = Traduire("Ration Finition", False, False, "")
            End If
        Else
            ' Any other ration hides the label unless the alternative ration screen is active.
            If RationEnCours.EcranRationAlternative Then
                txtJBBiPhase.Visibility = Visibility.Visible
                txtJBBiPhase.Text = Traduire("Ration alternative", False, False, "")
            Else
                txtJBBiPhase.Visibility = Visibility.Collapsed
            End If
        End If
    End Sub

#End Region

#Region "Billet de banque"

    ''' <summary>
    ''' Stores the new price on the ration and recomputes its economic indicators before the
    ''' banknote control is refreshed, so the control shows values computed with the new price.
    ''' </summary>
    Private Sub IndiBilletBanquePrixLitreChanged(sender As Object, e As EventArgs) Handles indiBilletBanque.PrixLitreChanged
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        RationEnCours.PrixLitre = indiBilletBanque.PrixLitre
        RationEnCours.CalculeIndicateursEconomiques(Nothing, Nothing)

        ' The last Rafraichit argument is True only on the alternative ration or rationing plan
        ' screens; the other arguments are the same in both calls.
        If RationEnCours.EcranRationAlternative Or RationEnCours.EcranPlanRationnement Then
            indiBilletBanque.Rafraichit(RationEnCours.EtapeEnCours.Donnees, RationEnCours.CriteresViewModel.ListeCalculCritereEconomique, RationEnCours.Code_production, RationEnCours, True)
        Else
            indiBilletBanque.Rafraichit(RationEnCours.EtapeEnCours.Donnees, RationEnCours.CriteresViewModel.ListeCalculCritereEconomique, RationEnCours.Code_production, RationEnCours, False)
        End If
    End Sub

#End Region

#Region "Boutons Bandeau"

    Private Sub BtnAjouterProduitClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' The product editor is disposed when the Using block ends, which is after ShowDialog
        ' returns because the dialog is modal. The window is kept in the windowVide field.
        Using ucAjoutProduit = New Param_Produit()
            ucAjoutProduit.SetProduit(Declarations.Location.ELEVEUR, 0, False)
            ucAjoutProduit.Init(Me)
            windowVide = New WindowVide With {.Owner = MyMainWindow, .Content = ucAjoutProduit}
            windowVide.ShowDialog()
        End Using
    End Sub

    Private Sub BtnExtractionMelangeClick(sender As Object, e As RoutedEventArgs) Handles btnExtractionMelange.Click, ucBandeauButtons.BtnExtractionMelangeClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' Opens the mix extraction for the current ration in a modal window owned by the main
        ' window.
        Dim ucExtractionMelange = New ExtractionMelange()
        ucExtractionMelange.Init(RationEnCours)
        Dim leWindowVide = New WindowVide With {.Owner = MyMainWindow, .Content = ucExtractionMelange}
        leWindowVide.ShowDialog()
    End Sub

    Private Sub BtnEnregistrerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' Shows the save overlay and disables the calculation area until ucSasieNom raises Fermer
        ' or Valider.
        grdSauvegarde.Visibility = Visibility.Visible
        grdCalcul.IsEnabled = False

        ' The name entry control is started in the Creation state for the current ration.
        ucSasieNom.Init(RationEnCours, Itineraires.State.Creation)
    End Sub

    Private Sub UCSasieNomFermer(ByVal sender As Object, ByVal e As System.EventArgs) Handles ucSasieNom.Fermer
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        grdSauvegarde.Visibility = Visibility.Collapsed
        grdCalcul.IsEnabled = True
    End Sub

    Private Sub UCSasieNomValider(ByVal sender As Object, ByVal e As System.EventArgs) Handles ucSasieNom.Valider
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' The ration is saved before the overlay is hidden and grdCalcul is enabled again, so the
        ' calculation area stays disabled during the save.
        SauvegarderRation()
        grdSauvegarde.Visibility = Visibility.Collapsed
        grdCalcul.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Reads the building, straw and water settings, clears the Projet_data option when prices are
    ''' missing, copies that option and the start date to the linked rations, then saves. The wait
    ''' cursor stays on from the start to the end.
    ''' </summary>
    Private Sub SauvegarderRation()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Mouse.OverrideCursor = Cursors.Wait
        ' The environment values are taken from ucSaisieEnvironnement at save time and passed to
        ' the ration's own save.
        Dim EffetEnvCalc = New EffetEnvironnementCalcul With {.Batiment = ucSaisieEnvironnement.GetBatiment(), .Paille = ucSaisieEnvironnement.GetPaille(), .Eau = ucSaisieEnvironnement.GetEau()}

        If RationEnCours.Projet_data Then
            ' Prices are only checked when the Projet_data option is set. A failed check tells the
            ' user, clears the checkbox, the flag and the start date, and the save still goes on.
            If Not ValiderPrixProduits() Then
                MsgBox(Traduire("Vous avez coché '" & Eleveur.NomCanope & "' pour cette ration, mais des produits n'ont pas de prix, je décoche cette option.", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                chkRationData.IsChecked = False
                RationEnCours.Projet_data = False
                RationEnCours.Date_debut_application = Nothing
            End If
        End If

        'Opération sur la ration alternative pour résoudre les soucis de date passée
        If Not IsNothing(RationEnCours.RationAlternative) Then
            ' The alternative and end-of-fattening rations get the main ration's Projet_data and
            ' start date before the save, so all of them are saved with the same values.
            RationEnCours.RationAlternative.Projet_data = RationEnCours.Projet_data
            RationEnCours.RationAlternative.Date_debut_application = RationEnCours.Date_debut_application
        End If

        'Opération sur la ration fin d'engraissement pour résoudre les soucis de date passée
        If Not IsNothing(RationEnCours.RationFinEngraissement) Then
            RationEnCours.RationFinEngraissement.Projet_data = RationEnCours.Projet_data
            RationEnCours.RationFinEngraissement.Date_debut_application = RationEnCours.Date_debut_application
        End If

        ' The two False arguments are passed unchanged for every save from this page.
        RationEnCours.SauvegarderRation(EffetEnvCalc, False, False)

        If Not IsNothing(RationEnCours.RationAlternative) Then
            ' The banner is told that an alternative ration exists once the save has finished.
            ucBandeauButtons.RationAlternativeActive()
        End If

        Mouse.OverrideCursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Checks the main ration first. If an alternative ration exists, its result is returned and
    ''' the end-of-fattening ration is not checked; otherwise the end-of-fattening ration is checked
    ''' when present.
    ''' </summary>
    Private Function ValiderPrixProduits() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        If Not ValiderPrixProduitsRation(RationEnCours) Then Return False

        If Not IsNothing(RationEnCours.RationAlternative) Then
            Return ValiderPrixProduitsRation(RationEnCours.RationAlternative)

        ElseIf Not IsNothing(RationEnCours.RationFinEngraissement) Then
            Return ValiderPrixProduitsRation(RationEnCours.RationFinEngraissement)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Scans the products of steps 4 to 8 and returns False at the first product with no price
    ''' anywhere; steps with other numbers are not looked at.
    ''' </summary>
    Private Function ValiderPrixProduitsRation(rationAValider As Ration) As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            For Each EtapeX As EtapeCalcul In rationAValider.ListeEtapesCalcul
                Select Case EtapeX.Numero
                    ' For steps 7 and 8, only the second entry of ListeNiveauCI is scanned, and
                    ' only when there are at least two, together with the first entry of
                    ' ListeNiveauCINbJours when that list is set and not empty.
                    Case 7, 8
                        If EtapeX.ListeNiveauCI.Count > 1 Then
                            For Each ProduitX As ProduitCalcul In EtapeX.ListeNiveauCI(1).Donnees.ListeProduitCalcul
                                ' A product fails only when its calculation price is Nothing, it
                                ' has a linked product, and that product's price is also Nothing.
                                ' A stored price of zero, or a product with no linked product,
                                ' passes.
                                If Val(ProduitX.ProduitCalculInfoX.Prix_kg) = 0 Then
                                    If (IsNothing(ProduitX.ProduitCalculInfoX.Prix_kg) AndAlso
                                        Not IsNothing(ProduitX.ProduitX)) AndAlso
                                        IsNothing(ProduitX.ProduitX.Prix_kg) Then
                                        Return False
                                    End If
                                End If
                            Next
                        End If
                        ' ListeNiveauCINbJours can be Nothing, so it is tested before its count is
                        ' read.
                        If Not IsNothing(EtapeX.ListeNiveauCINbJours) Then
                            If EtapeX.ListeNiveauCINbJours.Count > 0 Then
                                For Each ProduitX As ProduitCalcul In EtapeX.ListeNiveauCINbJours(0).Donnees.ListeProduitCalcul
                                    If Val(ProduitX.ProduitCalculInfoX.Prix_kg) = 0 Then
                                        If (IsNothing(ProduitX.ProduitCalculInfoX.Prix_kg) AndAlso
                                            Not IsNothing(ProduitX.ProduitX)) AndAlso
                                            IsNothing(ProduitX.ProduitX.Prix_kg) Then
                                            Return False
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    ' Steps 4, 5 and 6 are scanned through their cumulated product list with the
                    ' same price rule.
                    Case 4, 5, 6
                        For Each ProduitX As ProduitCalcul In EtapeX.Donnees.ListeProduitCumulee
                            If Val(ProduitX.ProduitCalculInfoX.Prix_kg) = 0 Then
                                If Val(ProduitX.ProduitCalculInfoX.Prix_kg) = 0 Then
                                    If (IsNothing(ProduitX.ProduitCalculInfoX.Prix_kg) AndAlso Not IsNothing(ProduitX.ProduitX)) AndAlso IsNothing(ProduitX.ProduitX.Prix_kg) Then
                                        Return False
                                    End If
                                End If
                            End If
                        Next
                End Select
            Next
        Catch ex As Exception
            ' An exception during the scan is logged and the method then returns True, so the
            ' ration counts as having prices.
            Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod())
        End Try

        Return True
    End Function

#End Region

#Region "Composants"
    Private Sub UCProduitQuantiteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ucProduit1.QuantiteChanged, ucProduit2.QuantiteChanged, ucMineral.QuantiteChanged
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' A quantity change in either product slot or in the mineral slot recalculates the whole
        ' ration.
        RationEnCours.RecalculeTout()
    End Sub

    Private Sub UCProduit1ChangerProduit(ByVal sender As Object, ByVal e As System.EventArgs) Handles ucProduit1.ChangerProduit
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        grdListeProduitsEquilibre.Visibility = Visibility.Visible
        grdCalcul.IsEnabled = False
        ' The slot number is 1, 2 or 3. Each product slot passes the other slot's DataContext, the
        ' mineral passes its own, and the last argument is 5 for products and 6 for the mineral.
        ucListeProduits.LoadListProduitsCalcul(RationEnCours.Code_eleveur, 1, ucProduit2.DataContext, 5)
    End Sub

    Private Sub UCProduit2ChangerProduit(ByVal sender As Object, ByVal e As System.EventArgs) Handles ucProduit2.ChangerProduit
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' The second slot can only be filled once the first has a product, which keeps the first
        ' slot filled before the second.
        If IsNothing(ucProduit1.DataContext) Then
            MsgBox(Traduire("Choisissez d'abord le premier aliment !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Exit Sub
        End If
        grdListeProduitsEquilibre.Visibility = Visibility.Visible
        grdCalcul.IsEnabled = False
        ucListeProduits.LoadListProduitsCalcul(RationEnCours.Code_eleveur, 2, ucProduit1.DataContext, 5)
    End Sub

    Private Sub UCMineralChangerProduit(ByVal sender As Object, ByVal e As System.EventArgs) Handles ucMineral.ChangerProduit
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        grdListeProduitsEquilibre.Visibility = Visibility.Visible
        grdCalcul.IsEnabled = False
        ' The list overlay stays open with grdCalcul disabled until ucListeProduits raises Fermer.
        ucListeProduits.LoadListProduitsCalcul(RationEnCours.Code_eleveur, 3, ucMineral.DataContext, 6)
    End Sub

    Private Sub UCProduit1ProduitDeleted(ByVal sender As Object, ByVal e As System.EventArgs) Handles ucProduit1.ProduitDeleted
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' When the first product is deleted and a second exists, the second moves into the first
        ' slot and the second slot is cleared, so the first slot is never empty while the second
        ' is filled.
        If Not IsNothing(ucProduit2.DataContext) Then
            ucProduit1.Init(ucProduit2.DataContext, ucProduit2.produitEnCours)
            ucProduit2.Init(Nothing, Nothing)
        End If

        ' The step 5 product list is refreshed after either product slot changes; the mineral
        ' refreshes the step 6 list instead.
        RafraichitListeProduitsEtape5()
    End Sub

    Private Sub UCProduit2ProduitDeleted(ByVal sender As Object, ByVal e As System.EventArgs) Handles ucProduit2.ProduitDeleted
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        RafraichitListeProduitsEtape5()
    End Sub

    Private Sub UCMineralProduitDeleted(ByVal sender As Object, ByVal e As System.EventArgs) Handles ucMineral.ProduitDeleted
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        RafraichitListeProduitsEtape6()
    End Sub

    Private Sub UCListeProduitsFermer(ByVal sender As Object, ByVal e As System.EventArgs) Handles ucListeProduits.Fermer
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' Closing the product list hides it and enables the calculation area again, with no change
        ' to the ration.
        grdListeProduitsEquilibre.Visibility = Visibility.Collapsed
        grdCalcul.IsEnabled = True
    End Sub


#End Region

End Class
