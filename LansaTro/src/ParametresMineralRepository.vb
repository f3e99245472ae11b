''' <summary>
''' Reads and rewrites the mineral goals and forage types linked to products at four scopes: world
''' products (one code), national products (product and country), regional products (product and
''' region), and per-user products (product, user and the user's region). Every method logs its own
''' name through EcritFunctionName and works through the shared db context. Failures go to
''' ErrorMessage and come back as an empty list, False or a plain return, never as an exception.
''' Each save first calls the matching Supprimer method for the same keys, which submits its deletes
''' at once, then queues one link row per item with Statut 1 and submits again. Only the two
''' per-user saves wrap that pair in a transaction from DebuterTransaction and release it with
''' FinirTransaction. The two Statut methods set Statut to 3 with raw SQL instead of deleting rows.
''' </summary>
Public Class ParametresMineralRepository

    ''' <summary>
    ''' Sorts twice: the database orders by Nom, then the materialised list is re-sorted in memory
    ''' by NomTraduction. Enumerable.OrderBy is stable, so entries with the same NomTraduction stay
    ''' in Nom order. For example, Nom "B" and Nom "A" that share one translation come out A then B.
    ''' On any failure the caller gets a new empty list, not Nothing.
    ''' </summary>
    Public Shared Function ChargerListeGammesMineraux() As List(Of GammeMineral)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' ToList ends the database query here, so the NomTraduction sort that follows runs on
            ' objects in memory.
            Dim listeGammes = (From gammeMineral As GammeMineral In db.GammeMineral
                               Order By gammeMineral.Nom).ToList
            Return listeGammes.OrderBy(Function(x) x.NomTraduction).ToList
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
        Return New List(Of GammeMineral)
    End Function

    ''' <summary>
    ''' Uses the same two-pass sort as ChargerListeGammesMineraux: Nom in the query, then a stable
    ''' in-memory sort by NomTraduction. The result is an empty list on failure.
    ''' </summary>
    Public Shared Function ChargerListeObjectifs() As List(Of ObjectifMineral)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim listeObjectifsMineraux = (From objectifMineral As ObjectifMineral In db.ObjectifMineral
                                          Order By objectifMineral.Nom).ToList
            Return listeObjectifsMineraux.OrderBy(Function(x) x.NomTraduction).ToList
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
        Return New List(Of ObjectifMineral)
    End Function


    ''' <summary>
    ''' Uses the same two-pass sort as the other catalogue loaders, giving NomTraduction order with
    ''' Nom breaking ties.
    ''' </summary>
    Public Shared Function ChargerListeTypesFourrages() As List(Of TypeFourrage)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim listeTypesFourrages = (From typeFourrage As TypeFourrage In db.TypeFourrage
                                       Order By typeFourrage.Nom).ToList
            Return listeTypesFourrages.OrderBy(Function(x) x.NomTraduction).ToList
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
        Return New List(Of TypeFourrage)
    End Function

    ''' <summary>
    ''' Follows the TypeFourrageX link of each world-product link row, so the list holds one type
    ''' per row. There is no Distinct and no ordering. A code with no rows gives an empty list, as
    ''' does a failure.
    ''' </summary>
    Public Shared Function ChargerListeTypesFourragesProduitMondial(codeProduitMondial As Integer) As List(Of TypeFourrage)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' Only Code_produit_mondial is filtered. These rows carry no region or country, unlike
            ' the national and regional tables.
            Dim listeTypesFourrages = (From produitMondialTypeFourrage As ProduitmondialTypeFourrage In db.ProduitMondialTypeFourrage
                              Where produitMondialTypeFourrage.Code_produit_mondial = codeProduitMondial
                              Select produitMondialTypeFourrage.TypeFourrageX).ToList
            Return listeTypesFourrages
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
        Return New List(Of TypeFourrage)
    End Function
    ''' <summary>
    ''' Works the same way as the world forage-type loader, but follows ObjectifMineralX on the
    ''' world-product goal links. It returns one entry per link row and an empty list when nothing
    ''' matches.
    ''' </summary>
    Public Shared Function ChargerListeObjectifsMinerauxProduitMondial(codeProduitMondial As Integer) As List(Of ObjectifMineral)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim listeObjectifsMineraux = (From produitMondialObjectifMineral As ProduitMondialObjectifMineral In db.ProduitMondialObjectifMineral
                                          Where produitMondialObjectifMineral.Code_produit_mondial = codeProduitMondial
                                          Select produitMondialObjectifMineral.ObjectifMineralX).ToList
            Return listeObjectifsMineraux
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
        Return New List(Of ObjectifMineral)
    End Function

    ''' <summary>
    ''' A regional link matches only when both the product code and the region code are equal. The
    ''' same product code under another region returns nothing.
    ''' </summary>
    Public Shared Function ChargerListeTypesFourragesProduitRegional(codeProduitRegional As Integer, codeRegion As Integer) As List(Of TypeFourrage)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim listeTypesFourrages = (From produitRegionalTypeFourrage As ProduitRegionalTypeFourrage In db.ProduitRegionalTypeFourrage
                              Where produitRegionalTypeFourrage.Code_produit_regional = codeProduitRegional _
                              And produitRegionalTypeFourrage.Code_region = codeRegion
                              Select produitRegionalTypeFourrage.TypeFourrageX).ToList
            Return listeTypesFourrages
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
        Return New List(Of TypeFourrage)
    End Function
    ''' <summary>
    ''' Uses the same two-key match as the regional forage-type loader, returning the goals linked
    ''' to this product in this region.
    ''' </summary>
    Public Shared Function ChargerListeObjectifsMinerauxProduitRegional(codeProduitRegional As Integer, codeRegion As Integer) As List(Of ObjectifMineral)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim listeObjectifsMineraux = (From produitRegionalObjectifMineral As ProduitRegionalObjectifMineral In db.ProduitRegionalObjectifMineral
                                          Where produitRegionalObjectifMineral.Code_produit_regional = codeProduitRegional _
                              And produitRegionalObjectifMineral.Code_region = codeRegion
                                          Select produitRegionalObjectifMineral.ObjectifMineralX).ToList
            Return listeObjectifsMineraux
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
        Return New List(Of ObjectifMineral)
    End Function
    ''' <summary>
    ''' National links are keyed by product code and country code, and both must match. Result order
    ''' is whatever the database returns.
    ''' </summary>
    Public Shared Function ChargerListeTypesFourragesProduitNational(codeProduitNational As Integer, codePays As Integer) As List(Of TypeFourrage)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim listeTypesFourrages = (From produitNationalTypeFourrage As ProduitNationalTypeFourrage In db.ProduitNationalTypeFourrage
                                       Where produitNationalTypeFourrage.Code_produit_national = codeProduitNational _
                                       And produitNationalTypeFourrage.Code_pays = codePays
                                       Select produitNationalTypeFourrage.TypeFourrageX).ToList
            Return listeTypesFourrages
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
        Return New List(Of TypeFourrage)
    End Function
    ''' <summary>
    ''' Returns the goals linked to a national product in one country, one entry per link row.
    ''' </summary>
    Public Shared Function ChargerListeObjectifsMinerauxProduitNational(codeProduitNational As Integer, codePays As Integer) As List(Of ObjectifMineral)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim listeObjectifsMineraux = (From produitNationalObjectifMineral As ProduitNationalObjectifMineral In db.ProduitNationalObjectifMineral
                                          Where produitNationalObjectifMineral.Code_produit_national = codeProduitNational _
                              And produitNationalObjectifMineral.Code_pays = codePays
                                          Select produitNationalObjectifMineral.ObjectifMineralX).ToList
            Return listeObjectifsMineraux
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
        Return New List(Of ObjectifMineral)
    End Function

    ''' <summary>
    ''' Reads the per-user links written by SauvegarderTypesFourragesProduit, keyed by product, user
    ''' and the user's region. Statut is not filtered, so rows marked 3 by
    ''' SupprimerTypesFourrageProduitStatut are still returned.
    ''' </summary>
    Public Shared Function ChargerListeTypesFourragesProduit(codeProduit As Integer, codeUser As Integer, codeRegionUser As Integer) As List(Of TypeFourrage)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim listeTypesFourrages = (From produitTypeFourrage As ProduitTypeFourrage In db.ProduitTypeFourrage
                              Where produitTypeFourrage.Code_produit = codeProduit And produitTypeFourrage.Code_user = codeUser _
                              And produitTypeFourrage.Code_region_user = codeRegionUser
                              Select produitTypeFourrage.TypeFourrageX).ToList
            Return listeTypesFourrages
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
        Return New List(Of TypeFourrage)
    End Function
    ''' <summary>
    ''' Per-user goal links are matched on all three codes. As with forage types, rows of any Statut
    ''' are included.
    ''' </summary>
    Public Shared Function ChargerListeObjectifsMinerauxProduit(codeProduit As Integer, codeUser As Integer, codeRegionUser As Integer) As List(Of ObjectifMineral)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim listeObjectifsMineraux = (From produitObjectifMineral As ProduitObjectifMineral In db.ProduitObjectifMineral
                              Where produitObjectifMineral.Code_produit = codeProduit And produitObjectifMineral.Code_user = codeUser _
                              And produitObjectifMineral.Code_region_user = codeRegionUser
                              Select produitObjectifMineral.ObjectifMineralX).ToList
            Return listeObjectifsMineraux
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
        Return New List(Of ObjectifMineral)
    End Function


    ''' <summary>
    ''' Replaces a per-user product's goal set inside one transaction: delete the old links, queue
    ''' the new ones, submit, commit. The flag from DebuterTransaction goes to FinirTransaction in
    ''' Finally, so that step runs after a commit, after the early exit for Nothing and after a
    ''' failure.
    ''' </summary>
    Friend Shared Sub SauvegarderObjectifsProduit(listeObjectifs As List(Of ObjectifMineral), codeProduit As Integer, codeUser As Integer, codeRegionUser As Integer)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Holds the rows queued by this call. It serves both the duplicate check in the loop and
        ' the un-queueing of those rows if the submit fails.
        Dim nouveauxLiens As New List(Of ProduitObjectifMineral)
        ' Starts as False so that FinirTransaction still gets a defined value if
        ' DebuterTransaction itself throws.
        Dim connexionOuverteIci As Boolean = False
        Try
            ' The delete submits before any insert is queued, inside the same transaction, and
            ' its Boolean result is not checked, so the inserts go ahead even if it returned
            ' False. If the submit below fails, the transaction is rolled back and the old goals
            ' stay.
            connexionOuverteIci = DebuterTransaction()
            SupprimerObjectifsProduit(codeProduit, codeUser, codeRegionUser)
            ' Passing Nothing clears the product's goals, because the old rows are deleted and
            ' nothing is inserted. An empty list has the same effect.
            If IsNothing(listeObjectifs) Then
                ' The commit is needed here because Exit Sub skips the commit at the end of the
                ' Try. Finally still runs afterwards.
                db.Transaction.Commit()
                Exit Sub
            End If
            ' Each entry becomes its own row with Statut 1. A goal listed twice is queued for
            ' insert only once.
            For Each objectifMineral In listeObjectifs
                ' Duplicates are compared by Code_objectif_mineral, not by object identity. For
                ' example, the list [goal 4, another instance of goal 4, goal 7] queues rows for 4
                ' and 7 only.
                If nouveauxLiens.Exists(Function(x) x.Code_objectif_mineral = objectifMineral.Code_objectif_mineral) Then Continue For
                Dim produitObjectifMineral As New ProduitObjectifMineral
                produitObjectifMineral.Code_objectif_mineral = objectifMineral.Code_objectif_mineral
                produitObjectifMineral.Code_produit = codeProduit
                produitObjectifMineral.Code_region_user = codeRegionUser
                produitObjectifMineral.Code_user = codeUser
                ' New links are written with Statut 1. SupprimerObjectifsProduitStatut later sets
                ' the same column to 3.
                produitObjectifMineral.Statut = CByte(1)
                db.ProduitObjectifMineral.InsertOnSubmit(produitObjectifMineral)
                nouveauxLiens.Add(produitObjectifMineral)
            Next
            ' One submit sends every queued insert. Any error here, such as a key conflict, jumps
            ' to the Catch while the transaction is still open.
            db.SubmitChanges()
            db.Transaction.Commit()
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            ' The Rollback is skipped when the context has no transaction attached. Otherwise it
            ' undoes both the earlier delete and any inserts already sent.
            If db.Transaction IsNot Nothing Then db.Transaction.Rollback()
            ' The failed inserts are still pending in the shared context. Calling DeleteOnSubmit
            ' on a not-yet-inserted entity cancels its pending insert, so a later SubmitChanges
            ' elsewhere does not resend these rows.
            For Each produitObjectifMineral In nouveauxLiens
                db.ProduitObjectifMineral.DeleteOnSubmit(produitObjectifMineral)
            Next
        Finally
            FinirTransaction(connexionOuverteIci)
        End Try
    End Sub
    ''' <summary>
    ''' Uses the same delete-then-insert transaction as SauvegarderObjectifsProduit, but with no
    ''' duplicate check. A type listed twice queues two rows with identical keys, and the outcome of
    ''' the submit then depends on the database.
    ''' </summary>
    Friend Shared Sub SauvegarderTypesFourragesProduit(listeTypesFourrages As List(Of TypeFourrage), codeProduit As Integer, codeUser As Integer, codeRegionUser As Integer)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim connexionOuverteIci As Boolean = False
        Try
            ' Same order as for goals: the delete is submitted first, in the same transaction, and
            ' its result is ignored. A failed insert submit rolls back and keeps the old types.
            connexionOuverteIci = DebuterTransaction()
            SupprimerTypesFourrageProduit(codeProduit, codeUser, codeRegionUser)
            ' Nothing or an empty list leaves the product with no forage types, since the old rows
            ' are deleted.
            If IsNothing(listeTypesFourrages) Then
                db.Transaction.Commit()
                Exit Sub
            End If
            For Each typeFourrage In listeTypesFourrages
                Dim produitTypeFourrage As New ProduitTypeFourrage
                produitTypeFourrage.Code_type_fourrage = typeFourrage.Code_type_fourrage
                produitTypeFourrage.Code_produit = codeProduit
                produitTypeFourrage.Code_region_user = codeRegionUser
                produitTypeFourrage.Code_user = codeUser
                produitTypeFourrage.Statut = CByte(1)
                db.ProduitTypeFourrage.InsertOnSubmit(produitTypeFourrage)
            Next
            db.SubmitChanges()
            ' The commit comes only after the submit succeeds, so the delete and the inserts
            ' become visible together.
            db.Transaction.Commit()
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            If db.Transaction IsNot Nothing Then db.Transaction.Rollback()
            ' On failure, pending changes are handed to DiscardInsertsAndDeletes, where the goals
            ' save instead un-queues its own rows one by one.
            DiscardInsertsAndDeletes()
        Finally
            FinirTransaction(connexionOuverteIci)
        End Try
    End Sub

    ''' <summary>
    ''' Uses no transaction. SupprimerObjectifsProduitMondial has already submitted the delete
    ''' before any insert is queued. If the insert submit fails, or the list is Nothing and the loop
    ''' throws, the Catch only logs, and the world product is left with no goals.
    ''' </summary>
    Friend Shared Sub SauvegarderObjectifsProduitMondial(listeObjectifs As List(Of ObjectifMineral), codeProduitMondial As Integer)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            SupprimerObjectifsProduitMondial(codeProduitMondial)
            For Each objectifMineral In listeObjectifs
                Dim produitMondialObjectifMineral As New ProduitMondialObjectifMineral
                produitMondialObjectifMineral.Code_objectif_mineral = objectifMineral.Code_objectif_mineral
                produitMondialObjectifMineral.Code_produit_mondial = codeProduitMondial
                ' Each new world link gets Statut 1, the same value used by every other save in
                ' this class.
                produitMondialObjectifMineral.Statut = CByte(1)
                db.ProduitMondialObjectifMineral.InsertOnSubmit(produitMondialObjectifMineral)
            Next
            ' This is the second of two submits. The inserts are sent only here, separately from
            ' the delete.
            db.SubmitChanges()
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub
    ''' <summary>
    ''' Has the same shape as the world goals save. The delete is submitted first, so a failure
    ''' during the inserts leaves the world product with no forage types.
    ''' </summary>
    Friend Shared Sub SauvegarderTypesFourragesProduitMondial(listeTypesFourrages As List(Of TypeFourrage), codeProduitMondial As Integer)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            SupprimerTypesFourrageProduitMondial(codeProduitMondial)
            For Each typeFourrage In listeTypesFourrages
                Dim produitMondialTypeFourrage As New ProduitmondialTypeFourrage
                produitMondialTypeFourrage.Code_type_fourrage = typeFourrage.Code_type_fourrage
                produitMondialTypeFourrage.Code_produit_mondial = codeProduitMondial
                produitMondialTypeFourrage.Statut = CByte(1)
                db.ProduitMondialTypeFourrage.InsertOnSubmit(produitMondialTypeFourrage)
            Next
            db.SubmitChanges()
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub


    ''' <summary>
    ''' Replaces a national product's goals for one country. The delete commits on its own, then the
    ''' inserts are submitted. A Nothing list throws in the loop after the delete and is only
    ''' logged.
    ''' </summary>
    Friend Shared Sub SauvegarderObjectifsProduitNational(listeObjectifs As List(Of ObjectifMineral), codeProduitNational As Integer, codePays As Integer)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            SupprimerObjectifsProduitNational(codeProduitNational, codePays)
            For Each objectifMineral In listeObjectifs
                Dim produitNationalObjectifMineral As New ProduitNationalObjectifMineral
                produitNationalObjectifMineral.Code_objectif_mineral = objectifMineral.Code_objectif_mineral
                produitNationalObjectifMineral.Code_produit_national = codeProduitNational
                ' Code_pays must be set on every row, otherwise the link would not be found by the
                ' loader and delete that filter on it.
                produitNationalObjectifMineral.Code_pays = codePays
                produitNationalObjectifMineral.Statut = CByte(1)
                db.ProduitNationalObjectifMineral.InsertOnSubmit(produitNationalObjectifMineral)
            Next
            db.SubmitChanges()
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub
    ''' <summary>
    ''' Replaces a national product's forage types for one country, with the same delete-then-insert
    ''' order as the national goals save.
    ''' </summary>
    Friend Shared Sub SauvegarderTypesFourragesProduitNational(listeTypesFourrages As List(Of TypeFourrage), codeProduitNational As Integer, codePays As Integer)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            SupprimerTypesFourrageProduitNational(codeProduitNational, codePays)
            For Each typeFourrage In listeTypesFourrages
                Dim produitNationalTypeFourrage As New ProduitNationalTypeFourrage
                produitNationalTypeFourrage.Code_type_fourrage = typeFourrage.Code_type_fourrage
                produitNationalTypeFourrage.Code_produit_national = codeProduitNational
                produitNationalTypeFourrage.Code_pays = codePays
                produitNationalTypeFourrage.Statut = CByte(1)
                db.ProduitNationalTypeFourrage.InsertOnSubmit(produitNationalTypeFourrage)
            Next
            db.SubmitChanges()
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub


    ''' <summary>
    ''' Replaces a regional product's goals. Unlike the world and national saves, Nothing is
    ''' handled: after the delete it exits before the loop, which leaves the product in that region
    ''' with no goals.
    ''' </summary>
    Friend Shared Sub SauvegarderObjectifsProduitRegional(listeObjectifs As List(Of ObjectifMineral), codeProduitRegional As Integer, codeRegion As Integer)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            SupprimerObjectifsProduitRegional(codeProduitRegional, codeRegion)
            ' Exiting without SubmitChanges is enough here because the delete was already
            ' submitted inside SupprimerObjectifsProduitRegional.
            If IsNothing(listeObjectifs) Then Exit Sub
            For Each objectifMineral In listeObjectifs
                Dim produitRegionalObjectifMineral As New ProduitRegionalObjectifMineral
                produitRegionalObjectifMineral.Code_objectif_mineral = objectifMineral.Code_objectif_mineral
                produitRegionalObjectifMineral.Code_produit_regional = codeProduitRegional
                produitRegionalObjectifMineral.Code_region = codeRegion
                produitRegionalObjectifMineral.Statut = CByte(1)
                db.ProduitRegionalObjectifMineral.InsertOnSubmit(produitRegionalObjectifMineral)
            Next
            db.SubmitChanges()
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub
    ''' <summary>
    ''' Replaces a regional product's forage types, with the same Nothing handling as the regional
    ''' goals save.
    ''' </summary>
    Friend Shared Sub SauvegarderTypesFourragesProduitRegional(listeTypesFourrages As List(Of TypeFourrage), codeProduitRegional As Integer, codeRegion As Integer)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            SupprimerTypesFourrageProduitRegional(codeProduitRegional, codeRegion)
            ' A Nothing list stops here with the old rows already deleted, which has the same
            ' effect as an empty list.
            If IsNothing(listeTypesFourrages) Then Exit Sub
            For Each typeFourrage In listeTypesFourrages
                Dim produitRegionalTypeFourrage As New ProduitRegionalTypeFourrage
                produitRegionalTypeFourrage.Code_type_fourrage = typeFourrage.Code_type_fourrage
                produitRegionalTypeFourrage.Code_produit_regional = codeProduitRegional
                produitRegionalTypeFourrage.Code_region = codeRegion
                produitRegionalTypeFourrage.Statut = CByte(1)
                db.ProduitRegionalTypeFourrage.InsertOnSubmit(produitRegionalTypeFourrage)
            Next
            db.SubmitChanges()
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub


    ''' <summary>
    ''' DeleteAllOnSubmit marks every row the query returns, and SubmitChanges sends them at once,
    ''' along with any other changes pending on the shared db. True is returned even when no rows
    ''' matched. False means the error was logged.
    ''' </summary>
    Public Shared Function SupprimerObjectifsProduitMondial(codeProduitMondial As Integer) As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            db.ProduitMondialObjectifMineral.DeleteAllOnSubmit(From produitMondialObjectifMineral As ProduitMondialObjectifMineral In db.ProduitMondialObjectifMineral
                                      Where produitMondialObjectifMineral.Code_produit_mondial = codeProduitMondial)
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes all forage-type links of one world product, submitting immediately. It returns True
    ''' when nothing matched and False after a logged failure.
    ''' </summary>
    Public Shared Function SupprimerTypesFourrageProduitMondial(codeProduitMondial As Integer) As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            db.ProduitMondialTypeFourrage.DeleteAllOnSubmit(From produitMondialTypeFourrage As ProduitmondialTypeFourrage In db.ProduitMondialTypeFourrage
                                      Where produitMondialTypeFourrage.Code_produit_mondial = codeProduitMondial)
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes only the rows for this product code in this country. Links of the same product in
    ''' other countries stay.
    ''' </summary>
    Public Shared Function SupprimerObjectifsProduitNational(codeProduitNational As Integer, codePays As Integer) As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            db.ProduitNationalObjectifMineral.DeleteAllOnSubmit(From produitNationalObjectifMineral As ProduitNationalObjectifMineral In db.ProduitNationalObjectifMineral
                                        Where produitNationalObjectifMineral.Code_produit_national = codeProduitNational _
                                        And produitNationalObjectifMineral.Code_pays = codePays)
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Matches on product and country, like the national goals delete, and submits straight away.
    ''' </summary>
    Public Shared Function SupprimerTypesFourrageProduitNational(codeProduitNational As Integer, codePays As Integer) As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            db.ProduitNationalTypeFourrage.DeleteAllOnSubmit(From produitNationalTypeFourrage As ProduitNationalTypeFourrage In db.ProduitNationalTypeFourrage
                                      Where produitNationalTypeFourrage.Code_produit_national = codeProduitNational _
                                      And produitNationalTypeFourrage.Code_pays = codePays)
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only rows with both the regional product code and the region code are deleted, and the
    ''' submit happens before returning.
    ''' </summary>
    Public Shared Function SupprimerObjectifsProduitRegional(codeProduitRegional As Integer, codeRegion As Integer) As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            db.ProduitRegionalObjectifMineral.DeleteAllOnSubmit(From produitRegionalObjectifMineral As ProduitRegionalObjectifMineral In db.ProduitRegionalObjectifMineral
                                      Where produitRegionalObjectifMineral.Code_produit_regional = codeProduitRegional _
                                      And produitRegionalObjectifMineral.Code_region = codeRegion)
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the forage-type links of one regional product in one region. It is called first by
    ''' SauvegarderTypesFourragesProduitRegional.
    ''' </summary>
    Public Shared Function SupprimerTypesFourrageProduitRegional(codeProduitRegional As Integer, codeRegion As Integer) As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            db.ProduitRegionalTypeFourrage.DeleteAllOnSubmit(From produitRegionalTypefourrage As ProduitRegionalTypeFourrage In db.ProduitRegionalTypefourrage
                                      Where produitRegionalTypeFourrage.Code_produit_regional = codeProduitRegional _
                                      And produitRegionalTypeFourrage.Code_region = codeRegion)
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Marks rows instead of deleting them, setting Statut to 3 with SQL run through
    ''' myBaseConnector rather than the db context. Objects db has already loaded keep their old
    ''' Statut in memory. The codes are inserted as text; for example 12, 5 and 2 give "where
    ''' Code_produit = 12 and Code_user = 5 and Code_region_user = 2". True only means LanceRequete
    ''' did not throw.
    ''' </summary>
    Public Shared Function SupprimerObjectifsProduitStatut(codeProduit As Integer, codeUser As Integer, codeRegion As Integer) As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            myBaseConnector.LanceRequete("UPDATE PRODUIT_OBJECTIF_MINERAL " +
                                        "set Statut = " + CStr(3) +
                                        " where Code_produit = " + CStr(codeProduit) + " and Code_user = " + CStr(codeUser) + " and Code_region_user = " + CStr(codeRegion))
            Return True
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs the same Statut-3 update as SupprimerObjectifsProduitStatut, on PRODUIT_TYPE_FOURRAGE.
    ''' The codeRegion parameter is compared with Code_region_user.
    ''' </summary>
    Public Shared Function SupprimerTypesFourrageProduitStatut(codeProduit As Integer, codeUser As Integer, codeRegion As Integer) As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            myBaseConnector.LanceRequete("UPDATE PRODUIT_TYPE_FOURRAGE " +
                                        "set Statut = " + CStr(3) +
                                        " where Code_produit = " + CStr(codeProduit) + " and Code_user = " + CStr(codeUser) + " and Code_region_user = " + CStr(codeRegion))
            Return True
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes one user's goal links for a product, matched on all three codes. When
    ''' SauvegarderObjectifsProduit calls it, its SubmitChanges runs inside that method's open
    ''' transaction.
    ''' </summary>
    Public Shared Function SupprimerObjectifsProduit(codeProduit As Integer, codeUser As Integer, codeRegion As Integer) As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            db.ProduitObjectifMineral.DeleteAllOnSubmit(From produitObjectifMineral As ProduitObjectifMineral In db.ProduitObjectifMineral
                                         Where produitObjectifMineral.Code_produit = codeProduit _
                                         And produitObjectifMineral.Code_user = codeUser _
                                         And produitObjectifMineral.Code_region_user = codeRegion)
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes one user's forage-type links for a product. It is called first by
    ''' SauvegarderTypesFourragesProduit inside its transaction.
    ''' </summary>
    Public Shared Function SupprimerTypesFourrageProduit(codeProduit As Integer, codeUser As Integer, codeRegion As Integer) As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            db.ProduitTypeFourrage.DeleteAllOnSubmit(From produitTypeFourrage As ProduitTypeFourrage In db.ProduitTypeFourrage
                                         Where produitTypeFourrage.Code_produit = codeProduit _
                                         And produitTypeFourrage.Code_user = codeUser _
                                         And produitTypeFourrage.Code_region_user = codeRegion)
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns product codes, not minerals, that carry the given goal on the rows of
    ''' CODE_TECHNICIEN_BASE in CODE_REGION_BASE. Distinct makes a product linked twice appear once.
    ''' No return type is declared, so the result comes back typed as Object. It is a List(Of
    ''' Integer), and empty on failure.
    ''' </summary>
    Public Shared Function GetListeMinerauxByObjectif(codeObjectif As Integer)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim listeProduitsIds = (From produitObjectifMineral As ProduitObjectifMineral In db.ProduitObjectifMineral
                                Where produitObjectifMineral.Code_user = CODE_TECHNICIEN_BASE _
                                And produitObjectifMineral.Code_region_user = CODE_REGION_BASE _
                                 And produitObjectifMineral.Code_objectif_mineral = codeObjectif
                                Select produitObjectifMineral.Code_produit).Distinct.ToList
            Return listeProduitsIds
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
        Return New List(Of Integer)
    End Function
    ''' <summary>
    ''' Works like GetListeMinerauxByObjectif but filters on a forage type. It returns the distinct
    ''' product codes linked to that type in the base technician and region rows.
    ''' </summary>
    Public Shared Function GetListeMinerauxByTypeFourrage(codeTypeFourrage As Integer)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim listeProduitsIds = (From produitTypeFourrage As ProduitTypeFourrage In db.ProduitTypeFourrage
                                Where produitTypeFourrage.Code_user = CODE_TECHNICIEN_BASE _
                                And produitTypeFourrage.Code_region_user = CODE_REGION_BASE _
                                And produitTypeFourrage.Code_type_fourrage = codeTypeFourrage
                                Select produitTypeFourrage.Code_produit).Distinct.ToList
            Return listeProduitsIds
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
        Return New List(Of Integer)
    End Function

End Class
