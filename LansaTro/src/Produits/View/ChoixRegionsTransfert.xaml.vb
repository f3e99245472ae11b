' Declares the view's code-behind class, which adds no members of its own.
Namespace Produits.View
Public Class ChoixRegionsTransfert

End Class
End Namespace
