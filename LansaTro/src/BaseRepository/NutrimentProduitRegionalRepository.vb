' Reads the nutrient rows of one regional product in one region and picks its MS value out of
' them. The reader logs any failure and returns an empty list. The MS function builds on that list
' and falls back to 100, so neither method throws to its caller.
Namespace BaseRepository
Public Class NutrimentProduitRegionalRepository

    ''' <summary>
    ''' Returns every nutrient row matching both the product code and the region code. On any
    ''' exception the message is logged and an empty list comes back instead of Nothing, so callers
    ''' can chain LINQ calls on the result without a null check.
    ''' </summary>
    Friend Shared Function GetListeElementsProduitRegional(ByVal code_produit_regional As Integer, ByVal code_region As Integer) As List(Of NutrimentProduitRegional)
        Try
            Using _minenix As New Baseminenix
                Dim items = (From nutr In db.NutrimentProduitRegional _
                         Where nutr.Code_produit_regional = code_produit_regional _
                         And nutr.Code_region = code_region _
                         Select nutr).ToList

                Return items
            End Using

        Catch ex As Exception
            EcritLog(ex.Message)
            Return New List(Of NutrimentProduitRegional)
        End Try
    End Function

    ''' <summary>
    ''' Returns nutrient 1 (MS) of one regional product in one region, like its national twin: 100
    ''' when no value is found or the read fails.
    ''' </summary>
    Friend Shared Function RenvoieMSProduitRegional(ByVal code_produit_regional As Integer, ByVal code_region As Integer) As Single
        Dim valeurMS As Single = 100
        Try
            ' When several rows carry the MS nutrient code, LastOrDefault keeps the last one in
            ' list order. A missing row, or a row whose Valeur is null, leaves the default of 100.
            Dim ms = GetListeElementsProduitRegional(code_produit_regional, code_region).LastOrDefault(Function(nutr) nutr.Code_nutriment = CodesNutriments.MS)
            If Not IsNothing(ms) AndAlso ms.Valeur.HasValue Then valeurMS = ms.Valeur.Value
        Catch ex As Exception
            EcritLog(ex.Message)
        End Try
        Return valeurMS
    End Function

End Class
End Namespace
