''' <summary>
''' Restores archived products whose Obsolete flag is 1 and whose Date_archivage falls in a fixed
''' half-open window. Each row's name and codes are passed, one at a time, to
''' ProduitViewModel.DesarchiverProduitSQL. bToutRestaure starts True and turns False when any
''' single restore throws. The result is therefore True only when every selected product was
''' restored or none matched. An exception while fetching the rows is logged and returns False.
''' </summary>
Public Class Patch46
    Inherits PatchCommun

    Public Overrides Function GetNumeroPatch() As Integer

        Return 46

    End Function

    Public Overrides Function GetNomPatch() As String

        Return "Récupération des produits archivés au 01/11/2017"

    End Function


    Public Overrides Function AppliquerPatch() As Boolean

        Try
            Dim SQL As String = "Select Code_produit, Code_user, Code_region_user, Nom, Obsolete  from PRODUIT where Obsolete = 1 and Date_archivage >= '2017/11/01' and Date_archivage < '2017/11/15'"
            Dim bToutRestaure As Boolean = True
            If SQL <> "" Then
                Dim maCol As IList = myBaseConnector.GetAllLignes(SQL)
                For Each maLigne In maCol
                    Try
                        ' Val turns non-numeric text into 0. A product that fails to be restored
                        ' is logged and skipped, and the remaining products are still processed.
                        ProduitViewModel.DesarchiverProduitSQL(maLigne.item("Nom"), Val(maLigne.item("Code_produit")), Val(maLigne.item("Code_user")), Val(maLigne.item("Code_region_user")))

                    Catch exProduit As Exception
                        ErrorMessage(exProduit, Reflection.MethodBase.GetCurrentMethod())
                        bToutRestaure = False
                    End Try
                Next
            End If

            Return bToutRestaure
        Catch ex As Exception
            ErrorMessage(ex, Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try
    End Function

End Class
