Namespace ExtractionMelangeVue

    Partial Public Class ExtractionNutriments

        Private _listeProduitsChoisi As List(Of ProduitCalcul)

        Private _listeNutrimentsComplete As List(Of NutrimentsRationEnCours)

        Private _prixMB As Single = 0

        Private _prixMS As Single = 0

        Private _quantiteMB As Single = 0

        Private _quantiteMS As Single = 0

        Private _listeNutriments As List(Of NutrimentCalcul)

        Private _codeCalcul As Integer

        ''' <summary>
        ''' Sert à recalculer les valeurs des Nutriments par rapport à la MS.
        ''' </summary>
        ''' <remarks></remarks>
        Private _valeurMS As Single

        ''' <summary>
        ''' Builds the whole analysis at construction. _quantiteMS and _quantiteMB are only added
        ''' to, never reset, so each analysis relies on starting from zero.
        ''' </summary>
        Sub New(ByVal listeProduitsChoisi As List(Of ProduitCalcul), ByVal listeNutrimentsComplete As List(Of NutrimentsRationEnCours), ByVal codeCalcul As Integer)
            '  maintenat, listeRationsChoisi est List(of ProduitCalcul)
            Me._listeProduitsChoisi = listeProduitsChoisi
            Me._listeNutrimentsComplete = listeNutrimentsComplete
            Me._codeCalcul = codeCalcul
            RafraichitAnalyse()
        End Sub

        Private Sub RafraichitAnalyse()
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            Try
                'fait le total des nutriments sur tous les produits sélectionnés
                'les nutriments seront calculés en % MS
                'On ajoute les proportions de matières sèches 
                Dim listeNutrimentsAnalyseMB As New List(Of NutrimentCalcul)
                Dim listeNutrimentsRation As New List(Of Nutriment)
                Dim listeNutrimentsProduitChoisi As New List(Of NutrimentCalcul)
                listeNutrimentsRation = Me.RenvoieListeNutrimentsAnalyse() ' remplit la liste des nutriments en fonction du produit
                ' Must run first: it fills the totals that RecalculerValeurNutriments divides by.
                Me.CalculerQuantiteMBMS()
                ' With no dry matter quantity, prices are zeroed and the analysis is left empty.
                ' This also keeps the weighted average from dividing by zero.
                If _quantiteMS = 0 Then
                    Me._prixMS = 0
                    Me._prixMB = 0
                    Me._listeNutriments = New List(Of NutrimentCalcul)
                    Exit Sub
                End If
                For Each ingredient In listeNutrimentsRation
                    listeNutrimentsAnalyseMB.Add(CreerAnalyseByNutriment(ingredient))
                Next

                ' Order matters: the blend's dry matter (code 1) must be summed before
                ' RecalculerValeursMB uses it to convert each value to as fed.
                Me.RecalculerValeurNutriments(listeNutrimentsAnalyseMB)
                Me.RecalculerValeursMB(listeNutrimentsAnalyseMB)  'listeNutrimentsAnalyseMS tant que listeNutrimentsAnalyseMS et MB ne sont pas disctinctes
                Me.RecalculerPrix()
                'Nouvelle version ou la quantité est la même que la quanité de la ration
                'Refait la somme de toutes les quantités pour tous les nutriments

                Me._listeNutriments = listeNutrimentsAnalyseMB.OrderBy(Function(x) x.NutrimentX.Ordre_affichage).ToList
            Catch ex As Exception
                ' On failure the error is only logged, and _listeNutriments keeps its earlier
                ' value, which is Nothing if the first analysis failed.
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            End Try
        End Sub

        ''' <summary>
        ''' Recalcule les valeurs des calculs en MB.
        ''' </summary>
        ''' <param name="listeNutrimentsRation"></param>
        ''' <remarks></remarks>
        Private Sub RecalculerValeursMB(ByVal listeNutrimentsRation As List(Of NutrimentCalcul))
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            'METHODE 23 0E 13
            'Ci-dessous, le calcul se fait de cette façon ValeurMB = Valeur * MatièreSèche / 100
            'Exemple 72603 Valeur de matières sèches pour 5.20%, soit ValeurMB = 0.0278, soit quasiment 26x plus, ce qui correspond à environ 5.20% de MS
            Dim nutrimentMS = From nutr In listeNutrimentsRation Where nutr.Code_nutriment = 1 Select nutr
            ' SingleOrDefault throws if code 1 appears twice, and the Catch in RafraichitAnalyse
            ' then logs it.
            Dim analyseNutrimentMS = nutrimentMS.SingleOrDefault()
            If Not IsNothing(analyseNutrimentMS) Then
                Me._valeurMS = analyseNutrimentMS.Valeur
            Else
                ' Without a dry matter line, 100 makes ValeurMB equal to Valeur.
                Me._valeurMS = 100
            End If

            For Each nutr In listeNutrimentsRation
                ' Dry matter itself is copied unchanged, and so is every value when dry matter is
                ' 0. Example: 5.38 at 65 % dry matter gives 5.38 * 65 / 100 = 3.50 as fed.
                If Not nutr.Code_nutriment = 1 And Not Me._valeurMS = 0 Then
                    nutr.ValeurMB = nutr.Valeur * Me._valeurMS / 100
                Else
                    nutr.ValeurMB = nutr.Valeur
                End If
            Next
        End Sub

        ''' <summary>
        ''' Adds each product's share to every nutrient's Valeur, which starts at 0. Dry matter
        ''' (code 1) is weighted by as-fed quantity, the others by dry-matter quantity. Example:
        ''' product A has 10 kg as fed at 20 % MS (2 kg MS) and product B has 30 kg at 80 % (24 kg
        ''' MS). The blend's MS is 20*10/40 + 80*30/40 = 65. A nutrient at 10 on A and 5 on B gives
        ''' 10*2/26 + 5*24/26 = 5.38.
        ''' </summary>
        Private Sub RecalculerValeurNutriments(listeNutrimentsRation As List(Of NutrimentCalcul))
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            For Each produit In Me._listeProduitsChoisi
                Dim codeProduit As Integer = produit.Code_produit
                For Each ingredient In listeNutrimentsRation
                    'Ici, on cumule les valeurs de tous les produits sélectionnés
                    Dim codeNutriment = ingredient.Code_nutriment
                    Dim valeur = From nutr In _listeNutrimentsComplete Where nutr.Code_produit = codeProduit And nutr.Code_nutriment = codeNutriment
                    Dim valeur_analyse_nutriment_sur_produit As Single = 0
                    ' Dry matter is read from Valeur and the other nutrients from ValeurMS. A
                    ' missing dry matter row counts as 0.
                    If codeNutriment = 1 Then
                        'J'ai besoin de la valeur de la matière sèche (le nutriment N°1)
                        valeur_analyse_nutriment_sur_produit = Val(valeur.Select(Function(nutr) nutr.Valeur).SingleOrDefault)
                    Else
                        'ici, je demande la valeur en MS du même nutriment sur le même produit
                        Dim ingredientMS = From nutr In _listeNutrimentsComplete Where nutr.Code_produit = codeProduit And nutr.Code_nutriment = codeNutriment Select nutr
                        Dim NIngredientMS = ingredientMS.SingleOrDefault
                        ' A product without this nutrient adds nothing. Correct then stays False
                        ' for the blend, whatever the other products hold.
                        If IsNothing(NIngredientMS) Then
                            'C'est l'equivalent du btsansMS
                            'Le nutriment qui n'a pas de matière sèche est quand-même affiché
                            ingredient.Correct = False
                        Else
                            valeur_analyse_nutriment_sur_produit = NIngredientMS.ValeurMS
                        End If
                    End If
                    'du calcul dans la boucle précédente
                    Dim quantite_produit_selectionne As Single = 0
                    Dim quantite_totale_produits_analyses As Single
                    'On ajoute les proportions de matières sèches 
                    If codeNutriment = 1 Then
                        ' A product with no quantity weighs 0 in the sum.
                        If Not IsNothing(produit.Quantite_MB) Then quantite_produit_selectionne = produit.Quantite_MB
                        quantite_totale_produits_analyses = Me._quantiteMB
                    Else
                        If Not IsNothing(produit.Quantite_MS) Then quantite_produit_selectionne = produit.Quantite_MS
                        quantite_totale_produits_analyses = Me._quantiteMS
                    End If
                    ingredient.Valeur += valeur_analyse_nutriment_sur_produit * quantite_produit_selectionne / quantite_totale_produits_analyses
                Next
            Next

        End Sub

        ''' <summary>
        ''' Valeur starts at 0 because RecalculerValeurNutriments only adds to it.
        ''' </summary>
        Private Function CreerAnalyseByNutriment(nutriment As Nutriment) As NutrimentCalcul
            Dim nouvelleAnalyse As New NutrimentCalcul

            With nouvelleAnalyse
                .Code_calcul = Me._codeCalcul
                .Code_nutriment = nutriment.Code_nutriment
                .Code_user = Declarations.CODE_TECHNICIEN_BASE
                .Code_region_user = Declarations.CODE_REGION_BASE
                .Valeur = 0
                .NutrimentX = nutriment
            End With
            Return nouvelleAnalyse
        End Function

        Private Sub CalculerQuantiteMBMS()
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            'afin de calculer la part de matière sèche et chaque produit (déenominateur de la valeur en MS)
            For Each produit In Me._listeProduitsChoisi
                ' Quantities are refreshed on the product before being summed.
                produit.RafraichitQuantiteMSMB()
                ' A product missing either quantity is left out of both totals.
                If Not IsNothing(produit.Quantite_MS) And Not IsNothing(produit.Quantite_MB) Then
                    Me._quantiteMS += Val(produit.Quantite_MS)
                    Me._quantiteMB += Val(produit.Quantite_MB)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Donne la liste des nutriments baseé sur le premier produit sélectionner, 
        ''' et supprime les nutriments qui ne se retrouvent pas dans les autres produits.
        ''' Rempli automatiquement la liste de nutriments de chaque produit.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function RenvoieListeNutrimentsAnalyse() As List(Of Nutriment)

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            ' The first product that has nutrient rows sets the list, and products before it with
            ' none are passed over. A later product with none empties the list.
            Dim nutrimentsDuPremierProduit As New List(Of Nutriment)
            For Each produit In Me._listeProduitsChoisi

                'Ce travail ne concerne que le premier produit. Pour le deuxieme et les suivants, il faut utiliser le code pour supprimer
                If IsNothing(nutrimentsDuPremierProduit) OrElse nutrimentsDuPremierProduit.Count = 0 Then
                    'Premier passage, puisque nutrimentsDuPremierProduit est nouveau.
                    nutrimentsDuPremierProduit = (From nutr In Me._listeNutrimentsComplete Where nutr.Code_produit = produit.Code_produit Select nutr.NutrimentX).ToList
                Else
                    'Second passage, puisque nutrimentsDuPremierProduit à déjà des valeurs
                    Dim nutrimentsDuProduitCourant As List(Of Nutriment) = (From nutr In Me._listeNutrimentsComplete Where nutr.Code_produit = produit.Code_produit Select nutr.NutrimentX).ToList
                    ' ici, on sélectionne les nutriments qui se trouvent sur le premier produit et sur le produit courant.
                    If Not IsNothing(nutrimentsDuProduitCourant) AndAlso nutrimentsDuProduitCourant.Count > 0 Then
                        nutrimentsDuPremierProduit = nutrimentsDuPremierProduit.Where(Function(n) nutrimentsDuProduitCourant.Any(Function(c) c.Code_nutriment = n.Code_nutriment)).ToList
                    Else
                        'Si le produit ne contient pas de nutriments, aucun nutriment ne sera analysé!
                        nutrimentsDuPremierProduit = New List(Of Nutriment)
                        ' Leaving the loop here also leaves this product and the later ones
                        ' without ListeNutrimentsProduit.
                        Exit For
                    End If
                End If
                'chargement de la liste des nutriments pour chaque produit
                produit.ListeNutrimentsProduit = (From nutr In Me._listeNutrimentsComplete Where nutr.Code_produit = produit.Code_produit Select nutr).ToList
            Next
            ' An empty list gives an analysis with no nutrients.
            Return nutrimentsDuPremierProduit
        End Function

        ''' <summary>
        ''' Price per kg of dry matter: each product's price (the calculation's own price first)
        ''' weighted by its share of the blend's dry matter, as the blend sheet computes it. The
        ''' price per kg as fed follows from the blend's dry matter.
        ''' </summary>
        Private Sub RecalculerPrix()
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Me._prixMS = 0
            For Each produit In Me._listeProduitsChoisi
                If Val(produit.Quantite_MB) <> 0 Then
                    Dim prix As Single
                    If IsNothing(produit.ProduitCalculInfoX.Prix_kg) Then
                        prix = Val(produit.ProduitX.Prix_kg)
                    Else
                        prix = Val(produit.ProduitCalculInfoX.Prix_kg)
                    End If
                    Me._prixMS += prix * Val(produit.Quantite_MS) / Me._quantiteMS
                End If
            Next
            Me._prixMB = Me._prixMS * Me._valeurMS / 100
        End Sub

        Public Function RenvoieListeNutriments() As List(Of NutrimentCalcul)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Return Me._listeNutriments
        End Function

        ''' <summary>
        ''' Always has a value: 0 when the blend has no dry matter.
        ''' </summary>
        Public Function RenvoiePrixMS() As Single?
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Return Me._prixMS
        End Function

        Public Function RenvoiePrixMB() As Single?
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Return Me._prixMB
        End Function

    End Class

End Namespace
