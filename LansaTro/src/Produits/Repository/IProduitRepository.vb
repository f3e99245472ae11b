Option Strict On
Option Explicit On
Imports LansaTro.EnumsApplication
Imports LansaTro.Produits.Model


Namespace Produits.Repository

    ''' <summary>
    ''' Contract shared by the server and local product stores, told apart by Location.
    ''' SupprimerProduit, EnregistreProduit and ValiderCategorieProduits report their outcome as a
    ''' Boolean, so callers must test the result. In GetListeProduits only obsolete is required;
    ''' every other flag stays False and codeEntite stays Nothing unless passed. GetProduitSnapshot
    ''' may return Nothing without raising an error, so its result needs a null check.
    ''' </summary>
    Public Interface IProduitRepository

        ''' <summary>
        ''' Pour savoir d'ou vient l'instance du repository : Serveur ou Local
        ''' </summary>
        ReadOnly Property Location() As EnumsApplication.Location

        ''' <summary>
        ''' Archiver le produit indiqué
        ''' </summary>
        Sub ArchiverProduit(produitAArchiver As ProduitSnapshot)

        ''' <summary>
        ''' Retourne la liste des produits
        ''' </summary>
        ''' <param name="toutesLesMarques">Si toutesLesMarques = True any produit même de marque d'une autre entite seraient récupéré</param>
        ''' <param name="inconnu">Si inconnu = True, récupère les produit inconnu de la marque Caltalin</param>
        ''' <param name="baseCDC">Si baseCDC = True, récupère les produit de la baseCDC</param>
        ''' <param name="mineralMAC">Si mineralMAC = True, retourne les produits minéraux de la marque MAC</param>
        Function GetListeProduits(obsolete As Boolean,
                                  Optional toutesLesMarques As Boolean = False,
                                  Optional inconnu As Boolean = False,
                                  Optional mineraux As Boolean = False,
                                  Optional baseCDC As Boolean = False,
                                  Optional codeEntite As Integer? = Nothing,
                                  Optional mineralMAC As Boolean = False) As List(Of ProduitSnapshot)

        ''' <summary>
        ''' Liste des produits modifiés ou ajoutés à la base de donnée de Caltalin
        ''' </summary>
        Function ValiderCategorieProduits() As Boolean

        ''' <summary>
        ''' Retourne la liste de tous les produits sans nutriment
        ''' </summary>
        ''' <returns>Retourne la liste de tous les produits sans nutriment</returns>
        Function GetListeProduitsSansNutriments() As List(Of ProduitSnapshot)

        ''' <summary>
        ''' Suprime un produit par son code produit
        ''' </summary>
        ''' <param name="codeProduit">le code produit</param>
        ''' <returns>true si le produit est supprimé</returns>
        Function SupprimerProduit(codeProduit As Id) As Boolean

        ''' <summary>
        ''' Permet de savoir si un produit peut etre supprimmer
        ''' </summary>
        ''' <param name="produitChoisi">codeProduit à supprimer éventuellement </param>
        ''' <returns>vrai si le produit n'est pas utilisé</returns>
        Function EstProduitSupprimable(produitChoisi As ProduitSnapshot) As Boolean

        ''' <summary>
        ''' Retourne true si le produit est utilisé dans un calcul historiquement ou à l'heure actuelle
        ''' </summary>
        ''' <param name="codeProduit">code du produit à vérifier</param>
        Function EstProduitUtiliseCalcul(codeProduit As Id) As Boolean

        ''' <summary>
        ''' Retourne un produit qui a le nom passé en paramètre
        ''' </summary>
        Function GetProduit(snapshot As ProduitSnapshot) As ProduitMetier

        ''' <summary>
        ''' Retourne le produit associé au code produit, si les locations versus et local sont différentes reoturne la dernière version
        ''' renvoie NOTHING si ce produit n'est pas trouvé ou si un des produits trouvé hors de vs n'a jamais été enregistré sur vs
        ''' donc pas d'erreur
        ''' </summary>
        ''' <param name="id">Code produit associé à l'aliment recherché</param>
        ''' <returns>snapshot du produit associé en tenant compte de la synchro</returns>
        Function GetProduitSnapshot(id As Id) As ProduitSnapshot

        ''' <summary>
        ''' Takes both a name and an Id. The contract does not say what comes back when no product
        ''' matches, so callers should test the result before using it.
        ''' </summary>
        Function GetProduitByNom(nom As String, id As Id) As ProduitSnapshot

        ''' <summary>
        ''' Enregistre un produit en base
        ''' </summary>
        ''' <param name="produit">produit à enregistrer</param>
        Function EnregistreProduit(produit As ProduitMetier, sauvegardeRation As Boolean, nomAChange As Boolean) As Boolean

    End Interface

End Namespace
