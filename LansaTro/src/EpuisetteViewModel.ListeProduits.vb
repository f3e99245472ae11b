' Builds the list of product quantities for the current epuisette, either freshly from the
' calculation results or from rows already saved for it. In the fresh path, Quantite_mb values
' come from QuantiteCalcul, can be merged with summed complementation quantities from
' ProduitCalcul, and each Quantite_ms is then derived from the product's nutrient 1 value. In the
' saved path, rows come from QuantiteProduitEpuisette and nutrient 1 is looked up by product name
' in NutrimentProduitEpuisette. Both paths read EpuisetteEnCours, CalculEnCours and the base
' technician and region codes, so these must be set before the call.
Imports System.Windows
Imports Microsoft.VisualBasic.ApplicationServices
Imports Microsoft.Win32

Partial Public Class EpuisetteViewModel

#Region "Methodes"

    ''' <summary>
    ''' When modification is False, the list is rebuilt from the calculation tables and no rows are
    ''' read from QuantiteProduitEpuisette. When True, the stored rows for EpuisetteEnCours are
    ''' returned with Quantite_ms recomputed. The result is Nothing if anything throws.
    ''' </summary>
    Public Function RenvoieListeProduitsEpuisette(ByVal modification As Boolean) As List(Of QuantiteProduitEpuisette)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            Dim listeProduits As New List(Of QuantiteProduitEpuisette)
            Dim listeQuantites As List(Of QuantiteCalcul)
            If modification = False Then
                ' Only type 3 epuisettes can merge in the complementation products; other types
                ' take just the QuantiteCalcul rows in the Else branch below.
                If EpuisetteEnCours.Code_type_epuisette = 3 Then
                    listeQuantites = (From prod In db.QuantiteCalcul
                                    Where prod.Code_calcul = CalculEnCours.Code_calcul And prod.Code_user = CODE_TECHNICIEN_BASE And prod.Code_region_user = CODE_REGION_BASE
                                    Select prod).ToList

                    For Each prod In listeQuantites
                        Dim produit As New QuantiteProduitEpuisette With {.Nom_produit = prod.ProduitX.Nom, .Code_categorie = prod.ProduitX.Code_categorie, .Code_epuisette = EpuisetteEnCours.Code_epuisette, .Code_region_user = CODE_REGION_BASE, .Code_user = CODE_TECHNICIEN_BASE, .Quantite_mb = prod.Quantite_MB, .Code_produit = prod.Code_produit, .Etat = New Etat}
                        listeProduits.Add(produit)
                    Next
                    Dim parametreBadigeon As ParametreEpuisette
                    ' SingleOrDefault gives Nothing when parameter 26 is absent, which skips the
                    ' merge. It throws if the parameter list holds that code twice, which ends in
                    ' the Catch and a Nothing result.
                    parametreBadigeon = (From par In EpuisetteEnCours.ListeParametres Where par.Code_parametre = 26 Select par).SingleOrDefault
                    If Not IsNothing(parametreBadigeon) Then
                        If parametreBadigeon.Valeur = 1 Then
                            ' Production code 2 sums calculation step 13 and any other production
                            ' code sums step 11; otherwise the two branches are identical.
                            If CalculEnCours.Code_production = 2 Then
                                ' Rows are grouped per product and their Quantite_MB summed, so
                                ' two rows of 3 and 4.5 for one product give a totalQuantite of
                                ' 7.5. Only rows at the level returned by
                                ' RenvoieCodeNiveauComplementation count.
                                Dim listeProduitsAnotes = (From prod In db.ProduitCalcul
                                            Where prod.Code_calcul = CalculEnCours.Code_calcul And prod.Code_user = CODE_TECHNICIEN_BASE And prod.Code_region_user = CODE_REGION_BASE And prod.Code_etape_calcul = 13 And (prod.Niveau = RenvoieCodeNiveauComplementation())
                                            Group By prod.Code_produit, prod.ProduitX
                                            Into Group, totalQuantite = Sum(prod.Quantite_MB)
                                            Select Code_produit, ProduitX, totalQuantite).ToList
                                ' The name list is taken before the loop, so a product appended
                                ' inside the loop is not seen by later iterations. Products are
                                ' matched by name, not by Code_produit.
                                Dim listeNomsProduit As List(Of String) = (From liste In listeProduits
                                                            Select liste.Nom_produit).ToList
                                For Each prod In listeProduitsAnotes
                                    ' A product already present keeps its Quantite_mb and gets the
                                    ' summed total in Quantite_ci_mb. A product found only here
                                    ' gets the total as its Quantite_mb and leaves Quantite_ci_mb
                                    ' unset.
                                    If listeNomsProduit.Contains(prod.ProduitX.Nom) Then
                                        Dim produit = (From prods In listeProduits Where prods.Nom_produit = prod.ProduitX.Nom Select prods).SingleOrDefault
                                        produit.Quantite_ci_mb = prod.totalQuantite
                                    Else
                                        Dim produit As New QuantiteProduitEpuisette
                                        produit.Nom_produit = prod.ProduitX.Nom
                                        produit.Code_categorie = prod.ProduitX.Code_categorie
                                        produit.Code_epuisette = EpuisetteEnCours.Code_epuisette
                                        produit.Code_region_user = CODE_REGION_BASE
                                        produit.Code_user = CODE_TECHNICIEN_BASE
                                        produit.Quantite_mb = prod.totalQuantite
                                        produit.Code_produit = prod.Code_produit
                                        produit.Etat = New Etat

                                        listeProduits.Add(produit)
                                    End If

                                Next
                            Else
                                ' This is the same merge as the production code 2 branch, reading
                                ' step 11 instead of step 13.
                                Dim listeProduitsAnotes = (From prod In db.ProduitCalcul
                                            Where prod.Code_calcul = CalculEnCours.Code_calcul And prod.Code_user = CODE_TECHNICIEN_BASE And prod.Code_region_user = CODE_REGION_BASE And prod.Code_etape_calcul = 11 And (prod.Niveau = RenvoieCodeNiveauComplementation())
                                            Group By prod.Code_produit, prod.ProduitX
                                            Into Group, totalQuantite = Sum(prod.Quantite_MB)
                                            Select Code_produit, ProduitX, totalQuantite).ToList

                                Dim listeNomsProduit As List(Of String) = (From liste In listeProduits
                                                            Select liste.Nom_produit).ToList
                                For Each prod In listeProduitsAnotes
                                    If listeNomsProduit.Contains(prod.ProduitX.Nom) Then
                                        Dim produit = (From prods In listeProduits Where prods.Nom_produit = prod.ProduitX.Nom Select prods).SingleOrDefault
                                        produit.Quantite_ci_mb = prod.totalQuantite
                                    Else
                                        Dim produit As New QuantiteProduitEpuisette
                                        produit.Nom_produit = prod.ProduitX.Nom
                                        produit.Code_categorie = prod.ProduitX.Code_categorie
                                        produit.Code_epuisette = EpuisetteEnCours.Code_epuisette
                                        produit.Code_region_user = CODE_REGION_BASE
                                        produit.Code_user = CODE_TECHNICIEN_BASE
                                        produit.Quantite_mb = prod.totalQuantite
                                        produit.Code_produit = prod.Code_produit
                                        produit.Etat = New Etat

                                        listeProduits.Add(produit)
                                    End If

                                Next
                            End If
                        End If
                    End If
                Else

                    ' Non-type-3 epuisettes take the QuantiteCalcul rows unchanged, with no merge
                    ' step.
                    listeQuantites = (From prod In db.QuantiteCalcul
                                    Where prod.Code_calcul = CalculEnCours.Code_calcul And prod.Code_user = CODE_TECHNICIEN_BASE And prod.Code_region_user = CODE_REGION_BASE
                                    Select prod).ToList

                    For Each prod In listeQuantites
                        Dim produit As New QuantiteProduitEpuisette With {.Nom_produit = prod.ProduitX.Nom, .Code_categorie = prod.ProduitX.Code_categorie, .Code_epuisette = EpuisetteEnCours.Code_epuisette, .Code_region_user = CODE_REGION_BASE, .Code_user = CODE_TECHNICIEN_BASE, .Quantite_mb = prod.Quantite_MB, .Code_produit = prod.Code_produit, .Etat = New Etat}
                        listeProduits.Add(produit)
                    Next
                End If

                If Not IsNothing(listeProduits) AndAlso listeProduits.Count > 0 Then
                    For Each prod In listeProduits
                        ' Items with no Quantite_mb are skipped and keep Quantite_ms unset.
                        If Not IsNothing(prod.Quantite_mb) Then
                            'Teneur ms
                            Dim teneurMs As Double
                            ' Val turns the stored nutrient 1 value into a Double and gives 0 for
                            ' text that does not start with a number. SingleOrDefault throws if
                            ' several rows match.
                            teneurMs = Val((From cal In db.NutrimentProduitCalcul Where cal.Code_calcul = CalculEnCours.Code_calcul And cal.Code_user = CODE_TECHNICIEN_BASE And cal.Code_region_user = CODE_REGION_BASE And cal.Code_nutriment = 1 And cal.Code_produit = prod.Code_produit Select cal.Valeur).SingleOrDefault)
                            ' A zero from the calculation table falls back to the product's own
                            ' nutrient 1 value from NutrimentProduitRepository, whether the row
                            ' was absent or held zero. If that value is missing too, teneurMs
                            ' stays 0 and so does Quantite_ms.
                            If teneurMs = 0 Then
                                Dim elmt As NutrimentProduit = NutrimentProduitRepository.GetElement(prod.Code_produit, 1)
                                If Not IsNothing(elmt) Then
                                    teneurMs = Val(elmt.Valeur)
                                End If
                            End If
                            ' The teneur is applied as a percentage of Quantite_mb. For example,
                            ' 500 with a teneur of 88 gives 500 / 100 * 88 = 440.
                            prod.Quantite_ms = prod.Quantite_mb / 100 * teneurMs
                        End If
                    Next
                End If

                Return listeProduits
            Else
                ' These are the saved rows for this epuisette and the base technician and region;
                ' no calculation tables are read in this branch.
                listeProduits = (From prod In db.QuantiteProduitEpuisette
                                Where prod.Code_epuisette = EpuisetteEnCours.Code_epuisette And prod.Code_user = CODE_TECHNICIEN_BASE And prod.Code_region_user = CODE_REGION_BASE
                                Select prod).ToList

                If Not IsNothing(listeProduits) AndAlso listeProduits.Count > 0 Then

                    For Each prod In listeProduits
                        If Not IsNothing(prod.Quantite_mb) Then
                            'Teneur ms
                            Dim teneurMs As Double
                            ' Unlike the fresh path, the lookup is by Nom_produit and has no
                            ' repository fallback, so a zero teneur gives a Quantite_ms of 0.
                            teneurMs = Val((From cal In db.NutrimentProduitEpuisette Where cal.Code_epuisette = EpuisetteEnCours.Code_epuisette And cal.Nom_produit = prod.Nom_produit And cal.Code_user = CODE_TECHNICIEN_BASE And cal.Code_region_user = CODE_REGION_BASE And cal.Code_nutriment = 1 Select cal.Valeur).SingleOrDefault)
                            prod.Quantite_ms = prod.Quantite_mb / 100 * teneurMs
                        Else
                            ' Rows saved without a Quantite_mb have their Etat made visible. This
                            ' requires every stored row to carry an Etat object.
                            prod.Etat.Visible = Visibility.Visible
                        End If
                    Next
                End If

                Return listeProduits
            End If


        Catch ex As Exception
            ' Any exception is logged, including one from a SingleOrDefault that found several
            ' rows. GestionBase.DiscardInsertsAndDeletes is then called, and the caller receives
            ' Nothing instead of a partial list.
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
            Return Nothing
        End Try
    End Function

#End Region

End Class
