''' <summary>
''' Reads the value of nutrient 1 for a national product in a given country through a raw SQL query.
''' It returns the value from the last row read, or 100 when no row comes back or the query throws.
''' </summary>
Public Class NutrimentProduitNationalRepository
    Friend Shared Function RenvoieMSProduitNational(code_produit As Integer, code_pays As Integer) As Single
        Dim valeurMS As Single = 100

        Try
            Dim strSQL As String = "select valeur from nutriment_produit_national where code_nutriment = 1 and code_produit_national = " & code_produit & " and code_pays = " & code_pays
            Dim myListeValeurs As List(Of System.Data.Common.DbDataRecord) = myBaseConnector.GetAllLignes(strSQL)
            For Each dbr In myListeValeurs
                valeurMS = dbr.Item(0)
            Next
        Catch ex As Exception

        End Try
        Return valeurMS
    End Function
End Class
