' Unarchives products archived between 2017/07/01 and 2017/07/15 by passing each row's name and
' keys to ProduitViewModel.DesarchiverProduitSQL. It returns True only if every product succeeds.
Imports System.Data.SqlServerCe
Imports System.Reflection.MethodBase

''' <summary>
''' Permet la récupération des produits archivés au 01/07/2017
''' </summary>
''' <remarks></remarks>
Public Class Patch45
    Inherits PatchCommun

    Public Overrides Function GetNumeroPatch() As Integer
        Return 45
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Récupération des produits archivés au 01/07/2017"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        Try
            Dim toutRecupere As Boolean = True
            ' Obsolete must equal exactly 1, so rows archived with another non-zero value are not
            ' picked up. 2017/07/15 itself is excluded.
            Dim sql As String = "Select Code_produit, Code_user, Code_region_user, Nom, Obsolete " & _
                                " from PRODUIT where Obsolete = 1 and Date_archivage >= '2017/07/01' and Date_archivage < '2017/07/15'"
            If sql <> "" Then
                Dim lignes As IList = myBaseConnector.GetAllLignes(sql)
                For Each l In lignes

                    ' Errors on one product are logged; the loop continues and the step returns
                    ' False.
                    Try
                        ' Val converts the three key columns to numbers before the call.
                        ProduitViewModel.DesarchiverProduitSQL(l("Nom"), Val(l("Code_produit")), Val(l("Code_user")), Val(l("Code_region_user")))
                    Catch ex As Exception
                        Logger.ErrorMessage(ex, GetCurrentMethod())
                        toutRecupere = False
                    End Try
                Next
            End If


            ' False if any product failed inside the loop, while the products that succeeded are
            ' kept as unarchived.
            Return toutRecupere
        Catch ex As Exception
            Logger.ErrorMessage(ex, GetCurrentMethod())
            Return False
        End Try

    End Function

End Class
