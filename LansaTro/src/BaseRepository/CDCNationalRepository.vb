' Manages national CDC records of the country CODE_PAYS_BASE and their nutriment and production
' child rows, all through the shared context `db`. Read methods return lists, or Nothing after an
' error. Single-record writes set Statut (1 on insert, 2 on modify) and call SubmitChanges. On
' failure they withdraw their pending change from the shared context, so a later SubmitChanges
' does not retry it. The two list-save methods run inside a transaction: DebuterTransaction,
' delete the existing child rows through SupprimerProductions or SupprimerNutriments, queue the
' new rows, submit, commit, then FinirTransaction in Finally with the flag DebuterTransaction
' returned.
Namespace BaseRepository

    Public Class CDCNationalRepository

        ''' <summary>
        ''' Filters to the base country, loads the rows, then sorts by Nom in memory. Unlike the
        ''' other methods here, an error is only logged and EnvoieLog is not called.
        ''' </summary>
        Public Shared Function GetListeCDC() As List(Of EvremexCDCNational)
            Call Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

            Try

                Return (From tmp In db.EvremexCDCNational _
                        Where _
                         tmp.Code_pays = CODE_PAYS_BASE _
                        Select tmp).ToList.OrderBy(Function(x) x.Nom).ToList

            Catch ex As Exception
                Call Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' SubmitChanges saves every pending change in the shared context, not only elementSource.
        ''' Returns False on failure, after dropping the failed update from the shared context.
        ''' </summary>
        Friend Shared Function ModifierCDC(ByVal elementSource As EvremexCDCNational) As Boolean
            Call Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

            Try
                ' Statut 2 marks an updated record. Only changes to entities tracked by `db` are
                ' sent, so elementSource must come from this context.
                elementSource.Statut = CByte(2)
                db.SubmitChanges()
                Return True

            Catch ex As Exception
                Call Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
                GestionBase.DiscardUpdates()
                Call GestionApplication.EnvoieLog(False, False)
                Return False
            End Try

        End Function

        Friend Shared Function AjouterCDC(ByVal elementSource As EvremexCDCNational) As Boolean
            Call Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

            Try
                ' The CDC code is assigned before the insert. Code_pays is forced to the base
                ' country whatever the caller set, and Statut 1 marks a new record.
                elementSource.SetCodeCDC()
                elementSource.Code_pays = CODE_PAYS_BASE
                elementSource.Statut = CByte(1)
                db.EvremexCDCNational.InsertOnSubmit(elementSource)
                db.SubmitChanges()
                Return True

            Catch ex As Exception
                ' In LINQ to SQL, DeleteOnSubmit on an entity still pending insert cancels that
                ' insert. The failed record therefore does not stay queued in the shared context.
                If db.GetChangeSet().Inserts.Contains(elementSource) Then db.EvremexCDCNational.DeleteOnSubmit(elementSource)
                Call Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
                Call GestionApplication.EnvoieLog(False, False)
                Return False
            End Try
        End Function

        Friend Shared Function SupprimerCDC(ByVal elementSelectionne As EvremexCDCNational) As Boolean
            Call Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

            Try

                db.EvremexCDCNational.DeleteOnSubmit(elementSelectionne)
                db.SubmitChanges()
                Return True

            Catch ex As Exception
                ' Queuing the entity for insertion again takes it out of the pending deletes, so
                ' the next SubmitChanges on the shared context does not retry the failed delete.
                If db.GetChangeSet().Deletes.Contains(elementSelectionne) Then db.EvremexCDCNational.InsertOnSubmit(elementSelectionne)
                Call Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
                Call GestionApplication.EnvoieLog(False, False)
                Return False
            End Try

        End Function


#Region "Nutriment"
        ''' <summary>
        ''' Child rows are matched on both the CDC code and the CDC's own Code_pays. The result is
        ''' an empty list when none exist and Nothing on error.
        ''' </summary>
        Friend Shared Function GetNutrimentsCDC(ByVal cdc As EvremexCDCNational) As List(Of EvremexCDCNationalNutriment)
            Call Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

            Try

                Return (From tmp In db.EvremexCDCNutrimentNational _
                            Where _
                             tmp.Code_evremex_CDC_national = cdc.Code_evremex_CDC _
                             And tmp.Code_pays = cdc.Code_pays _
                            Select tmp).ToList

            Catch ex As Exception
                Call Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
                Call GestionApplication.EnvoieLog(False, False)
                Return Nothing
            End Try
        End Function
#End Region

#Region "Production"
        ''' <summary>
        ''' Only the production codes are returned, not the entities. Callers compare them with a
        ''' production list to know which ones are selected.
        ''' </summary>
        Friend Shared Function GetCodesProductionCDC(ByVal cdc As EvremexCDCNational) As List(Of Integer)
            Call Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

            Try

                Return (From tmp In db.EvremexCDCProductionNational _
                            Where _
                             tmp.Code_evremex_CDC_national = cdc.Code_evremex_CDC _
                             And tmp.Code_pays = cdc.Code_pays _
                            Select tmp.Code_production).ToList

            Catch ex As Exception
                Call Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
                Call GestionApplication.EnvoieLog(False, False)
                Return Nothing
            End Try
        End Function
#End Region

#Region "Sauvegarde Liste"
        ''' <summary>
        ''' Replace-all save. All existing production rows of the CDC are deleted, then one row is
        ''' inserted per selected production. For example, 5 productions with 2 marked
        ''' EstSelectionne leave exactly 2 rows with Statut 1 after the commit, whatever was stored
        ''' before.
        ''' </summary>
        Friend Shared Sub SauvegarderListeProductions(ByVal code_evremex_CDC_National As Integer, ByVal listeProductions As List(Of Production))
            Call Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

            Dim Ajouts As New List(Of EvremexCDCNationalProduction)
            Dim connexionOuverteIci As Boolean = False
            Try

                ' The flag returned here goes to FinirTransaction in Finally, which runs on
                ' success and on failure.
                connexionOuverteIci = DebuterTransaction()
                ' The delete is submitted on its own, before the inserts, in the same transaction.
                ' SupprimerProductions catches its own errors, so the inserts still run if it
                ' fails.
                Call SupprimerProductions(code_evremex_CDC_National)

                For Each element As Production In listeProductions
                    If element.Etat.EstSelectionne Then
                        Ajouts.Add(New EvremexCDCNationalProduction With {
                                   .Code_evremex_CDC_national = code_evremex_CDC_National,
                                   .Code_production = element.Code_production,
                                   .Code_pays = CODE_PAYS_BASE, .Statut = CByte(1)})
                    End If
                Next
                db.EvremexCDCProductionNational.InsertAllOnSubmit(Ajouts)

                db.SubmitChanges()
                ' Commit comes only after both the delete submit and the insert submit have run
                ' inside the same transaction. db.Transaction must have been set by
                ' DebuterTransaction.
                db.Transaction.Commit()

            Catch ex As Exception
                ' Rollback undoes in the database whatever was submitted in the transaction. The
                ' loop then cancels any new rows still pending in the context, so the next
                ' SubmitChanges elsewhere does not send them.
                If db.Transaction IsNot Nothing Then db.Transaction.Rollback()
                For Each ajout As EvremexCDCNationalProduction In Ajouts
                    If db.GetChangeSet().Inserts.Contains(ajout) Then db.EvremexCDCProductionNational.DeleteOnSubmit(ajout)
                Next
                Call Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
                Call GestionApplication.EnvoieLog(False, False)
            Finally
                FinirTransaction(connexionOuverteIci)
            End Try

        End Sub

        Friend Shared Sub SupprimerProductions(ByVal code_evremex_CDC_National As Integer)
            Call Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

            Try

                ' Rows are selected by CODE_PAYS_BASE rather than by a CDC's own Code_pays.
                ' Deletions are submitted at once. Errors are logged and swallowed, so a caller
                ' cannot tell that the delete failed. With no matching rows, the submit has
                ' nothing to send.
                Dim SupprProd = (From tmp In db.EvremexCDCProductionNational
                            Where tmp.Code_evremex_CDC_national = code_evremex_CDC_National _
                             And tmp.Code_pays = CODE_PAYS_BASE _
                            Select tmp).ToList
                db.EvremexCDCProductionNational.DeleteAllOnSubmit(SupprProd)

                db.SubmitChanges()

            Catch ex As Exception
                Call Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
                Call GestionApplication.EnvoieLog(False, False)
            End Try

        End Sub

        ''' <summary>
        ''' Same replace-all pattern as SauvegarderListeProductions, applied to nutriment limits.
        ''' </summary>
        Friend Shared Sub SauvegarderListeNutriments(ByVal code_evremex_CDC_National As Integer, ByVal listeNutriments As List(Of EvremexCDCNutrimentCommun))
            Call Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

            Dim Ajouts As New List(Of EvremexCDCNationalNutriment)
            Dim connexionOuverteIci As Boolean = False
            Try

                connexionOuverteIci = DebuterTransaction()
                Call SupprimerNutriments(code_evremex_CDC_National)

                For Each element As EvremexCDCNutrimentCommun In listeNutriments
                    ' A nutriment is stored when at least one bound is set. For example, Mini
                    ' Nothing and Maxi 5 gives a row with only Maxi. With both Nothing, no row is
                    ' added, so the old limits of that nutriment simply disappear.
                    If (Not IsNothing(element.Mini)) OrElse (Not IsNothing(element.Maxi)) Then
                        Ajouts.Add(New EvremexCDCNationalNutriment With {
                                   .Code_evremex_CDC_national = code_evremex_CDC_National,
                                   .Code_nutriment = element.Code_nutriment, .Code_pays = CODE_PAYS_BASE,
                                   .Mini = element.Mini, .Maxi = element.Maxi, .Statut = CByte(1)})
                    End If
                Next
                db.EvremexCDCNutrimentNational.InsertAllOnSubmit(Ajouts)

                db.SubmitChanges()
                db.Transaction.Commit()

            Catch ex As Exception
                ' Same recovery as for productions: the database transaction is rolled back, then
                ' inserts still pending for the new nutriment rows are cancelled in the context.
                If db.Transaction IsNot Nothing Then db.Transaction.Rollback()
                For Each ajout As EvremexCDCNationalNutriment In Ajouts
                    If db.GetChangeSet().Inserts.Contains(ajout) Then db.EvremexCDCNutrimentNational.DeleteOnSubmit(ajout)
                Next
                Call Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
                Call GestionApplication.EnvoieLog(False, False)
            Finally
                FinirTransaction(connexionOuverteIci)
            End Try

        End Sub

        Friend Shared Sub SupprimerNutriments(ByVal code_evremex_CDC_National As Integer)
            Call Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

            Try

                ' Rows are matched on the given CDC code and the base country. Deletions are
                ' submitted immediately within any open transaction. Failures are only logged.
                Dim Suppr = (From tmp In db.EvremexCDCNutrimentNational
                            Where tmp.Code_evremex_CDC_national = code_evremex_CDC_National _
                             And tmp.Code_pays = CODE_PAYS_BASE _
                            Select tmp).ToList
                db.EvremexCDCNutrimentNational.DeleteAllOnSubmit(Suppr)

                db.SubmitChanges()

            Catch ex As Exception
                Call Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
                Call GestionApplication.EnvoieLog(False, False)
            End Try

        End Sub
#End Region

    End Class

End Namespace
