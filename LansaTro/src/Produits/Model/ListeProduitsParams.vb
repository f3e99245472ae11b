' Bundles the repository, messenger, location and six filter flags that the product list and
' product sheet code pass around together. Everything is read-only after construction.
' ProduitService hands the whole object on to FicheProduitViewModel and takes its Messenger for
' the ProduitController.
Namespace Produits.Model


   Public Class ListeProduitsParams
      Public ReadOnly Property Repository As Repository.IProduitRepository
      Public ReadOnly Property Location As EnumsApplication.Location
      Public ReadOnly Property ProduitsSansNutriments As Boolean
      Public ReadOnly Property CategorieInconnu As Boolean
      Public ReadOnly Property Produits As Boolean
      Public ReadOnly Property ProduitsArchives As Boolean
      Public ReadOnly Property Mineraux As Boolean
      Public ReadOnly Property MinerauxArchives As Boolean
      Public ReadOnly Property Messenger As Services.Messenger.IMessenger

      ''' <summary>
      ''' Every flag defaults to False when omitted. sansNutriments and categorieInconnu are stored
      ''' in ProduitsSansNutriments and CategorieInconnu; the other flags keep their own names.
      ''' </summary>
      Public Sub New(repository As Repository.IProduitRepository, messenger As Services.Messenger.IMessenger, location As EnumsApplication.Location, Optional Produits As Boolean = False, Optional ProduitsArchives As Boolean = False, Optional Mineraux As Boolean = False, Optional MinerauxArchives As Boolean = False, Optional sansNutriments As Boolean = False, Optional categorieInconnu As Boolean = False)
         Me._Repository = repository
         Me._Messenger = messenger
         Me._Location = location
         Me._ProduitsSansNutriments = sansNutriments
         Me._CategorieInconnu = categorieInconnu
         Me._Produits = Produits
         Me._ProduitsArchives = ProduitsArchives
         Me._Mineraux = Mineraux
         Me._MinerauxArchives = MinerauxArchives
      End Sub
   End Class

End Namespace
