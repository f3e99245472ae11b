' Loads and stores, through LINQ to SQL, the lists of mineral ranges, mineral objectives and
' forage types, and replaces the objective and forage-type links of one product at a time. Each
' read turns any exception into a logged error and returns an empty list, or Nothing for the
' single-range lookup. Each Sauvegarder method first calls its matching Supprimer method, which
' deletes the old links with its own SubmitChanges. Given a list, it then queues one link per
' entry with Statut Ajoute and submits again. Only the two per-user save methods put that delete
' and insert pair inside DebuterTransaction, Commit or Rollback, and FinirTransaction. The Statut
' methods instead run a raw UPDATE through myBaseConnector, and the two GetListeMineraux methods
' go from an objective or forage type back to product codes.
Imports LansaTro.Produits
Imports System.Data.Linq
Imports System.Data.Linq.SqlClient
Imports System.Data.SqlClient

Namespace Produits.Repository

    ''' <summary>
    ''' Reads and writes the mineral ranges, mineral objectives and forage types, and the links from
    ''' objectives and forage types to products at four levels: world (product code only), national
    ''' (product and country), regional (product and region) and per user (product, user and the
    ''' user's region). Nearly every member goes through the shared db context, so they all share
    ''' one change tracker. Unless the method discards them, a SubmitChanges that throws leaves its
    ''' pending inserts and deletes in that tracker, and the next SubmitChanges from any method here
    ''' sends them again.
    ''' </summary>
    Public Class ParametresMineralRepository

#Region "Charger"
        ''' <summary>
        ''' charge la liste des gammes minérale
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function ChargerListeGammesMineraux() As List(Of GammeMineral)

            ' Every member here starts with this call and hands the current MethodInfo to
            ' EcritFunctionName before any database work. Each Catch passes the same MethodInfo to
            ' ErrorMessage.
            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                ' The database sorts by Nom, then ToList brings the rows into memory and OrderBy
                ' re-sorts them by NomTraduction. Enumerable.OrderBy is stable, so entries with
                ' equal NomTraduction keep their Nom order. Example: rows (Nom B, X), (Nom A, X)
                ' and (Nom C, W), given as (Nom, NomTraduction), come back as C, A, B.
                Return (From source In db.GammeMineral
                        Select source
                        Order By source.Nom Ascending).ToList.OrderBy(Function(x) x.NomTraduction).ToList
            Catch ex As Exception
                ' A failure of any kind is logged and becomes an empty list, so a caller cannot
                ' tell an error from an empty table.
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
                Return New List(Of GammeMineral)
            End Try
        End Function
        ''' <summary>
        ''' charge une gamme minérale à partir de son code
        ''' </summary>
        ''' <param name="codeGammeMiniral"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetGammeMineralByCode(ByVal codeGammeMiniral As Integer) As GammeMineral
            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                ' This opens and disposes a private Basesandeasy context instead of using the
                ' shared db, so the lookup adds nothing to the shared change tracker and the
                ' GammeMineral it returns is not tracked by db.
                Using DB As New Basesandeasy()
                    ' SingleOrDefault yields Nothing when no row has this code and throws when
                    ' more than one does. That exception lands in the Catch, so both cases reach
                    ' the caller as Nothing.
                    Return (From source In DB.GammeMineral
                             Where source.Code_gamme_mineral = codeGammeMiniral
                             Select source).SingleOrDefault
                End Using
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' charge la liste des objectifs
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function ChargerListeObjectifs() As List(Of ObjectifMineral)

            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                ' This uses the same two-step ordering as ChargerListeGammesMineraux. The final
                ' order is NomTraduction, with Nom breaking ties.
                Return (From source In db.ObjectifMineral
                        Select source
                        Order By source.Nom Ascending).ToList.OrderBy(Function(x) x.NomTraduction).ToList
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
                Return New List(Of ObjectifMineral)
            End Try
        End Function

        ''' <summary>
        ''' charge la liste des types de fourrages
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function ChargerListeTypesFourrages() As List(Of TypeFourrage)

            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                ' This is sorted like the other catalogue reads: by Nom in the query, then by
                ' NomTraduction in memory after ToList.
                Return (From source In db.TypeFourrage
                        Select source
                        Order By source.Nom Ascending).ToList.OrderBy(Function(x) x.NomTraduction).ToList
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
                Return New List(Of TypeFourrage)
            End Try
        End Function


        ''' <summary>
        ''' charge la liste des types de fourrages à traiter par un produit mondial
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function ChargerListeTypesFourragesProduitMondial(ByVal codeProduitMondial As Integer) As List(Of TypeFourrage)

            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                ' The link table is filtered on the world product code and each row's
                ' TypeFourrageX navigation property is projected, so the forage-type entities come
                ' back rather than the link rows. No ordering is applied.
                Return (From source In db.ProduitMondialTypeFourrage
                        Where source.Code_produit_mondial = codeProduitMondial
                        Select source.TypeFourrageX).ToList
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
                Return New List(Of TypeFourrage)
            End Try
        End Function


        ''' <summary>
        ''' charge la liste des objectifs des produits mondiaux
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function ChargerListeObjectifsMinerauxProduitMondial(ByVal codeProduitMondial As Integer) As List(Of ObjectifMineral)

            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                ' This is the objective counterpart of the world forage-type read and projects
                ' ObjectifMineralX. There is no Distinct, so the result has one entry per matching
                ' link row.
                Return (From source In db.ProduitMondialObjectifMineral
                        Where source.Code_produit_mondial = codeProduitMondial
                        Select source.ObjectifMineralX).ToList
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
                Return New List(Of ObjectifMineral)
            End Try
        End Function


        ''' <summary>
        ''' charge la liste des types de fourrages à traiter par un produit régional
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function ChargerListeTypesFourragesProduitRegional(ByVal codeProduitRegional As Integer, ByVal codeRegion As Integer) As List(Of TypeFourrage)

            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                ' Both keys must match. The same codeProduitRegional under another codeRegion
                ' selects a different set of link rows, and a region with no links gives an empty
                ' list.
                Return (From source In db.ProduitRegionalTypeFourrage
                        Where source.Code_produit_regional = codeProduitRegional _
                        And source.Code_region = codeRegion
                        Select source.TypeFourrageX).ToList
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
                Return New List(Of TypeFourrage)
            End Try
        End Function

        ''' <summary>
        ''' charge la liste des objectifs des produits régionaux
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function ChargerListeObjectifsMinerauxProduitRegional(ByVal codeProduitRegional As Integer, _
                                                                            ByVal codeRegion As Integer) As List(Of ObjectifMineral)

            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                ' This uses the same two-key filter as the regional forage-type read, over the
                ' objective links. Its exception path also returns an empty list, the same as
                ' having no links.
                Return (From source In db.ProduitRegionalObjectifMineral
                        Where source.Code_produit_regional = codeProduitRegional _
                        And source.Code_region = codeRegion
                        Select source.ObjectifMineralX).ToList
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
                Return New List(Of ObjectifMineral)
            End Try
        End Function

        ''' <summary>
        ''' charge la liste des types de fourrages à traiter par un produit national
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function ChargerListeTypesFourragesProduitNational(ByVal codeProduitNational As Integer, ByVal codePays As Integer) As List(Of TypeFourrage)

            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                ' National links are keyed by product and country together. For example,
                ' codeProduitNational 4 with codePays 1 and with codePays 2 select disjoint sets
                ' of link rows.
                Return (From source In db.ProduitNationalTypeFourrage
                        Where source.Code_produit_national = codeProduitNational _
                        And source.Code_pays = codePays
                        Select source.TypeFourrageX).ToList
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
                Return New List(Of TypeFourrage)
            End Try
        End Function


        ''' <summary>
        ''' charge la liste des objectifs des produits nationaux
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function ChargerListeObjectifsMinerauxProduitNational(ByVal codeProduitNational As Integer, _
                                                                            ByVal codePays As Integer) As List(Of ObjectifMineral)

            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                ' This mirrors the national forage-type read over ProduitNationalObjectifMineral
                ' and returns the linked ObjectifMineral entities.
                Return (From source In db.ProduitNationalObjectifMineral
                        Where source.Code_produit_national = codeProduitNational _
                        And source.Code_pays = codePays
                        Select source.ObjectifMineralX).ToList
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
                Return New List(Of ObjectifMineral)
            End Try
        End Function

        ''' <summary>
        ''' charge la liste des types de fourrages à traiter par un produit
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function ChargerListeTypesFourragesProduit(ByVal codeProduit As Integer, ByVal codeUser As Integer, ByVal codeRegionUser As Integer) As List(Of TypeFourrage)

            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                ' Per-user links need all three keys to match: product, user and the user's
                ' region. Statut is not in the filter, so rows that
                ' SupprimerTypesFourrageProduitStatut has marked Supprime are still returned.
                Return (From source In db.ProduitTypeFourrage
                        Where source.Code_produit = codeProduit _
                        And source.Code_user = codeUser _
                        And source.Code_region_user = codeRegionUser
                        Select source.TypeFourrageX).ToList
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
                Return New List(Of TypeFourrage)
            End Try
        End Function


        ''' <summary>
        ''' charge la liste des objectifs des produits
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function ChargerListeObjectifsMinerauxProduit _
                            (ByVal codeProduit As Integer, ByVal codeUser As Integer, ByVal codeRegionUser As Integer) _
                            As List(Of ObjectifMineral)

            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                ' This uses the same three-key filter as ChargerListeTypesFourragesProduit, over
                ' ProduitObjectifMineral. Statut is not filtered here either.
                Return (From source In db.ProduitObjectifMineral
                        Where source.Code_produit = codeProduit _
                        And source.Code_user = codeUser _
                        And source.Code_region_user = codeRegionUser
                        Select source.ObjectifMineralX).ToList
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
                Return New List(Of ObjectifMineral)
            End Try
        End Function


#End Region

#Region "Sauvegarder"


        ''' <summary>
        ''' Replaces one user's objective links for a product with listeObjectifs. Only
        ''' Code_objectif_mineral is read from each entry, and the three codes passed in are set on
        ''' every new link.
        ''' </summary>
        Friend Shared Sub SauvegarderObjectifsProduit _
          (ByVal listeObjectifs As List(Of ObjectifMineral), ByVal codeProduit As Integer, _
           ByVal codeUser As Integer, ByVal codeRegionUser As Integer)
            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            ' The Commit and Rollback below are called on db.Transaction, so they rely on
            ' DebuterTransaction having started one there. The Boolean it returns is kept only to
            ' hand to FinirTransaction.
            Dim connexionOuverteIci As Boolean = DebuterTransaction()
            Try
                ' The old links are removed by their own SubmitChanges before any insert, inside
                ' the same transaction, and the Boolean result is ignored. If the delete fails, the
                ' inserts still run. If the later SubmitChanges fails, the transaction is rolled
                ' back so the old links stay, and the error is only logged.
                SupprimerObjectifsProduit(codeProduit, codeUser, codeRegionUser)
                ' A Nothing list skips the inserts and goes straight to Commit, so the old links
                ' are removed and none are added. An empty list ends the same way.
                If Not IsNothing(listeObjectifs) Then
                    For Each objectif In listeObjectifs
                        Dim newObjectif As New ProduitObjectifMineral
                        With newObjectif
                            .Code_objectif_mineral = objectif.Code_objectif_mineral
                            .Code_produit = codeProduit
                            .Code_region_user = codeRegionUser
                            .Code_user = codeUser
                            ' Each new link starts as Ajoute. The two Statut methods further down
                            ' are what later set Supprime on rows of this table.
                            .Statut = StatutEnregistrement.Ajoute
                        End With
                        db.ProduitObjectifMineral.InsertOnSubmit(newObjectif)
                    Next
                    ' One SubmitChanges sends every queued insert. If any of them fails, the Catch
                    ' rolls back the whole transaction, including the delete that was already
                    ' submitted.
                    db.SubmitChanges()
                End If
                db.Transaction.Commit()
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
                db.Transaction.Rollback()
                ' After the rollback, this call's queued inserts are discarded from the shared
                ' tracker. The delete methods here, apart from SupprimerObjectifsProduitMondial,
                ' do not do this on their own failures.
                DiscardInsertsAndDeletes()
            Finally
                ' This runs in Finally, so it is reached on both the commit and the rollback
                ' paths, with the flag DebuterTransaction returned.
                FinirTransaction(connexionOuverteIci)
            End Try
        End Sub

        ''' <summary>
        ''' Applies the same transactional replace as SauvegarderObjectifsProduit to
        ''' ProduitTypeFourrage. It deletes the user's links for the product, queues one link per
        ''' forage type, submits, then commits.
        ''' </summary>
        Friend Shared Sub SauvegarderTypesFourragesProduit _
         (ByVal listeTypesFourrages As List(Of TypeFourrage), ByVal codeProduit As Integer, _
          ByVal codeUser As Integer, ByVal codeRegionUser As Integer)
            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            ' This opens the transaction that makes the delete and the inserts below succeed or
            ' fail together.
            Dim connexionOuverteIci As Boolean = DebuterTransaction()
            Try
                ' The delete's Boolean result is ignored. Because it runs inside the transaction
                ' begun above, a later failure rolls it back along with the inserts.
                SupprimerTypesFourrageProduit(codeProduit, codeUser, codeRegionUser)
                ' Nothing means clear only: the delete is still committed below, with no
                ' replacement links.
                If Not IsNothing(listeTypesFourrages) Then
                    For Each typefourrage In listeTypesFourrages
                        Dim newTypeFourrage As New ProduitTypeFourrage
                        With newTypeFourrage
                            .Code_type_fourrage = typefourrage.Code_type_fourrage
                            .Code_produit = codeProduit
                            .Code_region_user = codeRegionUser
                            .Code_user = codeUser
                            .Statut = StatutEnregistrement.Ajoute
                        End With
                        db.ProduitTypeFourrage.InsertOnSubmit(newTypeFourrage)
                    Next
                    ' If this submit throws, the Catch logs, rolls back and discards, so the
                    ' caller sees no exception and the earlier links remain.
                    db.SubmitChanges()
                End If
                db.Transaction.Commit()
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
                db.Transaction.Rollback()
                DiscardInsertsAndDeletes()
            Finally
                FinirTransaction(connexionOuverteIci)
            End Try
        End Sub


        ''' <summary>
        ''' Replaces a world product's objective links by deleting first and then inserting one row
        ''' per objective. No transaction wraps the two steps, so the delete is already committed
        ''' when the inserts are sent. If the insert submit fails, the product has no objective
        ''' links in the database.
        ''' </summary>
        Friend Shared Sub SauvegarderObjectifsProduitMondial _
          (ByVal listeObjectifs As List(Of ObjectifMineral), ByVal codeProduitMondial As Integer)
            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                SupprimerObjectifsProduitMondial(codeProduitMondial)
                ' The list must not be Nothing. Enumerating Nothing throws, and the Catch below
                ' only logs it, after the delete has already been submitted.
                For Each objectif In listeObjectifs
                    Dim newObjectif As New ProduitMondialObjectifMineral
                    With newObjectif
                        .Code_objectif_mineral = objectif.Code_objectif_mineral
                        .Code_produit_mondial = codeProduitMondial
                        .Statut = StatutEnregistrement.Ajoute
                    End With
                    db.ProduitMondialObjectifMineral.InsertOnSubmit(newObjectif)
                Next
                ' With an empty list, this submit has no inserts of its own to send, and the
                ' product ends with no objective links.
                db.SubmitChanges()
            Catch ex As Exception
                ' Errors are only logged. The Sub gives the caller no sign of whether the replace
                ' succeeded.
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
        End Sub

        ''' <summary>
        ''' This is the forage-type counterpart of SauvegarderObjectifsProduitMondial, with the same
        ''' order of calls and no surrounding transaction.
        ''' </summary>
        Friend Shared Sub SauvegarderTypesFourragesProduitMondial _
         (ByVal listeTypesFourrages As List(Of TypeFourrage), ByVal codeProduitMondial As Integer)
            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                ' SupprimerTypesFourrageProduitMondial submits the delete on its own and returns
                ' False on failure. That result is ignored here, so the inserts are attempted
                ' either way.
                SupprimerTypesFourrageProduitMondial(codeProduitMondial)
                For Each typefourrage In listeTypesFourrages
                    Dim newTypeFourrage As New ProduitMondialTypeFourrage
                    With newTypeFourrage
                        .Code_type_fourrage = typefourrage.Code_type_fourrage
                        .Code_produit_mondial = codeProduitMondial
                        .Statut = StatutEnregistrement.Ajoute
                    End With
                    db.ProduitMondialTypeFourrage.InsertOnSubmit(newTypeFourrage)
                Next
                ' This sends the new ProduitMondialTypeFourrage rows in a SubmitChanges separate
                ' from the delete's.
                db.SubmitChanges()
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
        End Sub

        ''' <summary>
        ''' In this national variant, links are keyed by product code and country, and both codes
        ''' are written onto each new ProduitNationalObjectifMineral.
        ''' </summary>
        Friend Shared Sub SauvegarderObjectifsProduitNational _
          (ByVal listeObjectifs As List(Of ObjectifMineral), ByVal codeProduitNational As Integer, ByVal codePays As Integer)
            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                ' Only this product's links in codePays are removed. The same product's links in
                ' other countries stay as they are.
                SupprimerObjectifsProduitNational(codeProduitNational, codePays)
                For Each objectif In listeObjectifs
                    Dim newObjectif As New ProduitNationalObjectifMineral
                    With newObjectif
                        .Code_objectif_mineral = objectif.Code_objectif_mineral
                        .Code_produit_national = codeProduitNational
                        .Code_pays = codePays
                        .Statut = StatutEnregistrement.Ajoute
                    End With
                    db.ProduitNationalObjectifMineral.InsertOnSubmit(newObjectif)
                Next
                ' Every queued objective link for this product and country is sent here. The
                ' delete was already sent by SupprimerObjectifsProduitNational.
                db.SubmitChanges()
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
        End Sub

        ''' <summary>
        ''' Replaces the forage-type links for one product in one country, with the same steps as
        ''' SauvegarderObjectifsProduitNational.
        ''' </summary>
        Friend Shared Sub SauvegarderTypesFourragesProduitNational _
         (ByVal listeTypesFourrages As List(Of TypeFourrage), ByVal codeProduitNational As Integer, ByVal codePays As Integer)
            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                ' The returned Boolean is discarded, so a failed delete does not stop the inserts
                ' that follow.
                SupprimerTypesFourrageProduitNational(codeProduitNational, codePays)
                For Each typefourrage In listeTypesFourrages
                    Dim newTypeFourrage As New ProduitNationalTypeFourrage
                    With newTypeFourrage
                        .Code_type_fourrage = typefourrage.Code_type_fourrage
                        .Code_produit_national = codeProduitNational
                        .Code_pays = codePays
                        .Statut = StatutEnregistrement.Ajoute
                    End With
                    db.ProduitNationalTypeFourrage.InsertOnSubmit(newTypeFourrage)
                Next
                ' Example: types 2 and 5 for product 8 in country 1 queue two rows, (8, 1, 2) and
                ' (8, 1, 5) as (product, country, type), both Ajoute, and this call sends them.
                db.SubmitChanges()
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
        End Sub


        ''' <summary>
        ''' Region-scoped replace of objective links. Unlike the world and national versions, it
        ''' accepts a Nothing list.
        ''' </summary>
        Friend Shared Sub SauvegarderObjectifsProduitRegional _
              (ByVal listeObjectifs As List(Of ObjectifMineral), ByVal codeProduitRegional As Integer, _
               ByVal codeRegion As Integer)
            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                ' Deleting by product and region together leaves the product's links in other
                ' regions untouched.
                SupprimerObjectifsProduitRegional(codeProduitRegional, codeRegion)
                ' With Nothing, the inserts are skipped, so the call only clears this product's
                ' links in codeRegion.
                If Not IsNothing(listeObjectifs) Then
                    For Each objectif In listeObjectifs
                        Dim newObjectif As New ProduitRegionalObjectifMineral
                        With newObjectif
                            .Code_objectif_mineral = objectif.Code_objectif_mineral
                            .Code_produit_regional = codeProduitRegional
                            .Code_region = codeRegion
                            .Statut = StatutEnregistrement.Ajoute
                        End With
                        db.ProduitRegionalObjectifMineral.InsertOnSubmit(newObjectif)
                    Next
                    ' No transaction is open, so this submit stands apart from the delete that
                    ' SupprimerObjectifsProduitRegional already sent.
                    db.SubmitChanges()
                End If
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
        End Sub

        ''' <summary>
        ''' This is the forage-type counterpart of SauvegarderObjectifsProduitRegional and also
        ''' accepts a Nothing list as clear-only.
        ''' </summary>
        Friend Shared Sub SauvegarderTypesFourragesProduitRegional _
         (ByVal listeTypesFourrages As List(Of TypeFourrage), ByVal codeProduitRegional As Integer, _
          ByVal codeRegion As Integer)
            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                ' As in the other save methods, the delete's result is ignored.
                SupprimerTypesFourrageProduitRegional(codeProduitRegional, codeRegion)
                If Not IsNothing(listeTypesFourrages) Then
                    For Each typefourrage In listeTypesFourrages
                        Dim newTypeFourrage As New ProduitRegionalTypeFourrage
                        With newTypeFourrage
                            .Code_type_fourrage = typefourrage.Code_type_fourrage
                            .Code_produit_regional = codeProduitRegional
                            .Code_region = codeRegion
                            .Statut = StatutEnregistrement.Ajoute
                        End With
                        db.ProduitRegionalTypeFourrage.InsertOnSubmit(newTypeFourrage)
                    Next
                    ' This sends one ProduitRegionalTypeFourrage per list entry, each carrying
                    ' codeProduitRegional, codeRegion and Statut Ajoute.
                    db.SubmitChanges()
                End If
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
        End Sub

#End Region

#Region "Supprimer"
        ''' <summary>
        ''' detruit les objectifs mineraux
        ''' </summary>
        ''' <param name="codeProduitMondial"></param>
        ''' <remarks></remarks>
        Public Shared Function SupprimerObjectifsProduitMondial(ByVal codeProduitMondial As Integer) As Boolean
            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                ' DeleteAllOnSubmit enumerates the query, loading each matching link into db and
                ' marking it for deletion. Zero matches queue nothing, and the method still
                ' returns True.
                db.ProduitMondialObjectifMineral.DeleteAllOnSubmit _
                    (From source In db.ProduitMondialObjectifMineral _
                    Where source.Code_produit_mondial = codeProduitMondial _
                    Select source)
                ' SubmitChanges sends these deletes together with any other change already pending
                ' in the shared context.
                db.SubmitChanges()
                Return True
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
                ' This is the only delete method here that discards pending inserts and deletes
                ' after a failure. The others just log and return False.
                DiscardInsertsAndDeletes()
                Return False
            End Try
        End Function


        ''' <summary>
        ''' detruit les types de fourrages à traiter
        ''' </summary>
        ''' <param name="codeProduitMondial"></param>
        ''' <remarks></remarks>
        Public Shared Function SupprimerTypesFourrageProduitMondial(ByVal codeProduitMondial As Integer) As Boolean
            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                ' This uses the same load-then-delete pattern as SupprimerObjectifsProduitMondial,
                ' over ProduitMondialTypeFourrage.
                db.ProduitMondialTypeFourrage.DeleteAllOnSubmit _
                    (From source In db.ProduitMondialTypeFourrage _
                        Where source.Code_produit_mondial = codeProduitMondial _
                       Select source)

                db.SubmitChanges()
                Return True
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
                ' False signals the failure, but SauvegarderTypesFourragesProduitMondial ignores
                ' it.
                Return False
            End Try
        End Function

        ''' <summary>
        ''' detruit les objectifs mineraux
        ''' </summary>
        ''' <param name="codeProduitNational"></param>
        ''' <remarks></remarks>
        Public Shared Function SupprimerObjectifsProduitNational(ByVal codeProduitNational As Integer, _
                                                                 ByVal codePays As Integer) As Boolean
            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                ' Product and country must both match, so one country's links can be cleared
                ' without touching another's.
                db.ProduitNationalObjectifMineral.DeleteAllOnSubmit _
                    (From source In db.ProduitNationalObjectifMineral _
                    Where source.Code_produit_national = codeProduitNational _
                        And source.Code_pays = codePays _
                    Select source)

                ' A product with no links in this country submits nothing of its own and returns
                ' True.
                db.SubmitChanges()
                Return True
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
                Return False
            End Try
        End Function

        ''' <summary>
        ''' detruit les types de fourrages à traiter
        ''' </summary>
        ''' <param name="codeProduitNational"></param>
        ''' <remarks></remarks>
        Public Shared Function SupprimerTypesFourrageProduitNational(ByVal codeProduitNational As Integer, _
                                                                      ByVal codePays As Integer) As Boolean
            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                ' This uses the same two-key delete as the national objectives, over
                ' ProduitNationalTypeFourrage.
                db.ProduitNationalTypeFourrage.DeleteAllOnSubmit _
                    (From source In db.ProduitNationalTypeFourrage _
                        Where source.Code_produit_national = codeProduitNational _
                         And source.Code_pays = codePays _
                       Select source)
                db.SubmitChanges()
                Return True
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
                Return False
            End Try
        End Function


        ''' <summary>
        ''' detruit les objectifs mineraux
        ''' </summary>
        ''' <param name="codeProduitRegional"></param>
        ''' <remarks></remarks>
        Public Shared Function SupprimerObjectifsProduitRegional(ByVal codeProduitRegional As Integer, ByVal codeRegion As Integer) As Boolean
            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                ' Product and region must both match. Rows for the same product under other
                ' regions are not loaded or deleted.
                db.ProduitRegionalObjectifMineral.DeleteAllOnSubmit _
                    (From source In db.ProduitRegionalObjectifMineral _
                    Where source.Code_produit_regional = codeProduitRegional _
                        And source.Code_region = codeRegion _
                    Select source)

                db.SubmitChanges()
                Return True
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
                Return False
            End Try
        End Function

        ''' <summary>
        ''' detruit les types de fourrages à traiter
        ''' </summary>
        ''' <param name="codeProduitRegional"></param>
        ''' <remarks></remarks>
        Public Shared Function SupprimerTypesFourrageProduitRegional(ByVal codeProduitRegional As Integer, ByVal codeRegion As Integer) As Boolean
            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                ' This is the regional forage-type delete, keyed like
                ' SupprimerObjectifsProduitRegional.
                db.ProduitRegionalTypeFourrage.DeleteAllOnSubmit _
                    (From source In db.ProduitRegionalTypeFourrage _
                        Where source.Code_produit_regional = codeProduitRegional _
                       And source.Code_region = codeRegion _
                       Select source)

                db.SubmitChanges()
                Return True
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
                Return False
            End Try
        End Function

        ''' <summary>
        ''' supprimer les objctifs d'un prouit : on les marque supprimé
        ''' </summary>
        ''' <param name="codeProduit"></param>
        ''' <param name="codeUser"></param>
        ''' <param name="codeRegion"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function SupprimerObjectifsProduitStatut _
            (ByVal codeProduit As Integer, ByVal codeUser As Integer, ByVal codeRegion As Integer) As Boolean

            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                ' The rows stay in the table and only Statut changes. The text is built by
                ' concatenation: CByte turns the enum into its numeric byte, and the Integer codes
                ' become decimal digits. For product 12, user 3 and region 5, the statement ends
                ' with "where Code_produit = 12 and Code_user = 3 and Code_region_user = 5". It
                ' runs through myBaseConnector, so db's change tracker is not involved.
                myBaseConnector.LanceRequete(
                    "UPDATE PRODUIT_OBJECTIF_MINERAL set Statut = " & CByte(StatutEnregistrement.Supprime) _
                    & " where Code_produit = " & codeProduit & " and Code_user = " & codeUser _
                    & " and Code_region_user = " & codeRegion)
                ' True only means LanceRequete returned without throwing. The code does not check
                ' how many rows were updated.
                Return True
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
                Return False
            End Try
        End Function


        ''' <summary>
        ''' supprimer des types de fourrage : on les marque supprimé
        ''' </summary>
        ''' <param name="codeProduit"></param>
        ''' <param name="codeUser"></param>
        ''' <param name="codeRegion"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function SupprimerTypesFourrageProduitStatut _
            (ByVal codeProduit As Integer, ByVal codeUser As Integer, ByVal codeRegion As Integer) As Boolean
            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                ' This is the same status-only UPDATE as SupprimerObjectifsProduitStatut, on
                ' PRODUIT_TYPE_FOURRAGE and with the same three keys.
                myBaseConnector.LanceRequete(
                    "UPDATE PRODUIT_TYPE_FOURRAGE set Statut = " & CByte(StatutEnregistrement.Supprime) _
                    & " where Code_produit = " & codeProduit & " and Code_user = " & codeUser _
                & " and Code_region_user = " & codeRegion)
                Return True
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
                Return False
            End Try
        End Function

        ''' <summary>
        ''' detruit les objectifs mineraux
        ''' </summary>
        ''' <param name="codeProduit"></param>
        ''' <remarks></remarks>
        Public Shared Function SupprimerObjectifsProduit _
                (ByVal codeProduit As Integer, ByVal codeUser As Integer, ByVal codeRegion As Integer) As Boolean
            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                ' This physically removes the rows through db, unlike the Statut variant.
                ' SauvegarderObjectifsProduit relies on it to clear the old links, and there its
                ' SubmitChanges runs while db.Transaction is set.
                db.ProduitObjectifMineral.DeleteAllOnSubmit _
                    (From source In db.ProduitObjectifMineral _
                    Where source.Code_produit = codeProduit _
                    And source.Code_user = codeUser _
                    And source.Code_region_user = codeRegion _
                    Select source)

                db.SubmitChanges()
                Return True
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
                Return False
            End Try
        End Function

        ''' <summary>
        ''' detruit les types de fourrages à traiter
        ''' </summary>
        ''' <param name="codeProduit"></param>
        ''' <remarks></remarks>
        Public Shared Function SupprimerTypesFourrageProduit _
                   (ByVal codeProduit As Integer, ByVal codeUser As Integer, ByVal codeRegion As Integer) As Boolean
            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                ' This per-user forage-type delete is used the same way by
                ' SauvegarderTypesFourragesProduit, inside its transaction.
                db.ProduitTypeFourrage.DeleteAllOnSubmit _
                    (From source In db.ProduitTypeFourrage _
                        Where source.Code_produit = codeProduit _
                        And source.Code_user = codeUser _
                        And source.Code_region_user = codeRegion _
                       Select source)
                db.SubmitChanges()
                Return True
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
                Return False
            End Try
        End Function


        ''' <summary>charge la liste des minéraux traités par un objectif</summary>
        ''' <param name="codeObjectif"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetListeMinerauxByObjectif(ByVal codeObjectif As Integer) As List(Of Integer)

            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                ' This goes from an objective back to products, reading only links owned by
                ' CODE_TECHNICIEN_BASE in CODE_REGION_BASE. Distinct removes repeated product
                ' codes, so rows for products 7, 7 and 9 give 7 and 9. No order is imposed on the
                ' codes.
                Return (From source In db.ProduitObjectifMineral
                        Where source.Code_user = CODE_TECHNICIEN_BASE _
                        And source.Code_region_user = CODE_REGION_BASE _
                        And source.Code_objectif_mineral = codeObjectif _
                        Select source.Code_produit).Distinct.ToList
            Catch ex As Exception
                ' An error gives an empty list, the same as an objective with no linked products.
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
                Return New List(Of Integer)
            End Try
        End Function

        ''' <summary>
        ''' charge la liste des minéraux traités par un  type de fourrage
        ''' </summary>
        ''' <param name="codeTypeFourrage"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetListeMinerauxByTypeFourrage(ByVal codeTypeFourrage As Integer) As List(Of Integer)

            EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                ' This uses the same owner filter and Distinct as GetListeMinerauxByObjectif,
                ' keyed on the forage type instead of the objective.
                Return (From source In db.ProduitTypeFourrage
                        Where source.Code_user = CODE_TECHNICIEN_BASE _
                        And source.Code_region_user = CODE_REGION_BASE _
                        And source.Code_type_fourrage = codeTypeFourrage _
                        Select source.Code_produit).Distinct.ToList
            Catch ex As Exception
                ' A failed query is logged and returns an empty list of product codes.
                ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
                Return New List(Of Integer)
            End Try
        End Function

#End Region

    End Class

End Namespace
