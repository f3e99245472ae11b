' Unarchives products archived during June 2017. It reads their keys and name with raw SQL and
' hands each row to ProduitViewModel.DesarchiverProduitSQL, and the return value reports whether
' every product succeeded.
Imports System.Data.SqlServerCe
Imports System.Reflection.MethodBase

''' <summary>
''' Permet la récupération des produits archivés le 01/01/2017
''' </summary>
''' <remarks></remarks>
Public Class Patch38
    Inherits PatchCommun

    Public Overrides Function GetNumeroPatch() As Integer
        Return 38
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Récupération des produits archivés au 01/01/2017"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        Try
            ' Obsolete <> 0 selects archived rows. The date range is half-open, from 2017/06/01
            ' inclusive to 2017/07/01 exclusive.
            Dim sql As String = "Select Code_produit, Code_user, Code_region_user, Nom " & _
                                " from PRODUIT where Obsolete <> 0 and Date_archivage >= '2017/06/01' and Date_archivage < '2017/07/01'"
            Dim toutRecupere As Boolean = True
            If sql <> "" Then
                Dim lignes As IList = myBaseConnector.GetAllLignes(sql)
                For Each l In lignes

                    ' A failure on one product is logged and the loop moves on; the step then
                    ' returns False.
                    Try
                        ' Val converts each key column to a number before the call, while the name
                        ' is passed as read.
                        ProduitViewModel.DesarchiverProduitSQL(l("Nom"), Val(l("Code_produit")), Val(l("Code_user")), Val(l("Code_region_user")))
                    Catch exProduit As Exception
                        Logger.ErrorMessage(exProduit, GetCurrentMethod())
                        toutRecupere = False
                    End Try
                Next
            End If


            ' True only when no product failed. An error outside the loop returns False instead.
            Return toutRecupere
        Catch ex As Exception
            Logger.ErrorMessage(ex, GetCurrentMethod())
            Return False
        End Try

    End Function

End Class
