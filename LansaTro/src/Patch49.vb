' Merges regional duplicates of the base technician and region that share one Code_produit_orig.
' For each group, its products and its regional translation name are read, and a keeper is chosen:
' the product already bearing the translation, or else the first one. Other products in a group of
' two or more are passed to TransfererProduitEleveur toward the keeper, and a keeper without the
' translated name is renamed to it. Errors are logged per group, and the step returns True in
' every case.
Imports System.Data.SqlServerCe
Imports System.Reflection.MethodBase

''' <summary>
''' Permet de supprimer les doublons de t2 pour t1  dans les produits régionaux
''' </summary>
''' <remarks></remarks>
Partial Public Class Patch49
    Inherits PatchCommun

    Public Overrides Function GetNumeroPatch() As Integer
        Return 49
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Suppression des doublons dans les produits regionaux"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        Try
            ' Gives one row per Code_produit_orig with its product count. Rows with a null origin
            ' form their own group and are skipped below.
            Dim sql As String = "SELECT code_produit_orig, count(code_produit) as count FROM PRODUIT where regional = 1 
                    and Code_user = " & CODE_TECHNICIEN_BASE & " and Code_region_user = " & CODE_REGION_BASE & "
                    group by code_produit_orig"
            Dim lignes As IList = myBaseConnector.GetAllLignes(sql)
            'cherchr les produits avee le  meme nmere et essayer de les mettre dans 1 dans le cas ou il nest pas déjà traduit
            Dim i As Integer = 0
            For Each l In lignes
                Try
                    i += 1
                    GestionApplication.EcritLog(i)
                    If (Not IsDBNull(l("code_produit_orig"))) Then
                        Dim codeProduitOrig As Integer = l("code_produit_orig")

                        Dim sql3 As String = "SELECT code_produit, nom from PRODUIT where regional = 1 and code_user = " & CODE_TECHNICIEN_BASE
                        sql3 &= " and code_region_user = " & CODE_REGION_BASE & " and code_produit_orig = " & codeProduitOrig
                        Dim lignes3 As IList = myBaseConnector.GetAllLignes(sql3)
                        Dim sql2 As String = "SELECT nom from PRODUIT_REGIONAL where code_produit_regional = " & codeProduitOrig
                        sql2 &= " and code_region = " & CODE_REGION_BASE
                        Dim lignes2 As IList = myBaseConnector.GetAllLignes(sql2)
                        Dim traduction As String = ""
                        ' If the region has several translation rows, the last one read wins. With
                        ' no row the translation stays empty and the group is left untouched.
                        For Each l2 In lignes2
                            traduction = l2("nom")
                        Next
                        If (traduction <> "") Then
                            Dim prem As Integer = 0
                            Dim ok As Boolean = False
                            ' Example: products 5 "A" and 8 "B" with translation "B" give prem = 8
                            ' and ok = True. With translation "C", prem stays 5 and ok stays
                            ' False.
                            For Each l3 In lignes3
                                Dim nom As String = l3("nom")
                                If (prem = 0) Then
                                    prem = l3("code_produit")
                                End If
                                If (nom = traduction) Then
                                    ok = True
                                    prem = l3("code_produit")
                                End If
                            Next
                            If (l("count") > 1) Then
                                If (prem <> 0) Then
                                    For Each l3 In lignes3
                                        If (l3("code_produit") <> prem) Then
                                            TransfererProduitEleveur(l3("code_produit"), prem)
                                        End If
                                    Next
                                End If
                            End If
                            ' In the "C" case above, product 5 is renamed to "C" after product 8
                            ' has been transferred to it.
                            If (Not ok) Then
                                MajProduitsAtomatique.RenommerProduit(traduction, prem)
                            End If

                        End If

                    End If

                Catch ex As Exception
                    Logger.ErrorMessage(ex, GetCurrentMethod())
                End Try
            Next
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, GetCurrentMethod())
            Return True
        End Try

    End Function

End Class
