''' <summary>
''' Ici on corrige la table NUTRIMENT_PRODUIT_CALCUL, car elle n'est pas consistante avec d'autres tables
''' </summary>
Public Class Patch30
    Inherits PatchCommun
    Public Overrides Function GetNumeroPatch() As Integer
        Return 30
    End Function
    Public Overrides Function GetNomPatch() As String
        Return "Nettoyage de table NUTRIMENT_PRODUIT_CALCUL"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        Try
            ' Every Calcul row is loaded before the foreign keys are dropped, so the loop works
            ' from this fixed in-memory list.
            Dim listeCalculs As List(Of Calcul) = (From source In db.Calcul Select source).ToList

            ' Foreign keys are dropped before any delete and are only restored after the loop has
            ' finished.
            SupprimerForeignKeys("", False)

            For Each calcul In listeCalculs
                Dim listeCodeProduit As New List(Of Integer)
                Dim Requete As String = ""
                Try
                    ' The query lists the distinct products tied to this calculation through the
                    ' code_calcul, code_user and code_region_user triple.
                    Requete = "select distinct code_produit from PRODUIT_CALCUL where code_calcul = " & calcul.Code_calcul & " and code_user = " & calcul.Code_user
                    Requete = Requete & " and code_region_user = " & calcul.Code_region_user

                    For Each ligne In myBaseConnector.GetAllLignes(Requete)
                        listeCodeProduit.Add(CInt(ligne.Item("code_produit")))
                    Next

                    ' A calculation with no products is skipped, so its NUTRIMENT_PRODUIT_CALCUL
                    ' rows stay untouched.
                    If Not IsNothing(listeCodeProduit) AndAlso listeCodeProduit.Count > 0 Then
                        Requete = "delete from NUTRIMENT_PRODUIT_CALCUL where code_calcul = " & calcul.Code_calcul & " and code_user = " & calcul.Code_user
                        Requete = Requete & " and code_region_user = " & calcul.Code_region_user & " and code_produit not in ("

                        For Each prod In listeCodeProduit
                            Requete = Requete & prod & ","
                        Next
                        ' The trailing comma is trimmed here, so for products 4 and 7 the clause
                        ' "not in (4,7," becomes "not in (4,7)".
                        Requete = Left(Requete, Requete.Length - 1) & ")"
                        myBaseConnector.LanceRequete(Requete)
                    End If
                Catch ex As Exception
                    ' A failure logs the query text and moves on to the next calculation, so one
                    ' bad calculation does not stop the patch.
                    EcritLog(Requete)
                    Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                End Try

            Next

            AjouterForeignKeys("")
            OpenBaseCaltalin(False)

            Return True
        Catch ex As Exception
            ' Errors raised outside the per-calculation block, such as loading the list, end the
            ' patch with False.
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return False
        End Try
    End Function
End Class

Public Class Patch31
    Inherits PatchCommun
    Public Overrides Function GetNumeroPatch() As Integer
        Return 31
    End Function
    Public Overrides Function GetNomPatch() As String
        Return "Nettoyage de table NUTRIMENT_PRODUIT"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        Try
            Dim listeNutrimentProduit As List(Of NutrimentProduit) = (From source In db.NutrimentProduit Select source).ToList
            Dim listeProduits As List(Of Produit) = (From source In db.Produit Select source).ToList

            For Each nutriment In listeNutrimentProduit
                ' The match is done in memory against the loaded product list; SingleOrDefault
                ' throws when more than one product matches, which sends control to the catch
                ' before anything is submitted.
                Dim produitNutriment = (From source In listeProduits Where source.Code_produit = nutriment.Code_produit And _
                                       source.Code_user = nutriment.Code_user And source.Code_region_user = nutriment.Code_region_user Select source).SingleOrDefault

                If IsNothing(produitNutriment) Then
                    ' Deletions are only queued here and reach the database together at
                    ' SubmitChanges.
                    db.NutrimentProduit.DeleteOnSubmit(nutriment)
                End If
            Next

            db.SubmitChanges()

            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return False
        End Try
    End Function
End Class
