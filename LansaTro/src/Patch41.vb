' Unarchives products archived with the date 1900/01/01 and used since 2015/08/01, skipping any
' whose shortened name already belongs to a product. Failures on one product are logged and the
' loop continues, so the step returns True unless the first query itself fails.
Imports System.Data.SqlServerCe
Imports System.Reflection.MethodBase

''' <summary>
''' Permet la récupération des produits archivés avec date au 01/01/1900
''' </summary>
''' <remarks></remarks>
Public Class Patch41
    Inherits PatchCommun

    Public Overrides Function GetNumeroPatch() As Integer
        Return 41
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Récupération des produits archivés avec date au 01/01/1900"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        Try
            Dim sql As String = "Select Code_produit,Nom,Code_user,Code_region_user from PRODUIT P1 where Obsolete <> 0 and Date_archivage = '1900/01/01' and Date_derniere_utilisation >= '2015/08/01'"
            If sql <> "" Then
                Dim lignes As IList = myBaseConnector.GetAllLignes(sql)

                For Each l In lignes
                    Try
                        ' The last 11 characters of the name are cut off, so a 20-character name
                        ' is looked up by its first 9, with single quotes doubled. A name shorter
                        ' than 11 characters makes Left throw, which the handler below logs.
                        sql = "Select * from PRODUIT where NOM = '" & Replace(Left(l(1), Len(l(1)) - 11), "'", "''") & "'"
                        Dim bb As Boolean = myBaseConnector.IsLigneExists(sql)
                        If Not bb Then
                            ProduitViewModel.DesarchiverProduitSQL(l("Nom"), Val(l("Code_produit")), Val(l("Code_user")), Val(l("Code_region_user")))
                        End If
                    Catch ex As Exception
                        Logger.ErrorMessage(ex, GetCurrentMethod())
                    End Try
                Next
            End If
            
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, GetCurrentMethod())
            Return False
        End Try

    End Function

End Class
