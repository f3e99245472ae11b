' Four numbered database maintenance patches, each a PatchCommun subclass that reports its number
' and label and does its work in AppliquerPatch. AppliquerPatch returns True on success, or logs
' the exception and returns False. All four read through the shared LINQ context db, and Patch51,
' Patch53 and Patch54 write through it or through raw SQL sent by myBaseConnector. Patch51 seeds
' product-region and step rows, Patch52 merges products that share a name, Patch53 clears
' data-project flags, and Patch54 removes one breeding criterion and copies reference values to
' another production.
Imports System.Reflection

Public Class Patch51
    Inherits PatchCommun

    Public Overrides Function GetNumeroPatch() As Integer
        Return 51
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Remplissage de table PRODUIT_EOLIA_REGION"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        Try

            'remplissage table produit_eolia_region : les produits déjà existants étaient alors associés à toutes les régions françaises
            '=> ajout saucissonnet encore met sur toute la france => on encode cela (une seule fois)
            Dim query = (From source In db.ProduitEoliaRegion
                        Select source).ToList()

            ' An empty PRODUIT_EOLIA_REGION is the guard that makes the seeding run once: as soon
            ' as any row exists the whole block is skipped, so running the patch again inserts
            ' nothing.
            If query.Count = 0 Then
                Dim listeProduitEolia As List(Of ProduitEolia) =
                    (From source In db.ProduitEolia
                     Select source).ToList()

                ' Regions are taken through PaysRegion rows with Code_pays = 1, the same country
                ' code written into every inserted row.
                Dim listeRegion As List(Of Region) =
                    (From source In db.Region, reg In db.PaysRegion
                     Where source.Code_region = reg.Code_region And reg.Code_pays = 1
                     Select source).ToList()

                ' Cross product: every Eolia product gets one row per selected region with statut
                ' 1, so 3 products and 12 regions give 36 inserts. The rows are written as raw SQL
                ' through myBaseConnector, not through db.
                For Each eolia In listeProduitEolia
                    For Each region In listeRegion
                        Dim strc = "insert into produit_eolia_region (code_produit_eolia, code_pays, code_region, statut) values ("

                        strc = strc & eolia.Code_produit_eolia & ",1," & region.Code_region & "," & CType(1, Byte) & ")"
                        myBaseConnector.LanceRequete(strc)
                    Next
                Next

                'puis étapes itk par défaut
                Dim listeEolia_Itk_par_def As List(Of ProduitEoliaEtapeITK) =
                    (From source In db.ProduitEoliaEtapeITK
                     Select source).ToList()

                ' Each existing step row is copied to every selected region other than its own,
                ' keeping its product, step and default flag. The source row itself is not
                ' changed.
                For Each eolia_itk_par_def In listeEolia_Itk_par_def
                    For Each region In listeRegion
                        If eolia_itk_par_def.Code_region <> region.Code_region Then
                            Dim strc = "insert into produit_eolia_etape_itk (code_produit_eolia, code_etape_itk, code_pays, code_region, par_defaut, statut) values ("

                            strc = strc & eolia_itk_par_def.Code_produit_eolia & "," & eolia_itk_par_def.Code_etape_itk & ",1," & region.Code_region & ","

                            ' The statement is built as text, so the Boolean is written as the
                            ' literal 1 or 0.
                            If eolia_itk_par_def.Par_defaut = True Then
                                strc = strc & "1"
                            Else
                                strc = strc & "0"
                            End If

                            ' CType(1, Byte) concatenates as the digit 1, so statut is 1.
                            strc = strc & "," & CType(1, Byte) & ")"
                            myBaseConnector.LanceRequete(strc)

                        End If

                    Next
                Next
            End If


            Return True
        Catch ex As Exception
            ' Rows inserted before a failure stay in place. If at least one product-region row was
            ' written, a later run skips the whole seeding block.
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
            Return False
        End Try

    End Function
End Class

Partial Public Class Patch52
    Inherits PatchCommun

    Public Overrides Function GetNumeroPatch() As Integer
        Return 52
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Suppression des doublons dans les produits"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        Try
            ' Counts products per name among those owned by CODE_TECHNICIEN_BASE in
            ' CODE_REGION_BASE. Only names with a count above 1 are merged.
            Dim etp As String = "SELECT nom, count(nom) as count FROM PRODUIT where 
                    Code_user = " & CODE_TECHNICIEN_BASE & " and Code_region_user = " & CODE_REGION_BASE & "
                    group by nom"
            Dim res As IList = myBaseConnector.GetAllLignes(etp)
            Dim i As Integer = 0
            For Each ligne In res
                ' Each name has its own Try, so a failure while merging one name is logged and the
                ' loop moves on. The patch still returns True.
                Try
                    If (ligne("count") > 1) Then
                        i += 1
                        ' i numbers the duplicated names and is written to the log as progress.
                        EcritLog(CStr(i))
                        Dim codeProduitUnique As Integer = 0
                        ' A group of rows with a NULL nom is counted in i but otherwise skipped.
                        If Not IsDBNull(ligne("nom")) Then
                            Dim nomLigne As String = CStr(ligne("nom"))
                            ' Ordering by Code_produit makes the last fallback branch keep the
                            ' lowest code.
                            Dim listeProduits As List(Of Produit) =
                                (From source In db.Produit
                                 Where source.Code_user = CODE_TECHNICIEN_BASE And source.Code_region_user = CODE_REGION_BASE And source.Nom = nomLigne
                                 Select source
                                 Order By source.Code_produit).ToList()

                            Dim nbProduitEleveur As Integer = 0
                            Dim nbProduitRefOnly As Integer = 0
                            Dim nbProduitNotSpecified As Integer = 0
                            'Si on doit supprimer un produit
                            For Each produit In listeProduits
                                ' Counts products with Code_eleveur = 0. codeProduitUnique ends on
                                ' the last such product, which only matters when there is exactly
                                ' one.
                                If produit.Code_eleveur = 0 Then
                                    nbProduitEleveur += 1
                                    codeProduitUnique = produit.Code_produit
                                End If
                            Next

                            ' The kept product comes from the first rule that yields exactly one
                            ' candidate. The rules are, in order: a single product with
                            ' Code_eleveur = 0, then a single Origine "R", then a single Origine
                            ' "N", then the first in Code_produit order. Example: code 10 has
                            ' eleveur 5 and origine R, while 11 and 12 have eleveur 0. That gives
                            ' two eleveur-0 products, so the R rule keeps 10, and 11 and 12 are
                            ' transferred into it.
                            If nbProduitEleveur = 1 Then
                                For Each produit In listeProduits
                                    If produit.Code_produit <> codeProduitUnique Then
                                        ' Every other product with that name is passed to
                                        ' TransfererProduitEleveur, with the duplicate's code
                                        ' first and the kept code second.
                                        TransfererProduitEleveur(produit.Code_produit, codeProduitUnique)
                                    End If
                                Next
                            Else
                                For Each produit In listeProduits
                                    If produit.Origine = "R" Then
                                        nbProduitRefOnly += 1
                                        codeProduitUnique = produit.Code_produit
                                    End If
                                Next

                                If nbProduitRefOnly = 1 Then
                                    For Each produit In listeProduits
                                        If produit.Code_produit <> codeProduitUnique Then
                                            TransfererProduitEleveur(produit.Code_produit, codeProduitUnique)
                                        End If
                                    Next

                                Else
                                    'Ce cas la est une merde. Il y aura a verifier si la situation existe. 
                                    For Each produit In listeProduits
                                        If produit.Origine = "N" Then
                                            nbProduitNotSpecified += 1
                                            codeProduitUnique = produit.Code_produit
                                        End If
                                    Next

                                    If nbProduitNotSpecified = 1 Then
                                        For Each produit In listeProduits
                                            If produit.Code_produit <> codeProduitUnique Then
                                                TransfererProduitEleveur(produit.Code_produit, codeProduitUnique)
                                            End If
                                        Next
                                    Else
                                        'Sale. Tout tous et codeProduitUnique sera le dernier
                                        For i2 As Integer = 0 To listeProduits.Count - 1
                                            ' Index 0 holds the lowest Code_produit, so that
                                            ' product is kept and every later one is transferred
                                            ' into it.
                                            If i2 = 0 Then
                                                codeProduitUnique = listeProduits(i2).Code_produit
                                            Else
                                                TransfererProduitEleveur(listeProduits(i2).Code_produit, codeProduitUnique)
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception
                    Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod())
                End Try
            Next

            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
            Return False
        End Try

    End Function
End Class



Public Class Patch53
    Inherits PatchCommun

    Public Overrides Function GetNumeroPatch() As Integer
        Return 53
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Nettoyage de projet data"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        Try
            ' Changes are made to the loaded entities and saved together by the single
            ' SubmitChanges below.
            Dim listeProjetsData As List(Of Calcul) = (From source In db.Calcul Where source.Projet_data Select source).ToList

            For Each projet In listeProjetsData
                Dim listecodesproduction = Ration.RenvoieCodesProductionProjetData()
                ' A project whose production code is not among those returned by
                ' Ration.RenvoieCodesProductionProjetData loses its data-project flag. A null
                ' Code_production makes .Value throw and jumps to the Catch before SubmitChanges,
                ' so no flag change is saved.
                If Not listecodesproduction.Contains(projet.Code_production.Value) Then
                    projet.Projet_data = False
                End If
            Next

            db.SubmitChanges()

            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
            Return False
        End Try

    End Function
End Class

Public Class Patch54
    Inherits PatchCommun

    Public Overrides Function GetNumeroPatch() As Integer
        Return 54
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Suppression de critere d'elevage 'effet troupeau'"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        Try
            ' Everything below runs only when no link between criterion 1 and production 20
            ' exists. When the link exists, the patch changes nothing and returns True.
            Dim critereEffetTroupeau As CritereElevageProduction = (From source In db.CritereElevageProduction Where source.Code_critere_elevage = 1 And source.Code_production = 20 Select source).FirstOrDefault
            Dim strc As String

            If IsNothing(critereEffetTroupeau) Then
                ' The same criterion/production pair is deleted from both the reference table and
                ' the breeder table.
                For Each table In {"CRITERE_ELEVAGE_PRODUCTION_REFERENCE", "CRITERE_ELEVAGE_PRODUCTION_ELEVEUR"}
                    strc = "DELETE from " & table & " where code_critere_elevage = " & 1
                    strc = strc & " and code_production = " & 20
                    myBaseConnector.LanceRequete(strc)
                Next

                'Mise a jour des calculs
                Dim listeCalculs As List(Of Calcul) = (From source In db.Calcul Where source.Code_production = CodesProductions.BEJB Select source).ToList
                ' For each calculation of production CodesProductions.BEJB, criterion 1 rows are
                ' deleted. The delete is matched on code_calcul, code_user and code_region_user.
                For Each calc In listeCalculs
                    strc = "DELETE from CALCUL_CRITERE_ELEVAGE where code_critere_elevage = " & 1
                    strc = strc & " and code_calcul = " & calc.Code_calcul & " and code_user = " & calc.Code_user
                    strc = strc & " and code_region_user = " & calc.Code_region_user
                    myBaseConnector.LanceRequete(strc)
                Next

                Dim valref26 As Boolean

                'Ajout de critere base Elevage production 26 à partir de production 20
                strc = "select * from CRITERE_ELEVAGE_PRODUCTION_REFERENCE where code_production = " & 26
                ' The copy runs only when production 26 has no reference row at all, so a rerun
                ' does not duplicate it.
                valref26 = myBaseConnector.IsLigneExists(strc)

                If Not valref26 Then
                    strc = "INSERT INTO CRITERE_ELEVAGE_PRODUCTION_REFERENCE (code_critere_elevage, code_niveau, code_race,"
                    strc = strc & "code_production, valeur_ref, valeur_min, valeur_max, statut) "
                    ' INSERT ... SELECT clones every production 20 reference row, with the
                    ' production code replaced by 26 and statut set to 1. The criterion 1 rows
                    ' were deleted above, so they are not copied.
                    strc = strc & "(select code_critere_elevage, code_niveau, code_race, " & 26 & ", valeur_ref, valeur_min, valeur_max, " & CType(1, Byte)
                    strc = strc & " from CRITERE_ELEVAGE_PRODUCTION_REFERENCE where code_production = " & 20 & ")"
                    myBaseConnector.LanceRequete(strc)
                End If
            End If
            Return True
        Catch ex As Exception
            ' Statements already sent before an exception are not undone here. The failure is
            ' logged and the patch reports False.
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
            Return False
        End Try

    End Function
End Class
