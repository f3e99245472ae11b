' Fills PRODUIT_CALCUL_INFO with one row per user, region, calculation and product found in
' PRODUIT_CALCUL, taking the product name from PRODUIT. Rows are read in key order and only the
' first row of each key is used. A key already present in PRODUIT_CALCUL_INFO is left untouched,
' so running the patch again adds only missing rows. Any exception stops the loop and the patch
' returns False.
Imports System.Reflection
Public Class Patch50
    Inherits PatchCommun


    Public Overrides Function GetNumeroPatch() As Integer
        Return 50
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Remplissage de table PRODUIT_CALCUL_INFO"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean

        Try

            ' The left join keeps calculation rows with no matching product, and their Nom is then
            ' null. Ordering by Code_etape_calcul and Niveau within each key makes the first row
            ' of a key the one with the lowest step and level.
            Dim sql As String = "SELECT PC.Code_user, PC.Code_region_user, PC.Code_calcul, PC.Code_produit, P.Nom,
                            PC.Code_etape_calcul, PC.Niveau, PC.Code_ingestibilite, PC.Ingestibilite, PC.Prix_kg, PC.Prix_ms
                            from PRODUIT_CALCUL PC left join Produit P on
                            PC.Code_user = P.Code_user and PC.Code_region_user = P.Code_region_user and PC.Code_produit = P.Code_produit
                            order by PC.code_user, PC.code_region_user, PC.code_calcul, PC.code_produit, code_etape_calcul, niveau"
            Dim lignes As IList = myBaseConnector.GetAllLignes(sql)
            Dim code_userPrec As Integer = 0, code_region_userPrec As Integer = 0, code_calculPrec As Integer = 0, code_produitPrec As Integer = 0
            For Each ligne In lignes
                Dim code_user As Integer = ligne("code_user")
                Dim code_region_user As Integer = ligne("code_region_user")
                Dim code_calcul As Integer = ligne("code_calcul")
                Dim code_produit As Integer = ligne("code_produit")
                ' A row whose four keys all equal the previous row's belongs to a key already
                ' handled and is skipped; for example, rows (1,1,5,10,step 1) then (1,1,5,10,step
                ' 2) give one insert.
                If code_user <> code_userPrec Or code_region_user <> code_region_userPrec Or
                    code_calcul <> code_calculPrec Or code_produit <> code_produitPrec Then

                    sql = "select * from PRODUIT_CALCUL_INFO where code_user = " & code_user & " and code_region_user = " & code_region_user & " and code_produit = " _
                    & code_produit & " and code_calcul = " & code_calcul
                    Dim bExist As Boolean = myBaseConnector.IsLigneExists(sql)
                    If Not bExist Then
                        sql = "INSERT INTO PRODUIT_CALCUL_INFO (code_user, code_region_user, code_calcul, code_produit, 
                                            code_ingestibilite, ingestibilite, prix_kg, prix_ms, nom_produit, statut) values ("
                        sql &= code_user & "," & code_region_user & "," & code_calcul & "," & code_produit & ","
                        If IsDBNull(ligne("code_ingestibilite")) Then
                            sql &= "null,"
                        Else
                            sql &= ligne("code_ingestibilite") & ","
                        End If
                        ' A null ingestibility is written as 0 rather than as null.
                        If IsDBNull(ligne("ingestibilite")) Then
                            sql &= "0,"
                        Else
                            If ligne("ingestibilite") Then
                                sql &= "1,"
                            Else
                                sql &= "0,"
                            End If
                        End If
                        If IsDBNull(ligne("prix_kg")) Then
                            sql &= "null,"
                        Else
                            ' The invariant culture keeps a dot as the decimal separator, so 12,5
                            ' under a French culture still becomes 12.5 in the SQL.
                            sql &= Convert.ToString(ligne("prix_kg"), Globalization.CultureInfo.InvariantCulture) & ","
                        End If
                        If IsDBNull(ligne("prix_ms")) Then
                            sql &= "null,"
                        Else
                            If ligne("prix_ms") Then
                                sql &= "1,"
                            Else
                                sql &= "0,"
                            End If
                        End If
                        ' Single quotes in the name are doubled for the SQL literal, so L'orge
                        ' becomes L''orge, and a null name from the left join becomes an empty
                        ' string. Each new row gets the VALIDE status.
                        sql &= "'" & Replace(Convert.ToString(ligne("nom")), "'", "''") & "'," & Statut.VALIDE & ")"

                        myBaseConnector.LanceRequete(sql)
                    End If

                    code_userPrec = code_user
                    code_region_userPrec = code_region_user
                    code_calculPrec = code_calcul
                    code_produitPrec = code_produit
                End If
            Next

            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return False
        End Try

    End Function

End Class
