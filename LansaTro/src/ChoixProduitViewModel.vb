''' <summary>
''' Builds three product lists (forage, feed and mineral) for a breeder and attaches each product's
''' nutrients to it. InitProduits fills the three properties from the repository, one category group
''' at a time. It then runs one batched nutrient query per list and matches the rows to products in
''' memory. InitNutriments is a shared helper for a single product. It prefers the nutrients already
''' held by the ration in progress. Only when the ration has none does it use a preloaded list or
''' query the table.
''' </summary>
Public Class ChoixProduitViewModel

    Public Property listeFourrages() As List(Of ProduitExtended)
    Public Property listeAliments() As List(Of ProduitExtended)
    Public Property listeMineraux() As List(Of ProduitExtended)

    Sub InitProduits(ByVal _codeEleveur As Integer, ByVal eleveurs As Boolean, ByVal listeCodesChoisi As List(Of Integer), _
                     ByVal listeCodesACacher As List(Of Integer), ByVal toutesLesMarques As Boolean, ByVal rationEnCours As Ration)


        listeFourrages = ProduitRepository.GetListeProduitsExtended(_codeEleveur, CategorieViewModel.ListeCategoriesMSFI, eleveurs, listeCodesChoisi, listeCodesACacher, toutesLesMarques, rationEnCours)
        listeAliments = ProduitRepository.GetListeProduitsExtended(_codeEleveur, CategorieViewModel.ListeCategoriesAliments, eleveurs, listeCodesChoisi, listeCodesACacher, toutesLesMarques, rationEnCours)
        listeMineraux = ProduitRepository.GetListeProduitsExtended(_codeEleveur, CategorieViewModel.ListeCategoriesMineral, eleveurs, listeCodesChoisi, listeCodesACacher, toutesLesMarques, rationEnCours)

        Stopwatch.StartTimer()
        ' The array holds references to the three property lists, so adding nutrients to items
        ' here changes the objects exposed by the properties.
        Dim listeDeListes As List(Of ProduitExtended)() = {listeFourrages, listeAliments, listeMineraux}
        For k = 0 To listeDeListes.Length - 1
            Dim liste As List(Of ProduitExtended) = listeDeListes(k)
            'on charge ensuite la liste des nutriments de chaque produit (on les charge à part car beaucoup plus rapide, en les ayant par produit dans le linq on passe de 5 secondes à moins d'1 seconde)
            Dim listeDesCodesProduits As List(Of Integer) = (From source In liste Select source.Produit.Code_produit).ToList
            Dim listeDesNutriments As List(Of NutrimentProduit) = NutrimentProduitRepository.GetListeNutrimentsProduitTable(listeDesCodesProduits)
            Dim trouve As Boolean = True
            ' The match is a nested loop costing nutrients × products per list. For example, 300
            ' nutrient rows over 50 products is up to 15,000 comparisons, all in memory with no
            ' extra queries.
            For i = 0 To listeDesNutriments.Count - 1
                For j = 0 To liste.Count - 1
                    If listeDesNutriments(i).Code_produit = liste(j).Produit.Code_produit Then
                        ' The list is created only when a first nutrient matches, so a product
                        ' with no nutrient rows keeps ListeNutriments as Nothing.
                        If IsNothing(liste(j).ListeNutriments) Then liste(j).ListeNutriments = New List(Of NutrimentProduit)
                        liste(j).ListeNutriments.Add(listeDesNutriments(i))
                        ' Only the first product with a matching code receives the nutrient, so a
                        ' product code that appears twice gets all its nutrients on its first
                        ' occurrence.
                        Exit For
                    End If
                Next
            Next
        Next
        Stopwatch.ShowTimer()
    End Sub


    Public Shared Function InitNutriments(ByVal codeProduit As Integer, ByVal rationEnCours As Ration, Optional ByVal listeNutriments As IList = Nothing) As IList
        ' Nutrients already held by the ration in progress take priority over database values for
        ' this product.
        Dim listeNuts As IList = (From source In rationEnCours.ListeNutrimentsEnCours Where source.Code_produit = codeProduit).ToList
        If listeNuts.Count = 0 Then
            ' A caller can pass an already loaded list to avoid a database query. That list may
            ' hold several products, because it is filtered by code below. If no source has rows
            ' for the product, the result is an empty list.
            If IsNothing(listeNutriments) Then
                listeNutriments = NutrimentProduitRepository.GetListeNutrimentsProduitTable(New List(Of Integer) From {codeProduit})
            End If
            listeNuts = (From source In listeNutriments Where source.Code_produit = codeProduit Select source).ToList()
        End If
        Return listeNuts
    End Function

End Class
