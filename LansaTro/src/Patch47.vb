Imports System.Reflection
Partial Public Class Patch47
    Inherits PatchCommun


    Public Overrides Function GetNumeroPatch() As Integer
        Return 47
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Nettoyage de la table PRODUIT"
    End Function

    ''' <summary>
    ''' Merges regional products that share the same user, region, name and origin product and
    ''' entity: the lowest Code_produit is kept, and the other products' calculation data is moved
    ''' onto it.
    ''' </summary>
    Public Overrides Function AppliquerPatch() As Boolean

        Try
            ' Each group counts the products that share these keys. A count above 1 means the
            ' group holds duplicates.
            Dim sql As String = "Select Code_user, Code_region_user, Nom, Count(Code_produit) as QteProduits, Code_produit_orig, Code_entite_orig 
                            from PRODUIT where Regional = 1 and Origine = 'R'
                            Group By Code_user, Code_region_user, Nom, Code_produit_orig, Code_entite_orig"
            Dim lignes As IList = myBaseConnector.GetAllLignes(sql)

            For Each ligne In lignes
                Try
                    ' Groups with a single product have nothing to merge and are skipped.
                    If ligne("QteProduits") > 1 Then
                        Dim code_user As Integer = ligne("Code_user")
                        Dim code_region_user As Integer = ligne("Code_region_user")
                        Dim code_produit_orig As Integer = ligne("Code_produit_orig")
                        Dim code_entite_orig As Integer = ligne("Code_entite_orig")

                        'ON SELECTIONNE LES PRODUITS CONCERNES (MEME STRUCTURE test DATA)
                        sql = "Select Code_produit, Nom from PRODUIT where Code_user = " & code_user & " and Code_region_user = " & code_region_user
                        sql &= " and Code_produit_orig = " & code_produit_orig & " and Code_entite_orig = " & code_entite_orig
                        sql &= " and Regional = 1 and Origine = 'R'"

                        ' This selection does not filter on Nom, so only the rows whose Nom equals
                        ' the group's are kept: the list holds only the products of this group.
                        Dim lignesProd As IList = myBaseConnector.GetAllLignes(sql)
                        Dim bAuduProd As Boolean = False
                        Dim lstProduit As New List(Of Integer)
                        For Each ligneProd In lignesProd
                            If Equals(ligneProd("Nom"), ligne("Nom")) Then lstProduit.Add(ligneProd("Code_produit"))
                        Next

                        ' After the ascending sort, item 0 is the kept code. For example, codes
                        ' 512, 88 and 300 keep 88 and merge 300 and 512 into it.
                        lstProduit.Sort()
                        Dim code_produit_conserve As Integer = lstProduit.Item(0)

                        Dim produitVM As New ProduitViewModel()

                        ' Starting at 1 skips the kept product.
                        For i = 1 To lstProduit.Count - 1

                            '1 Prendre le produit d'origine le plus récent (ou le plus petit Code produit) 
                            '1b Supprimer la ligne dans la table PRODUIT de l'autre produit qui devient inutile.
                            '2 Pour ce produit, on met à jour toutes ses occurences dans les tables PRODUIT_CALCUL, NUTRIMENT_PRODUIT_CALCUL et QUANTITE_PRODUIT_ITK avec le code_produit conservé
                            '3 on regarde ensuite si le produit à conserver est déjà élément d'une composition pour l'un de ces calculs :
                            '   - Si oui, on supprime juste les occurences du produit dont on patche les données dans la table COMPOSITION (et COMPOSANT)
                            '   - Si non, on met à jour l'occurence dans la table COMPOSITION (et COMPOSANT)

                            UpdateTableComposition(code_produit_conserve, lstProduit.Item(i), code_user, code_region_user)
                            UpdateTableProduitCalcul(code_produit_conserve, lstProduit.Item(i), code_user, code_region_user)
                            UpdateTableQuantiteCalcul(code_produit_conserve, lstProduit.Item(i), code_user, code_region_user)

                            ' Finds calculations where both the duplicate and the kept product
                            ' have nutrient rows. The duplicate's rows there are deleted first, so
                            ' the UPDATE below does not give the kept product two sets of nutrient
                            ' rows in one calculation.
                            sql = "select distinct code_calcul from nutriment_produit_calcul where "
                            sql &= "code_produit = " & lstProduit.Item(i) & " and code_user = " & code_user
                            sql &= " and code_region_user = " & code_region_user & " and code_calcul in "
                            sql &= "(select code_calcul from nutriment_produit_calcul where code_produit = " & code_produit_conserve
                            sql &= " and code_user = " & code_user & " and code_region_user = " & code_region_user & ")"
                            Dim lignesCalcul As IList = myBaseConnector.GetAllLignes(sql)
                            Dim lstCodeCalcul As New List(Of Integer)
                            For Each ligneCalcul In lignesCalcul
                                lstCodeCalcul.Add(ligneCalcul("code_calcul"))
                            Next
                            For Each code_calcul As Integer In lstCodeCalcul
                                sql = "DELETE from NUTRIMENT_PRODUIT_CALCUL where Code_produit = " & lstProduit.Item(i)
                                sql &= " and Code_calcul = " & code_calcul & " and Code_user = " & code_user
                                sql &= " and code_region_user = " & code_region_user
                                myBaseConnector.LanceRequete(sql)
                            Next

                            ' NUTRIMENT_PRODUIT_CALCUL is repointed only after the overlapping
                            ' rows above are deleted.
                            Dim tabValTable() As String = {"NUTRIMENT_PRODUIT_CALCUL", "PRODUIT_CALCUL", "QUANTITE_PRODUIT_ITK",
                                                           "TRANSITION_ITK", "PRODUIT_EXPLOITATION", "QUANTITE_CALCUL"}
                            Dim bEchecMaj As Boolean = False
                            For Each sTable As String In tabValTable
                                sql = "UPDATE " & sTable & " set Code_produit = " & code_produit_conserve
                                sql &= " where Code_produit = " & lstProduit.Item(i) & " and Code_user = " & code_user
                                sql &= " and Code_region_user = " & code_region_user

                                ' A failure on one table is logged and the loop goes on with the
                                ' other tables. The product is then not marked for deletion.
                                Try
                                    myBaseConnector.LanceRequete(sql)
                                Catch ex As Exception
                                    Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod())
                                    bEchecMaj = True
                                End Try
                            Next

                            'On supprime le produit obsolete 
                            If Not bEchecMaj Then
                                ProduitViewModel.MarqueProduitASupprimer(lstProduit.Item(i), code_user, code_region_user)
                            End If

                        Next

                    End If

                Catch ex As Exception
                    ' Any other error stops the patch at once, and the remaining groups are not
                    ' processed.
                    Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)
                    Return False
                End Try
            Next

            Return True

        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return False
        End Try

    End Function

End Class
