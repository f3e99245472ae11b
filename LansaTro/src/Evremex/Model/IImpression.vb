' Declares a setter pair taking a MineralEvremex with an optional nullable price and price date,
' and an Imprimer whose file name defaults to empty and whose afficherFichier defaults to True.
Imports LansaTro.Evremex.Model
Imports LansaTro.Produits.Model

Namespace Evremex.Model
Public Interface IImpression


    Sub SetProduit(ByVal produitEnCours As MineralEvremex,
                   Optional ByVal prix As Single? = Nothing,
                   Optional ByVal dateCalculPrix As Date? = Nothing)
    Sub SetEvremexRecette(ByVal evremexRecette As MineralEvremex,
                             Optional ByVal prix As Single? = Nothing,
                             Optional ByVal dateCalculPrix As Date? = Nothing)
    ''' <summary>
    ''' This overload takes a ProduitMetier, so a call with a MineralEvremex binds to the other
    ''' SetProduit.
    ''' </summary>
    Sub SetProduit(ByVal produit As ProduitMetier)

    Sub Imprimer(Optional nomFichierImpression As String = "",
                 Optional ByVal afficherFichier As Boolean = True)

    Function GetNomFichier() As String

End Interface
End Namespace
