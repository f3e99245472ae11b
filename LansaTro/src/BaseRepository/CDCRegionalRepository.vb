' Reads and writes regional specification records (EvremexCDCRegional) and their linked
' production, product and nutrient rows through the LINQ to SQL context db, mostly limited to
' CODE_REGION_BASE. Each method logs its own entry and catches every exception. Failures are
' logged, and most catch blocks also call EnvoieLog. Readers return Nothing on failure, the
' Boolean writers return False, and the Sub savers only log. The Sauvegarder methods replace child
' rows in two commits: first delete all rows for the record and region, then insert the chosen new
' ones. Every write calls SubmitChanges on the one context, so any changes already pending there
' are sent as well.
Imports System.Linq.Expressions


Namespace BaseRepository
Public Class CDCRegionalRepository


    ''' <summary>
    ''' Returns the base region's records sorted by name. On failure it returns Nothing rather than
    ''' an empty list, so callers must test for Nothing before using the result.
    ''' </summary>
    Public Shared Function GetListeCDC() As List(Of EvremexCDCRegional)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try

            ' The query is deferred and only runs at ToList, which is inside the Try, so database
            ' errors reach the Catch.
            Dim p = From source In db.EvremexCDCRegional
                     Where source.Code_region = CODE_REGION_BASE
                     Order By source.Nom Ascending
                     Select source


            Return p.ToList()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            ' Assigning to the function name makes it return Nothing. This catch does not call
            ' EnvoieLog, unlike the write methods.
            GetListeCDC = Nothing
        End Try
    End Function

    ''' <summary>
    ''' No Attach is done, so the entity must already be tracked by db, for example one loaded by
    ''' GetListeCDC. SubmitChanges then writes the caller's field edits together with the new
    ''' status.
    ''' </summary>
    Friend Shared Function ModifierCDC(elementSource As EvremexCDCRegional) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try

            ' The status is set before the submit so it goes out in the same UPDATE as the edited
            ' fields.
            elementSource.Statut = StatutEnregistrement.AModifier

            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            ' The failed update is dropped from the shared context so a later submit does not
            ' send it again.
            GestionBase.DiscardUpdates()
            EnvoieLog(False, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns base region records linked to the given production code. The two From clauses form a
    ''' join on CDC code and region. If several production rows match the same record, that record
    ''' appears more than once.
    ''' </summary>
    Friend Shared Function GetListeCDCParProduction(ByVal code_production As Integer?) As List(Of EvremexCDCRegional)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try

            ' Order By comes after Select source; this still works because the range variable
            ' keeps the name source.
            Dim p = From source In db.EvremexCDCRegional _
                    From sourceProd In db.EvremexCDCProductionRegional _
                    Where source.Code_region = CODE_REGION_BASE And _
                    source.Code_evremex_CDC = sourceProd.Code_evremex_CDC_regional And _
                    source.Code_region = sourceProd.Code_region And _
                    sourceProd.Code_production = code_production _
                    Select source _
                    Order By source.Nom

            Return p.ToList()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GetListeCDCParProduction = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new record. Its code is set by SetCodeCDC, and its region and status are forced
    ''' before it is queued. Both are set before InsertOnSubmit, so the INSERT carries them.
    ''' </summary>
    Friend Shared Function AjouterCDC(elementSource As EvremexCDCRegional) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            elementSource.SetCodeCDC()
            elementSource.Code_region = CODE_REGION_BASE
            elementSource.Statut = StatutEnregistrement.Ajoute
            db.EvremexCDCRegional.InsertOnSubmit(elementSource)
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            ' If the insert is still pending after a failure, DeleteOnSubmit cancels it. Without
            ' this, the next SubmitChanges on the shared context would try to insert it again.
            If db.GetChangeSet().Inserts.Contains(elementSource) Then
                db.EvremexCDCRegional.DeleteOnSubmit(elementSource)
            End If
            EnvoieLog(False, False)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Deletes only the record row itself. Its product, nutrient and production rows are handled by
    ''' the Supprimer* subs below.
    ''' </summary>
    Friend Shared Function SupprimerCDC(ByVal elementSelectionne As EvremexCDCRegional) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            db.EvremexCDCRegional.DeleteOnSubmit(elementSelectionne)
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            EnvoieLog(False, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Filters on the record's own code and region rather than CODE_REGION_BASE. If cdc is Nothing,
    ''' the failure happens inside the Try and the method returns Nothing.
    ''' </summary>
    Friend Shared Function GetProduitsCDC(ByVal cdc As EvremexCDCRegional) As List(Of EvremexCDCRegionalProduitRegional)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
           
            Dim p = From source In db.EvremexCDCRegionalProduitRegional
                    Where source.Code_evremex_CDC_regional = cdc.Code_evremex_CDC _
                    And source.Code_region = cdc.Code_region
                    Select source


            Return p.ToList()


        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            EnvoieLog(False, False)
            Return Nothing
        End Try
    End Function

    Friend Shared Function GetNutrimentsCDC(ByVal cdc As EvremexCDCRegional) As List(Of EvremexCDCRegionalNutriment)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' The table EvremexCDCNutrimentRegional yields EvremexCDCRegionalNutriment entities,
            ' matched on the record's code and region.
            Dim p = From source In db.EvremexCDCNutrimentRegional
                    Where source.Code_evremex_CDC_regional = cdc.Code_evremex_CDC _
                    And source.Code_region = cdc.Code_region
                    Select source


            Return p.ToList()


        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            EnvoieLog(False, False)
            Return Nothing
        End Try
    End Function

    Friend Shared Function GetListeAllProduits() As List(Of ProduitRegional)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' Delegates entirely to ProduitRegionalRepository. Any exception there comes back as
            ' Nothing.
            Dim data = ProduitRegionalRepository.GetListeElementsParam(False, CODE_REGION_BASE, True, True)
            Return data
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            EnvoieLog(False, False)
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Returns only the production codes linked to the record. Duplicates and database order are
    ''' kept.
    ''' </summary>
    Friend Shared Function GetCodesProductionCDC(ByVal cdc As EvremexCDCRegional) As List(Of Integer)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            Dim p = From source In db.EvremexCDCProductionRegional
                    Where source.Code_evremex_CDC_regional = cdc.Code_evremex_CDC _
                    And source.Code_region = cdc.Code_region
                    Select source.Code_production


            Return p.ToList()


        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            EnvoieLog(False, False)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Replaces the production links of a record. For example, record 12 is linked to productions 3
    ''' and 5, and the list has 5 and 7 selected. Rows 3 and 5 are deleted and committed, then rows
    ''' 5 and 7 are inserted and committed.
    ''' </summary>
    Friend Shared Sub SauvegarderListeProductions(ByVal code_evremex_CDC_regional As Integer, listeProductions As List(Of Production))
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())


        Try
            SupprimerProductions(code_evremex_CDC_regional)
            ' SupprimerProductions swallows its own errors, so this check is the only sign that
            ' the delete failed. If rows remain, the method stops, so the new links are not added
            ' on top of the old ones.
            If (From source In db.EvremexCDCProductionRegional
                Where source.Code_evremex_CDC_regional = code_evremex_CDC_regional AndAlso _
                source.Code_region = CODE_REGION_BASE).Any() Then
                Exit Sub
            End If
            Dim listetoAddInDb As New List(Of EvremexCDCRegionalProduction)

            For Each item In listeProductions
                ' Only items marked as selected get a row. An empty selection leaves the record
                ' with no production links after the delete.
                If item.Etat.EstSelectionne Then
                    listetoAddInDb.Add(New EvremexCDCRegionalProduction() With {.Code_evremex_CDC_regional = code_evremex_CDC_regional, _
                                                                   .Code_production = item.Code_production, _
                                                                   .Code_region = CODE_REGION_BASE, _
                                                                   .Statut = StatutEnregistrement.Ajoute})
                End If

            Next
            ' An empty list queues nothing, so SubmitChanges has no inserts to send.
            db.EvremexCDCProductionRegional.InsertAllOnSubmit(listetoAddInDb)
            db.SubmitChanges()


        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            EnvoieLog(False, False)

        End Try
    End Sub

    ''' <summary>
    ''' The matching rows are loaded with ToList first so they are tracked entities that
    ''' DeleteAllOnSubmit can queue. The delete is committed at once. If a later insert fails, the
    ''' old rows stay deleted.
    ''' </summary>
    Friend Shared Sub SupprimerProductions(ByVal code_evremex_CDC_regional As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try

            Dim listToDelete = (From source In db.EvremexCDCProductionRegional
                               Where source.Code_evremex_CDC_regional = code_evremex_CDC_regional AndAlso _
                               source.Code_region = CODE_REGION_BASE).ToList



            db.EvremexCDCProductionRegional.DeleteAllOnSubmit(listToDelete)
            db.SubmitChanges()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            EnvoieLog(False, False)

        End Try
    End Sub

    ''' <summary>
    ''' Follows the same pattern as SauvegarderListeProductions, but it does not check whether the
    ''' delete left rows behind. Libelle and Quantite are copied from each selected item.
    ''' </summary>
    Friend Shared Sub SauvegarderListeProduits(ByVal code_evremex_CDC_regional As Integer, listeProduits As List(Of EvremexCDCRegionalProduitRegional))
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())


        Try
            SupprimerProduits(code_evremex_CDC_regional)
            Dim listetoAddInDb As New List(Of EvremexCDCRegionalProduitRegional)

            For Each item In listeProduits
                If item.Etat.EstSelectionne Then
                    ' New entities are built instead of inserting the given items, which may be
                    ' the same tracked objects that were just deleted.
                    listetoAddInDb.Add(New EvremexCDCRegionalProduitRegional() With {.Code_evremex_CDC_regional = code_evremex_CDC_regional, _
                                                                   .Code_produit_regional = item.Code_produit_regional, _
                                                                   .Code_region = CODE_REGION_BASE, _
                                                                   .Libelle = item.Libelle, .Quantite = item.Quantite, _
                                                                   .Statut = StatutEnregistrement.Ajoute})
                End If

            Next
            db.EvremexCDCRegionalProduitRegional.InsertAllOnSubmit(listetoAddInDb)
            db.SubmitChanges()


        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            EnvoieLog(False, False)

        End Try
    End Sub

    ''' <summary>
    ''' Deletes and commits every product row of the record in the base region. It is also called
    ''' first by SauvegarderListeProduits.
    ''' </summary>
    Friend Shared Sub SupprimerProduits(ByVal code_evremex_CDC_regional As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try

            Dim listToDelete = (From source In db.EvremexCDCRegionalProduitRegional
                               Where source.Code_evremex_CDC_regional = code_evremex_CDC_regional AndAlso _
                               source.Code_region = CODE_REGION_BASE).ToList


            db.EvremexCDCRegionalProduitRegional.DeleteAllOnSubmit(listToDelete)
            db.SubmitChanges()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            EnvoieLog(False, False)

        End Try
    End Sub

    ''' <summary>
    ''' Replaces the nutrient limits of a record. Nutrients have no selection flag; instead a row is
    ''' kept when it has at least one bound.
    ''' </summary>
    Friend Shared Sub SauvegarderListeNutriments(ByVal code_evremex_CDC_regional As Integer, listeNutriments As List(Of EvremexCDCNutrimentCommun))
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())


        Try
            SupprimerNutriments(code_evremex_CDC_regional)
            Dim listetoAddInDb As New List(Of EvremexCDCRegionalNutriment)

            For Each item In listeNutriments
                ' A row is kept when Mini or Maxi has a value. For example, Mini Nothing and Maxi
                ' 5 is stored, while both Nothing is dropped, which clears that nutrient.
                If Not IsNothing(item.Mini) Or Not IsNothing(item.Maxi) Then
                    listetoAddInDb.Add(New EvremexCDCRegionalNutriment() With {.Code_evremex_CDC_regional = code_evremex_CDC_regional, _
                                                                   .Code_nutriment = item.Code_nutriment, _
                                                                   .Code_region = CODE_REGION_BASE, _
                                                                   .Mini = item.Mini, .Maxi = item.Maxi, _
                                                                   .Statut = StatutEnregistrement.Ajoute})
                End If

            Next
            db.EvremexCDCNutrimentRegional.InsertAllOnSubmit(listetoAddInDb)
            db.SubmitChanges()



        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            EnvoieLog(False, False)

        End Try
    End Sub

    ''' <summary>
    ''' Deletes and commits all nutrient rows of the record in the base region.
    ''' SauvegarderListeNutriments relies on this before its inserts.
    ''' </summary>
    Friend Shared Sub SupprimerNutriments(ByVal code_evremex_CDC_regional As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try

            Dim listToDelete = (From source In db.EvremexCDCNutrimentRegional
                               Where source.Code_evremex_CDC_regional = code_evremex_CDC_regional AndAlso _
                               source.Code_region = CODE_REGION_BASE).ToList

            db.EvremexCDCNutrimentRegional.DeleteAllOnSubmit(listToDelete)
            db.SubmitChanges()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            EnvoieLog(False, False)

        End Try
    End Sub
End Class

End Namespace
