Imports LansaTro.Produits.Model

Namespace Produits
''' <summary>
''' Declares nothing but an empty constructor, so its instances hold no state.
''' </summary>
Public Class FicheProduitModel
    Sub New()

    End Sub

End Class
End Namespace
