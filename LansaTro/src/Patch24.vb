''' <summary>
''' Database maintenance patch 24 clears repeated formulation codes on regional and national
''' products, then deletes child rows whose parent record no longer exists, and finally removes the
''' patch record with code 22. AppliquerPatch runs the steps in a fixed sequence on the shared data
''' context db and the base connector, both inherited from PatchCommun. Most steps load a child
''' table and its parent table into memory and look up each child's parent by its composite key with
''' a LINQ query over the loaded list. Unmatched children are queued for deletion, and each step is
''' submitted before the next begins. Parent lists loaded once are reused by later steps that check
''' against the same parent table.
''' </summary>
Public Class Patch24
    Inherits PatchCommun

    ''' <summary>
    ''' Always returns the constant 24, the number under which this patch is identified.
    ''' </summary>
    Public Overrides Function GetNumeroPatch() As Integer
        Return 24
    End Function

    ''' <summary>
    ''' Returns a fixed label for the patch; the value is only descriptive text.
    ''' </summary>
    Public Overrides Function GetNomPatch() As String
        Return "Correction formules Libra"
    End Function

    ''' <summary>
    ''' Returns True only when every step has run without an exception. Each SubmitChanges call
    ''' persists its own batch, so a failure partway leaves the earlier steps saved and the later
    ''' ones not run.
    ''' </summary>
    Public Overrides Function AppliquerPatch() As Boolean

        Try
            ' tmpListeProduitRegional keeps the first product met for each formulation-and-region
            ' pair; any later product with the same pair loses its formulation. For example, if A,
            ' B and C share formula F in region R1 and D has F in R2, A and D keep F while B and C
            ' get Nothing, so which product keeps the code depends on the order the repository
            ' returns.
            Dim listeProduitRegional As List(Of ProduitRegional) = ProduitRegionalRepository.GetListeAllProduitsRegionaux()
            Dim tmpListeProduitRegional As New List(Of ProduitRegional)

            For Each produitRegional As ProduitRegional In listeProduitRegional

                ' Reset for each product, so a match found for one product never carries over to
                ' the next.
                Dim existe As Boolean = False

                ' Products without a formulation are skipped and never enter the comparison list,
                ' so they can neither lose a code nor cause another product to lose one.
                If Not IsNothing(produitRegional.Code_formulation) Then

                    'Si il y a une formule
                    'Si le code region du produit regional est le même on supprime le code formulation
                    For Each tmpProduitRegional As ProduitRegional In tmpListeProduitRegional

                        ' Linear search over the products kept so far, so this step grows with the
                        ' square of the product count. Both key parts must match, so the same
                        ' formulation in different regions is left alone.
                        If tmpProduitRegional.Code_formulation = produitRegional.Code_formulation And tmpProduitRegional.Code_region = produitRegional.Code_region Then
                            produitRegional.Code_formulation = Nothing
                            existe = True
                            Exit For

                        End If
                    Next
                    ' Only a product that keeps its code is added, so the list holds at most one
                    ' product per pair.
                    If existe = False Then
                        tmpListeProduitRegional.Add(produitRegional)
                    End If

                End If

            Next

            ' Persists the cleared formulation codes before the national pass, so that pass starts
            ' from saved regional data.
            db.SubmitChanges()

            ' Same first-one-wins rule as the regional pass, here grouped by formulation and
            ' country code.
            Dim listeProduitNational As List(Of ProduitNational) = (From source In db.ProduitNational Select source).ToList()
            Dim tmpListeProduitNational As New List(Of ProduitNational)

            For Each produitNational As ProduitNational In listeProduitNational

                Dim existe As Boolean = False

                If Not IsNothing(produitNational.Code_formulation) Then

                    'Si il y a une formule
                    'Si le code pays du produit national est le même on supprime le code formulation
                    For Each tmpProduitNational As ProduitNational In tmpListeProduitNational

                        ' A national product loses its code only when both formulation and country
                        ' match one already kept.
                        If tmpProduitNational.Code_formulation = produitNational.Code_formulation And tmpProduitNational.Code_pays = produitNational.Code_pays Then
                            produitNational.Code_formulation = Nothing
                            existe = True
                            Exit For

                        End If
                    Next
                    If existe = False Then
                        tmpListeProduitNational.Add(produitNational)
                    End If

                End If

            Next

            db.SubmitChanges()

            ' A button characteristic is an orphan when no model matches its model code, user code
            ' and user region code together.
            Dim listeCaracteristiqueModeleBouton As List(Of CaracteristiqueModeleBouton) = (From source In db.CaracteristiqueModeleBouton Select source).ToList()
            Dim listeModeles As List(Of Modele) = (From source In db.Modele Select source).ToList()

            For Each caracModele As CaracteristiqueModeleBouton In listeCaracteristiqueModeleBouton
                ' SingleOrDefault gives Nothing when no model matches, but throws when more than
                ' one does. That exception jumps to the Catch, so the patch stops and returns
                ' False.
                Dim leModele As Modele = (From source In listeModeles
                                 Where source.Code_modele = caracModele.Code_modele And _
                                 source.Code_user = caracModele.Code_user And _
                                 source.Code_region_user = caracModele.Code_region_user
                                 Select source).SingleOrDefault()

                ' DeleteOnSubmit only queues the row; it is removed by the SubmitChanges that
                ' follows the loop.
                If IsNothing(leModele) Then
                    db.CaracteristiqueModeleBouton.DeleteOnSubmit(caracModele)
                End If
            Next

            db.SubmitChanges()

            ' Regional model characteristics are matched on model code and region only, with no
            ' user key.
            Dim listeCaracteristiqueModeleRegionalBouton As List(Of CaracteristiqueModeleRegionalBouton) = (From source In db.CaracteristiqueModeleRegionalBouton Select source).ToList()
            Dim listeModeleRegional As List(Of ModeleRegional) = (From source In db.ModeleRegional Select source).ToList()

            For Each caracModele As CaracteristiqueModeleRegionalBouton In listeCaracteristiqueModeleRegionalBouton
                Dim leModeleRegional As ModeleRegional = (From source In listeModeleRegional
                                 Where source.Code_modele_regional = caracModele.Code_modele_regional And _
                                 source.Code_region = caracModele.Code_region
                                 Select source).SingleOrDefault()

                If IsNothing(leModeleRegional) Then
                    db.CaracteristiqueModeleRegionalBouton.DeleteOnSubmit(caracModele)
                End If
            Next

            db.SubmitChanges()

            ' National model characteristics are matched on model code and country.
            Dim listeCaracteristiqueModeleNationalBouton As List(Of CaracteristiqueModeleNationalBouton) = (From source In db.CaracteristiqueModeleNationalBouton Select source).ToList()
            Dim listeModeleNational As List(Of ModeleNational) = (From source In db.ModeleNational Select source).ToList()

            For Each caracModele As CaracteristiqueModeleNationalBouton In listeCaracteristiqueModeleNationalBouton
                Dim leModeleNational As ModeleNational = (From source In listeModeleNational
                                 Where source.Code_modele_national = caracModele.Code_modele_national And _
                                 source.Code_pays = caracModele.Code_pays
                                 Select source).SingleOrDefault()

                If IsNothing(leModeleNational) Then
                    db.CaracteristiqueModeleNationalBouton.DeleteOnSubmit(caracModele)
                End If
            Next

            db.SubmitChanges()

            Dim listeIndicateurCalCulOrphelin As List(Of IndicateurCalcul) = (From source In db.IndicateurCalcul Select source).ToList()
            ' listeCalcul is loaded once and reused by every later step that checks against
            ' calculations. No step deletes Calcul rows, so the loaded list stays consistent with
            ' the table.
            Dim listeCalcul As List(Of Calcul) = (From source In db.Calcul Select source).ToList()

            ' Calculation indicators are kept only when a calculation exists with the same
            ' calculation code, user code and user region code.
            For Each indicCalc As IndicateurCalcul In listeIndicateurCalCulOrphelin
                Dim leCalcul As Calcul = (From source In listeCalcul
                                 Where source.Code_calcul = indicCalc.Code_calcul And _
                                 source.Code_user = indicCalc.Code_user And _
                                 source.Code_region_user = indicCalc.Code_region_user
                                 Select source).SingleOrDefault()

                If IsNothing(leCalcul) Then
                    db.IndicateurCalcul.DeleteOnSubmit(indicCalc)
                End If
            Next

            db.SubmitChanges()

            ' Transitions are removed when no product matches their product code, user code and
            ' user region code.
            Dim listeTranstionITKRobot As List(Of TransitionITK) = (From source In db.TransitionITK Select source).ToList()
            Dim listeProduit As List(Of Produit) = (From source In db.Produit Select source).ToList()

            For Each ITK As TransitionITK In listeTranstionITKRobot
                Dim leProduit As Produit = (From source In listeProduit
                                 Where source.Code_produit = ITK.Code_produit And _
                                 source.Code_user = ITK.Code_user And _
                                 source.Code_region_user = ITK.Code_region_user
                                 Select source).SingleOrDefault()

                If IsNothing(leProduit) Then
                    db.TransitionITK.DeleteOnSubmit(ITK)
                End If
            Next

            db.SubmitChanges()

            ' Robot CI levels are checked against the calculation list loaded for the indicator
            ' step.
            Dim listeNiveauCIRobotCalcul As List(Of NiveauCIRobotCalcul) = (From source In db.NiveauCIRobotCalcul Select source).ToList()

            For Each object_ In listeNiveauCIRobotCalcul
                Dim leCalcul As Calcul = (From source In listeCalcul
                                 Where source.Code_calcul = object_.Code_calcul And _
                                 source.Code_user = object_.Code_user And _
                                 source.Code_region_user = object_.Code_region_user
                                 Select source).SingleOrDefault()

                If IsNothing(leCalcul) Then
                    db.NiveauCIRobotCalcul.DeleteOnSubmit(object_)
                End If
            Next

            db.SubmitChanges()

            Dim listeNutrimentProduitEpuisette As List(Of NutrimentProduitEpuisette) = (From source In db.NutrimentProduitEpuisette Select source).ToList()
            ' The list of these parent records is loaded once and shared by the three steps that
            ' follow, all matched on code, user code and user region code.
            Dim listeEpuisettes As List(Of Epuisette) = (From source In db.Epuisette Select source).ToList()

            For Each object_ In listeNutrimentProduitEpuisette
                Dim leEpuisette As Epuisette = (From source In listeEpuisettes
                                 Where source.Code_epuisette = object_.Code_epuisette And _
                                 source.Code_user = object_.Code_user And _
                                 source.Code_region_user = object_.Code_region_user
                                 Select source).SingleOrDefault()

                If IsNothing(leEpuisette) Then
                    db.NutrimentProduitEpuisette.DeleteOnSubmit(object_)
                End If
            Next

            db.SubmitChanges()

            ' Parameters are removed under the same rule as the nutrient rows above, against the
            ' same parent list.
            Dim listeParamProduitEpuisette As List(Of ParametreEpuisette) = (From source In db.ParametreEpuisette Select source).ToList()

            For Each object_ In listeParamProduitEpuisette
                Dim leEpuisette As Epuisette = (From source In listeEpuisettes
                                 Where source.Code_epuisette = object_.Code_epuisette And _
                                 source.Code_user = object_.Code_user And _
                                 source.Code_region_user = object_.Code_region_user
                                 Select source).SingleOrDefault()

                If IsNothing(leEpuisette) Then
                    db.ParametreEpuisette.DeleteOnSubmit(object_)
                End If
            Next

            db.SubmitChanges()

            ' Quantities are removed under the same rule, against the same parent list.
            Dim listeQuantiteProduitEpuisette As List(Of QuantiteProduitEpuisette) = (From source In db.QuantiteProduitEpuisette Select source).ToList()

            For Each object_ In listeQuantiteProduitEpuisette
                Dim leEpuisette As Epuisette = (From source In listeEpuisettes
                                 Where source.Code_epuisette = object_.Code_epuisette And _
                                 source.Code_user = object_.Code_user And _
                                 source.Code_region_user = object_.Code_region_user
                                 Select source).SingleOrDefault()

                If IsNothing(leEpuisette) Then
                    db.QuantiteProduitEpuisette.DeleteOnSubmit(object_)
                End If
            Next

            db.SubmitChanges()

            ' This step runs as a raw SQL statement through myBaseConnector, not through db. It
            ' deletes every MODELE_PRODUCTION row whose production code is absent from PRODUCTION,
            ' with no per-row loop.
            myBaseConnector.LanceRequete("DELETE from MODELE_PRODUCTION where Code_production not in (select Code_production from PRODUCTION)")

            ' The following calculation child tables are all cleaned by the same rule. A row
            ' survives only if listeCalcul holds a calculation with equal calculation code, user
            ' code and user region code.
            Dim listeCalculActionCalcul As List(Of CalculActionCalcul) = (From source In db.CalculActionCalcul Select source).ToList()

            For Each object_ In listeCalculActionCalcul
                Dim leCalcul As Calcul = (From source In listeCalcul
                                 Where source.Code_calcul = object_.Code_calcul And _
                                 source.Code_user = object_.Code_user And _
                                 source.Code_region_user = object_.Code_region_user
                                 Select source).SingleOrDefault()

                If IsNothing(leCalcul) Then
                    db.CalculActionCalcul.DeleteOnSubmit(object_)
                End If
            Next

            db.SubmitChanges()

            ' Calculation criteria are removed under the calculation-match rule above.
            Dim listeCalculCritere As List(Of CalculCritere) = (From source In db.CalculCritere Select source).ToList()

            For Each object_ In listeCalculCritere
                Dim leCalcul As Calcul = (From source In listeCalcul
                                 Where source.Code_calcul = object_.Code_calcul And _
                                 source.Code_user = object_.Code_user And _
                                 source.Code_region_user = object_.Code_region_user
                                 Select source).SingleOrDefault()

                If IsNothing(leCalcul) Then
                    db.CalculCritere.DeleteOnSubmit(object_)
                End If
            Next

            db.SubmitChanges()

            ' Economic criteria are removed under the same rule.
            Dim listeCalculCritereEco As List(Of CalculCritereEconomique) = (From source In db.CalculCritereEconomique Select source).ToList()

            For Each object_ In listeCalculCritereEco
                Dim leCalcul As Calcul = (From source In listeCalcul
                                 Where source.Code_calcul = object_.Code_calcul And _
                                 source.Code_user = object_.Code_user And _
                                 source.Code_region_user = object_.Code_region_user
                                 Select source).SingleOrDefault()

                If IsNothing(leCalcul) Then
                    db.CalculCritereEconomique.DeleteOnSubmit(object_)
                End If
            Next

            db.SubmitChanges()

            ' Breeding criteria are removed under the same rule.
            Dim listeCalculCritereElevage As List(Of CalculCritereElevage) = (From source In db.CalculCritereElevage Select source).ToList()

            For Each object_ In listeCalculCritereElevage
                Dim leCalcul As Calcul = (From source In listeCalcul
                                 Where source.Code_calcul = object_.Code_calcul And _
                                 source.Code_user = object_.Code_user And _
                                 source.Code_region_user = object_.Code_region_user
                                 Select source).SingleOrDefault()

                If IsNothing(leCalcul) Then
                    db.CalculCritereElevage.DeleteOnSubmit(object_)
                End If
            Next

            db.SubmitChanges()

            ' Environmental effect rows are removed under the same rule.
            Dim listeEffetEnvCalcul As List(Of EffetEnvironnementCalcul) = (From source In db.EffetEnvironnementCalcul Select source).ToList()

            For Each object_ In listeEffetEnvCalcul
                Dim leCalcul As Calcul = (From source In listeCalcul
                                 Where source.Code_calcul = object_.Code_calcul And _
                                 source.Code_user = object_.Code_user And _
                                 source.Code_region_user = object_.Code_region_user
                                 Select source).SingleOrDefault()

                If IsNothing(leCalcul) Then
                    db.EffetEnvironnementCalcul.DeleteOnSubmit(object_)
                End If
            Next

            db.SubmitChanges()

            ' Product nutrient rows are removed under the same rule.
            Dim listeNutrimentProdCalcul As List(Of NutrimentProduitCalcul) = (From source In db.NutrimentProduitCalcul Select source).ToList()

            For Each object_ In listeNutrimentProdCalcul
                Dim leCalcul As Calcul = (From source In listeCalcul
                                 Where source.Code_calcul = object_.Code_calcul And _
                                 source.Code_user = object_.Code_user And _
                                 source.Code_region_user = object_.Code_region_user
                                 Select source).SingleOrDefault()

                If IsNothing(leCalcul) Then
                    db.NutrimentProduitCalcul.DeleteOnSubmit(object_)
                End If
            Next

            db.SubmitChanges()

            ' Calculation product rows are removed under the same rule.
            Dim listeProduitCalcul As List(Of ProduitCalcul) = (From source In db.ProduitCalcul Select source).ToList()

            For Each object_ In listeProduitCalcul
                Dim leCalcul As Calcul = (From source In listeCalcul
                                 Where source.Code_calcul = object_.Code_calcul And _
                                 source.Code_user = object_.Code_user And _
                                 source.Code_region_user = object_.Code_region_user
                                 Select source).SingleOrDefault()

                If IsNothing(leCalcul) Then
                    db.ProduitCalcul.DeleteOnSubmit(object_)
                End If
            Next

            db.SubmitChanges()

            ' Regional products are fetched again here instead of reusing the first list. The
            ' composition and price checks therefore run against the current product set after the
            ' formulation pass.
            Dim listeProduitRegionalComposition As List(Of ProduitRegional) = ProduitRegionalRepository.GetListeAllProduitsRegionaux()
            Dim listeCompositionProduitRegional As List(Of CompositionProduitRegional) = (From source In db.CompositionProduitRegional Select source).ToList()
            For Each object_ In listeCompositionProduitRegional
                ' A composition links a composed product to a component in one region; it is
                ' dropped if the composed product is missing.
                Dim leProduitReg As ProduitRegional = (From source In listeProduitRegionalComposition
                                 Where source.Code_produit_regional = object_.Code_produit_regional_compose And _
                                 source.Code_region = object_.Code_region
                                 Select source).SingleOrDefault()

                If IsNothing(leProduitReg) Then
                    db.CompositionProduitRegional.DeleteOnSubmit(object_)
                End If

                ' The row is checked a second time for its component, so it is also dropped when
                ' only the component is missing in that region.
                Dim leProduitRegComp As ProduitRegional = (From source In listeProduitRegionalComposition
                                 Where source.Code_produit_regional = object_.Code_produit_regional_composant And _
                                 source.Code_region = object_.Code_region
                                 Select source).SingleOrDefault()

                If IsNothing(leProduitRegComp) Then
                    db.CompositionProduitRegional.DeleteOnSubmit(object_)
                End If
            Next

            db.SubmitChanges()

            ' Price types are matched on regional product code and region against the list
            ' reloaded for the composition step.
            Dim listeTypePrixProduitRegional As List(Of TypePrixProduitRegional) = (From source In db.TypePrixProduitRegional Select source).ToList()

            For Each object_ In listeTypePrixProduitRegional
                Dim leProduitReg As ProduitRegional = (From source In listeProduitRegionalComposition
                                 Where source.Code_produit_regional = object_.Code_produit_regional And _
                                 source.Code_region = object_.Code_region
                                 Select source).SingleOrDefault()

                If IsNothing(leProduitReg) Then
                    db.TypePrixProduitRegional.DeleteOnSubmit(object_)
                End If
            Next

            db.SubmitChanges()

            Dim listeNutrimentProduitNational As List(Of NutrimentProduitNational) = (From source In db.NutrimentProduitNational Select source).ToList()
            ' National products are read directly from db again rather than reusing the list from
            ' the formulation pass.
            Dim listeProduitNationalNutriment As List(Of ProduitNational) = (From source In db.ProduitNational Select source).ToList()

            ' A national nutrient row is removed when no national product matches its product code
            ' and country code.
            For Each object_ In listeNutrimentProduitNational
                Dim leProduitReg As ProduitNational = (From source In listeProduitNationalNutriment
                                 Where source.Code_produit_national = object_.Code_produit_national And _
                                 source.Code_pays = object_.Code_pays
                                 Select source).SingleOrDefault()

                If IsNothing(leProduitReg) Then
                    db.NutrimentProduitNational.DeleteOnSubmit(object_)
                End If
            Next

            db.SubmitChanges()

            ' Looks up the patch record with code 22 and deletes it. Nothing happens when it is
            ' absent, and SubmitChanges is called only when there is a record to remove.
            Dim myPatch As Patch = (From pt In db.Patch Where pt.Code_patch = 22 Select pt).SingleOrDefault()
            If Not IsNothing(myPatch) Then
                db.Patch.DeleteOnSubmit(myPatch)
                db.SubmitChanges()
            End If

            ' Reached only after every step and submission has completed.
            Return True

        Catch ex As Exception
            ' Any exception from a query, SingleOrDefault, SubmitChanges or the raw SQL is logged
            ' with the current method. Execution then falls through to Return False.
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try

        Return False

    End Function

End Class
