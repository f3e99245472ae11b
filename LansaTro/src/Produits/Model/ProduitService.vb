' Connects the product screens to their data. It picks the repository class for a location, builds
' base database parameters from global constants and the running application, and assembles
' FicheProduitViewModel instances for editing or creating a product. Both view model paths create
' a ProduitController on the given repository with the params' messenger. They get a ProduitMetier
' from it, opened from a snapshot or newly created, and pass model, controller, snapshot and
' params to the view model.
Imports System.Reflection

Namespace Produits.Model

   Public Class ProduitService

      ''' <summary>
      ''' Each call returns a new repository instance. An unlisted location falls back to the
      ''' ELEVEUR repository.
      ''' </summary>
      Public Shared Function RenvoieRepository(location As EnumsApplication.Location) As Repository.IProduitRepository
         EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

         Select Case location
            Case EnumsApplication.Location.ELEVEUR
               Return New Repository.ProduitRepository
            Case EnumsApplication.Location.REGIONAL
               Return New Repository.ProduitRegionalRepository
            Case EnumsApplication.Location.NATIONAL
               Return New Repository.ProduitNationalRepository
            Case EnumsApplication.Location.MONDIAL
               Return New Repository.ProduitMondialRepository
            Case Else
               Return New Repository.ProduitRepository
         End Select

      End Function

      Public Shared Function RenvoieParamDB() As ParametresApplication.Base.ParamDB
         EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
         Return New ParametresApplication.Base.ParamDB() With {.CodePays = CODE_PAYS_BASE,
                                                               .CodePresentation = GestionInterfaces.ApplicationJalveLio.Code_presentation,
                                                               .CodeRegion = CODE_REGION_BASE,
                                                               .CodeSolution = GestionInterfaces.ApplicationJalveLio.Code_application,
                                                               .CodeUser = CODE_TECHNICIEN_BASE}
      End Function

      Friend Shared Function RenvoieVMModification(params As ListeProduitsParams, _repository As Repository.IProduitRepository, _produitChoisi As ProduitSnapshot) As Produits.ViewModel.FicheProduitViewModel
         EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
         Dim controller As ProduitController = New ProduitController(_repository, params.Messenger)
         Dim _produitMetier As ProduitMetier = controller.OuvrirProduit(_produitChoisi)
         Return New ViewModel.FicheProduitViewModel(_produitMetier, controller, _produitChoisi, params, params.Messenger)
      End Function


      Friend Shared Function RenvoieVMCreation(params As ListeProduitsParams, _repository As Repository.IProduitRepository) As Produits.ViewModel.FicheProduitViewModel
         EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
         Dim paramDB As ParametresApplication.Base.ParamDB = RenvoieParamDB()
         Dim controller As ProduitController = New ProduitController(_repository, params.Messenger)

         Dim _produitMetier As ProduitMetier = controller.CreerProduit()

         ' The new snapshot's id has code 0, the base user, region and country, and the
         ' repository's location. It also has an empty name and all flags False.
         Dim newId As Id = New Id(0, paramDB.CodeUser, paramDB.CodeRegion, paramDB.CodePays, _repository.Location)
         Dim _produit As ProduitSnapshot = New ProduitSnapshot(newId, "", False, False, False, Nothing)

         Return New ViewModel.FicheProduitViewModel(_produitMetier, controller, _produit, params, params.Messenger)
      End Function

      Friend Shared Function ChargerProduitMetierDepuisProduit(produit As Global.LansaTro.Produit) As ProduitMetier
         ' Rebuilds a snapshot from the product's id and fields, then loads the full product from
         ' the repository for its location. A missing Regional counts as False.
         Return RenvoieRepository(produit.Id.Location).GetProduit(New ProduitSnapshot(produit.Id, produit.Nom, produit.Regional.GetValueOrDefault(), produit.Obsolete, produit.Mineral_carte, produit.CodeRecette))
      End Function

   End Class
End Namespace
