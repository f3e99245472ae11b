' Adds or removes the on-screen mineral mix as a product in step 4 of the ration being edited,
' then recalculates the ration. SauvegarderProduitRation links the ration to the mix's recipe,
' finds the matching product and hands it to AjouterProduitRation. SupprimerProduitRation clears
' that link and drops the mineral-card product. Both paths rebuild the step's cumulated list
' through Ration.AjouterProduitCalcul, refill the calculated list with copies of it, and finish in
' MettreAJourRation. The three fields are set once in the constructor and shared by every method.
Imports LansaTro.Evremex.Repository

Namespace Evremex

    Public Class MineralRationHelper
        Private _rationEnCours As Ration
        Private _mineralEvremex As LansaTro.Evremex.Model.MineralEvremex
        Private _repository As IEvremexRepository

        ''' <summary>
        ''' No argument is checked here. SauvegarderProduitRation tolerates a missing ration, but
        ''' the other paths use the ration and the mix without a check.
        ''' </summary>
        Public Sub New(ByVal rationEnCours As Ration, mineral As LansaTro.Evremex.Model.MineralEvremex, repository As IEvremexRepository)
            _rationEnCours = rationEnCours
            _mineralEvremex = mineral
            _repository = repository
        End Sub

        ''' <summary>
        ''' Produit Evremex dans la ration
        ''' </summary>
        ''' <remarks>Le evremex en cours de la ration existe => on remplace par celui affiché</remarks>
        Friend Sub SauvegarderProduitRation()
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            ' With no ration nothing is saved, not even the recipe link.
            If Not IsNothing(_rationEnCours) Then
                ' EvremexEnCours must be set first, because the next line copies its recipe
                ' code onto the ration.
                _rationEnCours.EvremexEnCours = _repository.RecetteRepository.GetElementById(_mineralEvremex.CodeParametre)
                _rationEnCours.Code_evremex_recette_parametres = _rationEnCours.EvremexEnCours.Code_evremex_recette_parametres
                ' The product is looked up by the mix's base code and formula code. CodeBase is
                ' read through Value, so it must hold a value here. If no product matches, the
                ' recipe link set above stays but no product is added to the ration.
                Dim produitEvremexExistant As Produit = ProduitRepository.GetProduitByFormule(_mineralEvremex.Combinaison.CodeBase.Value, _mineralEvremex.Combinaison.Formule.CodeFormule)
                If Not IsNothing(produitEvremexExistant) Then
                    ProduitRepository.SetMineralAffiche(produitEvremexExistant)
                    AjouterProduitRation(produitEvremexExistant)
                    ' The ration's price date is overwritten only when the mix carries one;
                    ' otherwise the earlier date is kept.
                    If Not IsNothing(_mineralEvremex.DateCalculPrix) Then
                        _rationEnCours.Date_calcul_prix_evremex = _mineralEvremex.DateCalculPrix
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Undoes SauvegarderProduitRation. It clears the recipe link, keeps every step 4 product
        ''' except the mineral-card one and recalculates. Finally it queues the removed mineral for
        ''' unarchiving when the ration has a CDC state to confirm.
        ''' </summary>
        Friend Sub SupprimerProduitRation()
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                'Supprimer le mineral Evremex de la ration
                _rationEnCours.EvremexEnCours = Nothing
                _rationEnCours.Code_evremex_recette_parametres = Nothing
                Dim etapeProduit = _rationEnCours.GetEtapeByNumero(4)

                Dim mineral As Produit = Nothing
                'Retirer le produit dans la liste des produits de la ration
                Dim listeProduitsEtape4 As New List(Of ProduitExtended)
                ' Products flagged Mineral_carte are set aside instead of kept. If several carry
                ' the flag, the last one seen is the one passed on at the end. If none does,
                ' Nothing is passed.
                For Each produit As ProduitCalcul In etapeProduit.Donnees.ListeProduitCalcul
                    Dim produitInfos As New ProduitExtended
                    produitInfos.Produit = produit.ProduitX
                    produitInfos.Code_groupe_produit = produit.Code_groupe_produit
                    If Not produit.ProduitX.Mineral_carte Then
                        listeProduitsEtape4.Add(produitInfos)
                    Else
                        mineral = produit.ProduitX
                    End If
                Next

                ' The selected codes are read from the calculated list before that list is
                ' replaced, so they still include the mineral's code.
                Dim listeCodesProduitsSelectionnes As New List(Of Integer)
                If Not IsNothing(etapeProduit.Donnees.ListeProduitCalcul) Then
                    listeCodesProduitsSelectionnes = (From item In etapeProduit.Donnees.ListeProduitCalcul
                                                      Select item.Code_produit).ToList
                End If

                ' The cumulated list is rebuilt from the kept products only, which is what takes
                ' the mineral out of the step.
                Dim listeProduitCalculCumules = _rationEnCours.AjouterProduitCalcul(listeProduitsEtape4, listeCodesProduitsSelectionnes, etapeProduit.Donnees.ListeProduitCalcul)

                etapeProduit.Donnees.ListeProduitCumulee = listeProduitCalculCumules

                ' The calculated list becomes copies of the cumulated entries. Each copy shares
                ' its ProduitCalculInfoX with its cumulated entry, so editing one's info edits the
                ' other's.
                etapeProduit.Donnees.ListeProduitCalcul = New List(Of ProduitCalcul)
                For Each produit As ProduitCalcul In etapeProduit.Donnees.ListeProduitCumulee
                    Dim item As New ProduitCalcul
                    item.CopyFrom(produit)
                    item.ProduitCalculInfoX = produit.ProduitCalculInfoX
                    etapeProduit.Donnees.ListeProduitCalcul.Add(item)
                Next

                ' Recalculation runs only after both step 4 lists have been rebuilt without the
                ' mineral.
                MettreAJourRation()

                If Not IsNothing(_rationEnCours.EtatCDCAConfirmer) Then
                    _rationEnCours.EtatCDCAConfirmer.AjouterProduitADesarchiever(mineral)
                End If
            Catch ex As Exception
                ' A bare Throw rethrows the same exception with its original stack trace. Nothing
                ' is rolled back, so a failure midway leaves the recipe link already cleared.
                Throw
            End Try

        End Sub

        ''' <summary>
        ''' Re-runs the ration calculation after a step 4 change. At step 5 a single RecalculeTout
        ''' is enough. From any other step, the ration is moved to step 4, recalculated, checked by
        ''' VerifierEtape4(True), advanced and recalculated again, so it ends on whatever step
        ''' SetEtapeSuivant chooses.
        ''' </summary>
        Private Sub MettreAJourRation()
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            ' OnProduitChanged is raised before any recalculation, in both branches.
            _rationEnCours.OnProduitChanged()
            If _rationEnCours.EtapeEnCours.Code_etape_calcul = 5 Then
                _rationEnCours.RecalculeTout()
            Else
                _rationEnCours.SetEtapeByNumero(4)
                _rationEnCours.RecalculeTout()
                _rationEnCours.VerifierEtape4(True)
                _rationEnCours.SetEtapeSuivant()
                _rationEnCours.RecalculeTout()
            End If
        End Sub

        ''' <summary>
        ''' Puts produitAAjouter into step 4. Its quantities come from the mix's ModeEmploi and its
        ''' name from the mix. Its price also comes from the mix unless the mix price was saved.
        ''' </summary>
        Private Sub AjouterProduitRation(produitAAjouter As Produit)
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                Dim etapeProduits = _rationEnCours.GetEtapeByNumero(4)

                'Restaurer la liste des produits depuis la liste cumulée car produits issus de la recherche => ne peuvent pas être dans la liste produits calculés
                Dim listeProduitsEtape4 As New List(Of ProduitExtended)
                ' Built from the cumulated list, skipping any mineral-card product, so an earlier
                ' mineral-card product is dropped before the new one goes in.
                For Each produit As ProduitCalcul In etapeProduits.Donnees.ListeProduitCumulee
                    If Not produit.ProduitX.Mineral_carte Then
                        Dim prodExtended As New ProduitExtended
                        prodExtended.Produit = produit.ProduitX
                        prodExtended.Code_groupe_produit = produit.Code_groupe_produit
                        listeProduitsEtape4.Add(prodExtended)
                    End If
                Next

                Dim produitAAjouterExtended As New ProduitExtended
                produitAAjouterExtended.Produit = produitAAjouter
                ' The added product always carries group code 0.
                produitAAjouterExtended.Code_groupe_produit = 0
                listeProduitsEtape4.Add(produitAAjouterExtended)

                'Retrouver la sélection des produits applicables à la formule
                Dim listeCodesProduitsSelectionnes As New List(Of Integer)
                If Not IsNothing(etapeProduits.Donnees.ListeProduitCalcul) Then
                    listeCodesProduitsSelectionnes = (From item In etapeProduits.Donnees.ListeProduitCalcul
                                                      Select item.Code_produit).ToList
                End If

                'Recalculer la liste de produits pour déclencher le recalcul de la matière sèche
                Dim listeProduitCalcul = _rationEnCours.AjouterProduitCalcul(listeProduitsEtape4, listeCodesProduitsSelectionnes, etapeProduits.Donnees.ListeProduitCumulee)

                ' Only entries whose code equals the added product's code are adjusted. Example:
                ' ModeEmploi 150 gives Quantite_MB = 150 / 1000 = 0.15. With a dry-matter value of
                ' 88, Quantite_MS = 0.15 * 88 / 100 = 0.132. With no ModeEmploi, both quantities
                ' keep what AjouterProduitCalcul produced.
                For Each prodCalcul As ProduitCalcul In listeProduitCalcul
                    If prodCalcul.Code_produit = produitAAjouter.CodeProduit Then
                        Dim msProduit As Single = NutrimentProduitRepository.RenvoieMSProduit(produitAAjouter.CodeProduit, produitAAjouter.CodeUser, produitAAjouter.CodeRegion)
                        Dim quantiteMB = _mineralEvremex.Combinaison.Formule.ModeEmploi
                        If Not IsNothing(quantiteMB) Then
                            prodCalcul.Quantite_MB = quantiteMB / 1000
                            prodCalcul.Quantite_MS = prodCalcul.Quantite_MB * msProduit / 100
                        End If

                        prodCalcul.Code_etape_calcul = etapeProduits.Code_etape_calcul
                        prodCalcul.ProduitCalculInfoX.Nom_produit = _mineralEvremex.Nom
                        ' When PrixSauvegarde is set, the prices from AjouterProduitCalcul are
                        ' left alone. Otherwise the mix price is written to both the entry's info
                        ' and the product itself.
                        If Not _mineralEvremex.PrixSauvegarde Then
                            prodCalcul.ProduitCalculInfoX.Prix_kg = _mineralEvremex.PrixProduit
                            prodCalcul.ProduitX.Prix_kg = _mineralEvremex.PrixProduit
                        End If
                    End If
                Next

                ' From here the cumulated list holds the priced mineral entry, while the
                ' calculated list built below gets an unpriced copy of it.
                etapeProduits.Donnees.ListeProduitCumulee = listeProduitCalcul

                etapeProduits.Donnees.ListeProduitCalcul = New List(Of ProduitCalcul)

                For Each produit As ProduitCalcul In etapeProduits.Donnees.ListeProduitCumulee
                    Dim item As New ProduitCalcul
                    item.CopyFrom(produit)
                    item.ProduitCalculInfoX = produit.ProduitCalculInfoX
                    ' In the calculated list, the mineral entry carries the mix name and no price
                    ' per kg, on its own copy of the info, so the cumulated entry keeps the price.
                    If item.Code_produit = produitAAjouter.CodeProduit Then
                        item.ProduitCalculInfoX = New ProduitCalculInfo
                        item.ProduitCalculInfoX.CopyFrom(produit.ProduitCalculInfoX)
                        item.ProduitCalculInfoX.Nom_produit = _mineralEvremex.Nom
                        item.ProduitCalculInfoX.Prix_kg = Nothing
                    End If
                    etapeProduits.Donnees.ListeProduitCalcul.Add(item)
                Next

                MettreAJourRation()

            Catch ex As Exception
                ' Rethrown unchanged; lists assigned before the failure stay assigned.
                Throw
            End Try

        End Sub

    End Class
End Namespace
