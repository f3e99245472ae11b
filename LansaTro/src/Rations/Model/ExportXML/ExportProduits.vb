' Gathers the reference products that a ration's ProduitCalculInfo rows point at, so the export
' carries product data alongside the ration. RenvoieProduitsReference first reduces the rows to
' distinct product codes. It fetches those products in one ProduitRepository call, scoped to the
' ration's CodeUser and CodeRegion. It then attaches NutrimentProduit, ObjectifMineral and
' TypeFourrage lists to each product through three private lookups with the same scope.
Imports System.Reflection
Imports LansaTro.Produits.Database
Imports LansaTro.Rations.Repository

Namespace Rations.Model.ExportXML

    ''' <summary>
    ''' Méthodes d'export des produits
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ExportProduits

        ''' <summary>
        ''' Renvoie la liste des nutriments associée a un produit
        ''' </summary>
        ''' <param name="codeProduit"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function RenvoieNutrimentsProduitReference(ByVal codeProduit As Integer, idRation As IdUser) As List(Of Produits.Database.NutrimentProduit)
            ' Called once per reference product, each time with a new ProduitRepository.
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
            Dim produitRepository As LansaTro.Produits.Repository.ProduitRepository = New LansaTro.Produits.Repository.ProduitRepository
            Return produitRepository.GetListeNutriments(codeProduit, idRation.CodeUser, idRation.CodeRegion)
        End Function

        ''' <summary>
        ''' Renvoie les produits dont les code sont passés en paramétres
        ''' </summary>
        ''' <param name="produitInfo"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function RenvoieProduitsReference(ByVal produitInfo As List(Of Rations.Database.ProduitCalculInfo), idRation As IdUser) As List(Of LansaTro.Produits.Database.Produit)
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

            ' Builds a list of distinct codes in first-seen order. Rows with codes 12, 7, 12 give
            ' [12, 7], so a product used on several rows is fetched and enriched once.
            Dim listeCode As List(Of Integer) = New List(Of Integer)
            For Each i As Rations.Database.ProduitCalculInfo In produitInfo
                If Not listeCode.Contains(i.Code_produit) Then
                    listeCode.Add(i.Code_produit)
                End If
            Next

            ' One repository call fetches all listed codes together, restricted to the ration's
            ' CodeUser and CodeRegion.
            Dim produitRepository As LansaTro.Produits.Repository.ProduitRepository = New LansaTro.Produits.Repository.ProduitRepository
            Dim produitReference As List(Of LansaTro.Produits.Database.Produit) = produitRepository.GetListeProduits(listeCode, idRation.CodeUser, idRation.CodeRegion)
            ' Nothing from the repository is passed straight back, and ExtraireRation then stores
            ' Nothing in the schema's Produits.
            If IsNothing(produitReference) Then
                Return Nothing
            Else
                Dim produitsReferences As List(Of LansaTro.Produits.Database.Produit) = New List(Of LansaTro.Produits.Database.Produit)
                ' Each product object is updated in place and added to a new list, in the
                ' repository's order. For n products, this costs 3n further repository calls.
                For Each produitCourant As LansaTro.Produits.Database.Produit In produitReference
                    produitCourant.NutrimentProduit = RenvoieNutrimentsProduitReference(produitCourant.Code_produit, idRation)
                    produitCourant.ObjectifMineral = RenvoieObjectifMineralProduitReference(produitCourant.Code_produit, idRation)
                    produitCourant.TypeFourrage = RenvoieTypeFourrageProduitReference(produitCourant.Code_produit, idRation)
                    produitsReferences.Add(produitCourant)
                Next
                Return produitsReferences
            End If
        End Function

        ''' <summary>
        ''' Renvoie les types fourrage associés a un produit
        ''' </summary>
        ''' <param name="code"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function RenvoieTypeFourrageProduitReference(ByVal code As Integer, idRation As IdUser) As List(Of Produits.Database.ProduitTypeFourrage)
            ' Like the two lookups beside it, this takes the product code plus the ration's user
            ' and region and returns the repository list unchanged.
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
            Dim produitRepository As LansaTro.Produits.Repository.ProduitRepository = New LansaTro.Produits.Repository.ProduitRepository

            Dim typesFourrage As List(Of Produits.Database.ProduitTypeFourrage) = produitRepository.GetListeTypesFourrage(code, idRation.CodeUser, idRation.CodeRegion)
            Return typesFourrage
        End Function

        ''' <summary>
        ''' Renvoie les objectifs mineraux associés à un produit
        ''' </summary>
        ''' <param name="code"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function RenvoieObjectifMineralProduitReference(ByVal code As Integer, idRation As IdUser) As List(Of Produits.Database.ProduitObjectifMineral)
            ' Fetches the ObjectifMineral rows for one product through its own ProduitRepository
            ' instance.
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
            Dim produitRepository As LansaTro.Produits.Repository.ProduitRepository = New LansaTro.Produits.Repository.ProduitRepository

            Dim produitsObjectifs As List(Of Produits.Database.ProduitObjectifMineral) = produitRepository.GetListeObjectifsMineral(code, idRation.CodeUser, idRation.CodeRegion)
            Return produitsObjectifs
        End Function

    End Class
End Namespace
