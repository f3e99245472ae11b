''' <summary>
''' Deletes obsolete products at three levels in turn: regional, national and world. Each list is
''' handed to its own view model's SupprimerProduit with True. Any exception stops the remaining
''' steps, is logged, and makes the patch return False.
''' </summary>
Public Class Patch35
    Inherits PatchCommun

    Public Sub New()
    End Sub

    Public Overrides Function GetNumeroPatch() As Integer
        Return 35
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Suppression des produits clients, nationaux et mondiaux obsolétes"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        Try
            ' Regional candidates come from the repository, while national and world ones are
            ' queried directly on the Obsolete flag.
            Dim listeProdR = ProduitRegionalRepository.GetListeProduitsRegionauxObsolete()
            Dim produitRVM As New ProduitRegionalViewModel
            produitRVM.SupprimerProduit(listeProdR, True)

            Dim listeProdN = (From source In db.ProduitNational Where source.Obsolete = True).ToList()
            Dim produitNVM As New ProduitNationalViewModel
            produitNVM.SupprimerProduit(listeProdN, True)

            Dim listeProdM = (From source In db.ProduitMondial Where source.Obsolete = True).ToList()
            Dim produitMVM As New ProduitMondialViewModel
            produitMVM.SupprimerProduit(listeProdM, True)
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Return False
        End Try


    End Function

End Class
