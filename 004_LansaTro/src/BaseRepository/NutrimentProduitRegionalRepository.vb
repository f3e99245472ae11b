Namespace BaseRepository
Public Class NutrimentProduitRegionalRepository

    ''' <summary>
    ''' Returns the nutrients of one regional product in one region. On any error the message is
    ''' logged and an empty list is returned, never Nothing.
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
    ''' Returns nutrient 1 for this regional product and region, as RenvoieMSProduitNational does:
    ''' 100 when no row exists, and the last row wins if there are several.
    ''' </summary>
    Friend Shared Function RenvoieMSProduitRegional(code_produit_regional As Integer, code_region As Integer) As Single
        Dim valeurMS As Single = 100
        For Each n In GetListeElementsProduitRegional(code_produit_regional, code_region)
            If n.Code_nutriment = 1 AndAlso n.Valeur.HasValue Then valeurMS = n.Valeur.Value
        Next
        Return valeurMS
    End Function

End Class
End Namespace
