Imports LansaTro.Evremex.Model
Namespace Evremex.Repository
Public Interface IProduitRepository
    Sub SauvegarderProduit(ByVal mineralEvremex As MineralEvremex)
    Sub MarqueProduitsCommeEvremex()
    ''' <summary>
    ''' This takes the same two lists as CreerProduitsEvremex. The argument types cannot tell the
    ''' two calls apart, so pick by method name.
    ''' </summary>
    Sub AppliquerFormuleEvremex(listeModes As List(Of ModeEmploi), listeFormules As List(Of Formule))
    Sub CreerProduitsEvremex(listeModes As List(Of ModeEmploi), listeFormules As List(Of Formule))
    Sub TransfererCodesGescom(listeLignes As List(Of EvremexLigne))
    Sub TransfererNutriments(listeLignes As List(Of EvremexLigne))
    Function ChargerListeProduits() As List(Of ProduitSnapshot)
End Interface
End Namespace
