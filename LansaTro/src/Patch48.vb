' Deletes national-origin products created after a fixed cutoff whose status is not
' NP_ORIGINE_NATIONALE, but only those that EstProduitUtilise reports as unused. Each candidate
' row is checked and loaded on its own. The loaded entities are gathered into one list, and a
' single SupprimerProduit call removes them all.
Imports System.Reflection
Public Class Patch48
    Inherits PatchCommun


    Public Overrides Function GetNumeroPatch() As Integer
        Return 48
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Suppression des produits nationaux"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean

        Try

            Dim sql As String = "Select Code_produit, Code_user, code_region_user 
                            from PRODUIT where Origine = 'N' and Date_creation > '2018-02-28' and Statut <> " & Produit.StatutProduit.NP_ORIGINE_NATIONALE
            Dim produitVM As New ProduitViewModel()
            Dim lstProd As New List(Of Produit)
            Dim lignes As IList = myBaseConnector.GetAllLignes(sql)
            For Each ligne In lignes
                Try
                    Dim code_produit As Integer = ligne("Code_produit")
                    Dim code_user As Integer = ligne("Code_user")
                    Dim code_region_user As Integer = ligne("Code_region_user")

                    ' Products that are in use are left in place; only unused ones are loaded from
                    ' db.Produit.
                    If Not ProduitViewModel.EstProduitUtilise(code_produit, code_user, code_region_user) Then
                        ' SingleOrDefault gives Nothing when no entity matches and throws when
                        ' several do. The throw is caught below and logged, and that product is
                        ' skipped.
                        Dim currProduit = (From source In db.Produit Where source.Code_produit = code_produit And source.Code_user = code_user And source.Code_region_user = code_region_user Select source).SingleOrDefault
                        If Not IsNothing(currProduit) Then
                            lstProd.Add(currProduit)
                        End If
                    End If

                Catch ex As Exception
                    Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)
                End Try
            Next

            ' A failed deletion is only logged, so the patch still returns True; only a failure of
            ' the selection itself returns False.
            Try
                produitVM.SupprimerProduit(lstProd, New List(Of Integer), "", True, False)
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod())
            End Try

            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return False
        End Try

    End Function

End Class
