' Handles the input dialogs and info overlays of the ration calculation page, and the swap between
' a main ration and its alternative. The validate handlers hide their grid and write the control's
' result back into RationEnCours, either as a rearing criterion or as sieving nutrient rows for
' the products selected in ucProduitRation. The sieving case then recalculates the whole ration.
' The image handlers change the mouse cursor and open grdCriteresInfo with one border, and a click
' on that grid closes it again. ValiderPermutation exchanges view-model data and step 4 between
' the two rations, rebuilds step 4.5 from step 4, recalculates, prunes the constraint steps and
' finally calls RafraichitRation on the owning page to rebind the product grid to step 4.5.
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class CalculRation


    ''' <summary>
    ''' Closes the environment overlay and stores the control's result as a Single on rearing
    ''' criterion code 4 of the current ration; unlike the sieving handler, no recalculation is
    ''' started here.
    ''' </summary>
    Private Sub UcSaisieEnvironnementValider(sender As Object, e As EventArgs) Handles ucSaisieEnvironnement.Valider
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        grdSaisieEnvironnement.Visibility = Windows.Visibility.Collapsed

        ' L'UC valide lui même la pail_mat_type et on force alors la valeur sur la ration à recalculer
        Dim crit_type_mat_mod As CalculCritereElevage = (From crit In RationEnCours.CriteresViewModel.ListeCalculCritereElevage
                                                         Where crit.Code_critere_elevage = 4
                                                         Select crit).SingleOrDefault
        ' SingleOrDefault expects at most one criterion with code 4 and raises an exception if the
        ' list holds several; CSng converts resultat to the Single kept in Valeur.
        crit_type_mat_mod.Valeur = CSng(ucSaisieEnvironnement.resultat)
    End Sub

    ''' <summary>
    ''' Closing without validating only hides the overlay and leaves the criteria as they were.
    ''' </summary>
    Private Sub UcSaisieEnvironnementFermer(sender As Object, e As EventArgs) Handles ucSaisieEnvironnement.Fermer
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        grdSaisieEnvironnement.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Same pattern as the environment handler, but the result is written to rearing criterion code
    ''' 5.
    ''' </summary>
    Private Sub UcSaisiePotentielValider(sender As Object, e As EventArgs) Handles ucSaisiePotentiel.Valider
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        grdSaisiePotentiel.Visibility = Windows.Visibility.Collapsed

        ' L'UC valide lui même la type_potentiel et on force alors la valeur sur la ration à recalculer
        Dim crit_type_pot_mod As CalculCritereElevage = (From crit In RationEnCours.CriteresViewModel.ListeCalculCritereElevage
                                                             Where crit.Code_critere_elevage = 5
                                                             Select crit).SingleOrDefault
        crit_type_pot_mod.Valeur = CSng(ucSaisiePotentiel.resultat)
    End Sub

    Private Sub UcSaisiePotentielFermer(sender As Object, e As EventArgs) Handles ucSaisiePotentiel.Fermer
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        grdSaisiePotentiel.Visibility = Windows.Visibility.Collapsed
    End Sub


    ''' <summary>
    ''' Writes the four sieving fractions entered in ucSaisieTamisage as nutrient rows for every
    ''' product selected in the ration grid, then recalculates the ration.
    ''' </summary>
    Private Sub UcSaisieTamisageValider(sender As Object, e As EventArgs) Handles ucSaisieTamisage.Valider
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        grdSaisieTamisage.Visibility = Windows.Visibility.Collapsed

        Dim crit_type_mat_mod As CalculCritereElevage = (From crit In RationEnCours.CriteresViewModel.ListeCalculCritereElevage
                                                             Where crit.Code_critere_elevage = 5
                                                             Select crit).SingleOrDefault

        ' Gestion du tamisage
        ' On boucle sur les produits sélectionnés dans le datagrid
        Dim myListeCodeProduit As New List(Of Integer)
        ' The selected product codes are copied first, so the later additions and removals on
        ' ListeNutrimentsEnCours work on a fixed set of products; with no selection the nested
        ' loop does nothing and only the final recalculation runs.
        For Each myProduitRationLite In ucProduitRation.dgRation.SelectedItems
            myListeCodeProduit.Add(myProduitRationLite.Code_produit)
        Next

        Dim i As Integer

        ' Index i picks both the entry in resultat and the nutrient code 136 - i: i = 0 gives 136,
        ' i = 1 gives 135, i = 2 gives 134 and i = 3 gives 133, in the order of the four rows
        ' listed below.
        For i = 0 To 3 '0 c'est PB et pas D0
            ' On balaye tous les produits qui sont modifiés et pour chacun, on teste les 4 fractions
            For Each codeProduit In myListeCodeProduit

                ' Les 4 tamisages pour un element donné (4 lignes)
                Dim nutriment As NutrimentsRationEnCours = (From source In RationEnCours.ListeNutrimentsEnCours
                                                            Where source.Code_produit = codeProduit _
                                 And source.Code_nutriment = 136 - i
                                                            Select source).SingleOrDefault

                '1ère ligne    PB       10,2          8,7
                '2ème ligne    D0       63,1          53,8
                '3ème ligne    D1       57,5          49
                '4ème ligne    D2       46,2          39,4


                'valeur=='' littéral null' ou 'indéfini' ou chaîne vide ''
                If IsNothing(ucSaisieTamisage.resultat.Item(i)) Then
                    ' Supprimer la ligne si elle existe
                    If Not IsNothing(nutriment) Then
                        ' An empty entry clears that fraction: the existing row for this product
                        ' and nutrient code is removed, and nothing happens if there was none.
                        RationEnCours.ListeNutrimentsEnCours.Remove(nutriment)
                    End If
                Else ' Une valeur est renseignée dans le Tb
                    ' Valeur and ValeurMS both receive the entered value, then
                    ' RafraichitQuantiteMSMB is called so the derived quantities follow the new
                    ' value.
                    If Not IsNothing(nutriment) Then 'mise à jour de la valeur existante
                        nutriment.Valeur = ucSaisieTamisage.resultat.Item(i)
                        nutriment.ValeurMS = ucSaisieTamisage.resultat.Item(i)
                        nutriment.RafraichitQuantiteMSMB()
                    Else  ' Ajout d'une ligne
                        ' A row is created only when the product has none yet for this nutrient
                        ' code; with two selected products and four filled fractions, up to eight
                        ' rows can be added in one validation.
                        Dim myNutrimentCreation As New NutrimentsRationEnCours

                        myNutrimentCreation.Code_calcul = RationEnCours.Code_calcul
                        myNutrimentCreation.Code_nutriment = (136 - i)
                        myNutrimentCreation.Code_produit = codeProduit
                        ' The new row is attributed to the base technician and region constants,
                        ' and its Ms flag is set to False.
                        myNutrimentCreation.Code_user = Declarations.CODE_TECHNICIEN_BASE
                        myNutrimentCreation.Code_region_user = Declarations.CODE_REGION_BASE
                        myNutrimentCreation.Ms = False
                        myNutrimentCreation.ValeurMS = ucSaisieTamisage.resultat.Item(i)
                        myNutrimentCreation.Valeur = ucSaisieTamisage.resultat.Item(i)
                        myNutrimentCreation.RafraichitQuantiteMSMB()

                        With myNutrimentCreation
                            .Gere_par = "T"
                            ' NutrimentX and ProduitX are looked up by code before the row joins
                            ' the list; ProduitViewModel.GetElementByCode receives -1 for its two
                            ' other arguments.
                            .NutrimentX = NutrimentRepository.GetElementByCode((136 - i))
                            .ProduitX = ProduitViewModel.GetElementByCode(codeProduit, -1, -1)

                            ' On l'ajoute à la liste des nutriments existants
                            RationEnCours.ListeNutrimentsEnCours.Add(myNutrimentCreation)
                        End With
                    End If
                End If

            Next
        Next

        ' On rejoue aussi les vieux calculs pour pas casser ce qui marche + fail si tables absentes

        RationEnCours.RecalculeTout()

    End Sub

    Private Sub UcSaisieTamisageFermer(sender As Object, e As EventArgs) Handles ucSaisieTamisage.Fermer
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        grdSaisieTamisage.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Shared by the six clickable info images: entering any of them shows the zoom-in cursor.
    ''' </summary>
    Private Sub ImgPVJBMouseEnter(sender As Object, e As MouseEventArgs) Handles imgPVJB.MouseEnter, imgCI1.MouseEnter, imgCI1Icownic.MouseEnter, imgCI1IcownicEn.MouseEnter _
        , imgRecommendationGMQ.MouseEnter, imgRecommendationGMQ2019.MouseEnter
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' The cursor file is read from the REP_APPLI folder on every entry, and
        ' Mouse.OverrideCursor applies it across the whole application until it is reset.
        Dim monCurseurZoomPlus As New Cursor(REP_APPLI & "/Images/Logos/zoom+.cur")
        Mouse.OverrideCursor = monCurseurZoomPlus
    End Sub

    Private Sub ImgPVJBMouseLeave(sender As Object, e As MouseEventArgs) Handles imgPVJB.MouseLeave, imgCI1.MouseLeave, imgCI1Icownic.MouseLeave, imgCI1IcownicEn.MouseLeave _
        , imgRecommendationGMQ.MouseLeave, imgRecommendationGMQ2019.MouseLeave
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Setting OverrideCursor to Nothing gives control back to the normal per-element cursors.
        Mouse.OverrideCursor = Nothing
    End Sub

    ''' <summary>
    ''' Opens grdCriteresInfo with a border chosen by the clicked image; as the Handles list shows,
    ''' some images raise this on button down and others on button up.
    ''' </summary>
    Private Sub ImgPVJBMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) _
        Handles imgPVJB.MouseLeftButtonDown, imgCI1.MouseLeftButtonUp, imgCI1Icownic.MouseLeftButtonUp, imgCI1IcownicEn.MouseLeftButtonUp _
        , imgRecommendationGMQ.MouseLeftButtonDown, imgRecommendationGMQ2019.MouseLeftButtonUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' CacherBorders runs first, before one of the borders below is made visible.
        CacherBorders()
        grdCriteresInfo.Visibility = Windows.Visibility.Visible

        If sender.Equals(imgPVJB) Then
            PVBorder.Visibility = Windows.Visibility.Visible

        ElseIf sender.Equals(imgCI1) Or sender.Equals(imgCI1Icownic) Or sender.Equals(imgCI1IcownicEn) Then
            CIBorder.Visibility = Windows.Visibility.Visible

        ElseIf PUBLICATION_CDC_NOV_2018 Then
            GMQBorder2019.Visibility = Windows.Visibility.Visible
        Else
            GMQBorder.Visibility = Windows.Visibility.Visible

        End If
    End Sub


    ''' <summary>
    ''' While the pointer is over the info overlay the cursor becomes zoom-out, showing that a click
    ''' will close it.
    ''' </summary>
    Private Sub GrdCriteresInfoMouseEnter(sender As Object, e As MouseEventArgs) Handles grdCriteresInfo.MouseEnter
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim monCurseurZoomMoins As New Cursor(REP_APPLI & "/Images/Logos/zoom-.cur")
        Mouse.OverrideCursor = monCurseurZoomMoins
    End Sub

    Private Sub GrdCriteresInfoMouseLeave(sender As Object, e As MouseEventArgs) Handles grdCriteresInfo.MouseLeave
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Mouse.OverrideCursor = Nothing
    End Sub

    Private Sub GrdCriteresInfoMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles grdCriteresInfo.MouseLeftButtonDown
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' A left click anywhere on the overlay collapses it.
        grdCriteresInfo.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Swaps the main ration and its alternative, then refreshes the page that owns the main
    ''' ration.
    ''' </summary>
    Public Sub ValiderPermutation(rationPrincipal As Ration, rationAlternative As Ration)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim rationTransfert As Ration
        Dim rationACharger As Ration

        ' When a parent page is set, this page is showing the alternative, so the parent ration
        ' receives the data and the current ration is the one loaded; otherwise the current ration
        ' receives the data and its alternative is loaded.
        If Not IsNothing(parentPage) Then
            rationTransfert = RationEnCours.RationParent
            rationACharger = RationEnCours
        Else
            rationTransfert = RationEnCours
            rationACharger = RationEnCours.RationAlternative
        End If

        ' Inversion des 2 ActionCalculViewModel
        ChangerValeurs(rationTransfert.ActionCalculViewModel.ListeActionCalcul, rationACharger.ActionCalculViewModel.ListeActionCalcul)
        ' Each call passes the receiving ration's collection first and the loaded ration's second,
        ' covering the criteria lists, the five single actions and the rationing plan.
        ChangerValeurs(rationTransfert.CriteresViewModel.ListeCalculCritere, rationACharger.CriteresViewModel.ListeCalculCritere)
        ChangerValeurs(rationTransfert.CriteresViewModel.ListeCalculCritereEconomique, rationACharger.CriteresViewModel.ListeCalculCritereEconomique)
        ChangerValeurs(rationTransfert.CriteresViewModel.ListeCalculCritereElevage, rationACharger.CriteresViewModel.ListeCalculCritereElevage)
        ChangerValeurs(rationTransfert.ActionCalculViewModel.ActionProficell, rationACharger.ActionCalculViewModel.ActionProficell)
        ChangerValeurs(rationTransfert.ActionCalculViewModel.ActionExcelflore, rationACharger.ActionCalculViewModel.ActionExcelflore)
        ChangerValeurs(rationTransfert.ActionCalculViewModel.ActionSandibpro, rationACharger.ActionCalculViewModel.ActionSandibpro)
        ChangerValeurs(rationTransfert.ActionCalculViewModel.ActionTwinboost, rationACharger.ActionCalculViewModel.ActionTwinboost)
        ChangerValeurs(rationTransfert.ActionCalculViewModel.ActionCarnelite, rationACharger.ActionCalculViewModel.ActionCarnelite)
        ChangerValeurs(rationTransfert.Plan_rationnement, rationACharger.Plan_rationnement)

        ' Permutation des étapes
        ' Sauvegarde de l'étape 4 de la ration principale
        Dim etape45Origine, etape4Origine, etape4Alternative, etape45 As EtapeCalcul
        ' Step 4 of rationPrincipal is found by Numero, cloned and stored at index 2 of the
        ' receiving ration's step list, so that list needs at least three steps; the alternative's
        ' step 4 is cloned into index 2 of the loaded ration in the same way.
        etape45Origine = (From et In rationPrincipal.ListeEtapesCalcul
                          Where et.Numero = 4
                          Select et).SingleOrDefault

        rationTransfert.ListeEtapesCalcul(2) = CloneObjet(etape45Origine)
        etape4Alternative = (From et In rationAlternative.ListeEtapesCalcul
                                                  Where et.Numero = 4
                                                  Select et).SingleOrDefault
        rationACharger.ListeEtapesCalcul(2) = CloneObjet(etape4Alternative)
        ' Step 4 is read back from the receiving list after the replacement, so etape4Origine
        ' refers to the clone just stored, as long as index 2 holds the step numbered 4.
        etape4Origine = (From et In rationTransfert.ListeEtapesCalcul
                         Where et.Numero = 4
                         Select et).SingleOrDefault
        ' Recopie de l'étape 4 sur l'étape 45
        etape45 = (From et In rationTransfert.ListeEtapesCalcul
                         Where et.Numero = 4.5
                         Select et).SingleOrDefault

        ' Both product lists of step 4.5 are replaced by new lists of fresh ProduitCalcul
        ' instances filled by CopyFrom, so their entries are separate objects from those of step
        ' 4.
        etape45.Donnees.ListeProduitCalcul = New List(Of ProduitCalcul)
        For Each produit In etape4Origine.Donnees.ListeProduitCalcul
            Dim nouveauProduit As New ProduitCalcul
            nouveauProduit.CopyFrom(produit)
            etape45.Donnees.ListeProduitCalcul.Add(nouveauProduit)
        Next
        etape45.Donnees.ListeProduitCumulee = New List(Of ProduitCalcul)
        For Each produit In etape4Origine.Donnees.ListeProduitCumulee
            Dim nouveauProduit As New ProduitCalcul
            nouveauProduit.CopyFrom(produit)
            etape45.Donnees.ListeProduitCumulee.Add(nouveauProduit)
        Next

        ' The receiving ration takes a cloned copy of the loaded ration's nutrient list, so the
        ' recalculation that follows works on the loaded ration's nutrients.
        rationTransfert.ListeNutrimentsEnCours = CloneListe(rationACharger.ListeNutrimentsEnCours)

        ' Relancer le calcul de la ration principale
        rationTransfert.RecalculeTout()

        ' Masquage des produits principaux de la ration secondaire et colorations en fonction des valeurs de tamisage
        rationTransfert.RationAlternative = rationACharger
        ' Product codes in group 2 from the cumulated list of any step coded 5 in the loaded
        ' ration are kept only if step 4 also holds them in group 2; the others are removed from
        ' the product lists of steps coded 11 and 13 in the receiving ration.
        Try
            ' Mise à jour des contraintes

            ' Liste des produits au cumulé de l'étape 4 de la ration principale à conserver
            ' Liste des produits à retirer
            Dim listeProduitEtape5Onglet As New List(Of Integer)
            Dim listeProduitASupprimerEtape5Onglet As New List(Of Integer)
            Dim existeDansEtape4 As Boolean
            For Each etape5Onglet In rationACharger.ListeEtapesCalcul
                If etape5Onglet.Code_etape_calcul = 5 Then
                    For Each produitOnglet In etape5Onglet.Donnees.ListeProduitCumulee
                        If produitOnglet.Code_groupe_produit = 2 Then
                            listeProduitEtape5Onglet.Add(produitOnglet.Code_produit)
                        End If
                    Next
                End If
            Next

            ' Example: if the step-5 lists give group-2 codes 10 and 20 and etape4Origine's
            ' cumulated list holds only 10 in group 2, then 20 is marked for removal; a code found
            ' twice is marked twice, and the second RemoveAll finds nothing.
            For Each produitOnglet In listeProduitEtape5Onglet
                existeDansEtape4 = False
                For Each produitEtape4 In etape4Origine.Donnees.ListeProduitCumulee
                    If produitEtape4.Code_groupe_produit = 2 And produitEtape4.Code_produit = produitOnglet Then
                        existeDansEtape4 = True
                    End If
                Next
                If Not (existeDansEtape4) Then
                    listeProduitASupprimerEtape5Onglet.Add(produitOnglet)
                End If
            Next

            For Each produitASupprimer In listeProduitASupprimerEtape5Onglet
                For Each etape5Onglet In rationTransfert.ListeEtapesCalcul
                    If etape5Onglet.Code_etape_calcul = 11 Or etape5Onglet.Code_etape_calcul = 13 Then
                        ' RemoveAll deletes every entry with that product code from the list,
                        ' whatever its group.
                        etape5Onglet.Donnees.ListeProduitCalcul.RemoveAll(Function(p) p.Code_produit = produitASupprimer)
                    End If

                Next
            Next

        Catch ex As Exception
            ' An exception in the pruning is written to the log and sent with EnvoieLog(True,
            ' False); the flags below and the refresh still run afterwards.
            EcritLog(ex.Message)
            EnvoieLog(True, False)
        End Try
        ' The flags mark the receiving ration as the main screen and its alternative as the
        ' alternative screen, and record that a permutation took place.
        rationTransfert.EcranRationAlternative = False
        rationTransfert.RationAlternative.EcranRationAlternative = True
        rationTransfert.PermutationEffectuee = True

        ' The refresh goes to the parent page when there is one, so the page that owns the main
        ' ration rebinds its grid to the rebuilt step 4.5.
        If Not IsNothing(parentPage) Then
            parentPage.RafraichitRation(etape45)
        Else
            RafraichitRation(etape45)
        End If

    End Sub

    ''' <summary>
    ''' Binds the ration product grid to the cumulated product list of the given step 4.5, then
    ''' refreshes the action buttons and the related button states.
    ''' </summary>
    Public Sub RafraichitRation(etape45 As EtapeCalcul)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Recopie de la ration principale avec les produits en contreindication
        ucProduitRation.SetDgRationItemsSource(etape45.Donnees.ListeProduitCumulee)

        MiseAJourAffichageBoutonAction()
        MettreAJoursBoutonsIcownic()

    End Sub

End Class
