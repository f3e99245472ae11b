''' <summary>One way of sending a product to another base (by mail, to the support).</summary>
Public Interface IEnvoieProduit
    Function ValiderEnvoie(ByVal preparation As PrepareEnvoieProduit) As Boolean
    Sub EnvoyerProduit(ByVal preparation As PrepareEnvoieProduit)
End Interface
