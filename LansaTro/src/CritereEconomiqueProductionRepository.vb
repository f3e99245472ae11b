''' <summary>
''' Reads and replaces the economic criteria linked to a production, through the
''' CritereEconomiqueProduction link table of the shared db context.
''' ChargerListeCriteresByProduction loads that set in code order and turns each entry into the
''' common criterion type through GetCritereCommun. IsCritereUtilise counts a criterion's link rows
''' across all productions. SauvegarderCriteres deletes and re-inserts one production's links inside
''' a single transaction.
''' </summary>
Public Class CritereEconomiqueProductionRepository
    Inherits CritereCommunRepository

    Public Overrides Function ChargerListeCriteresByProduction(production As Production, typeRation As TypeRation) As List(Of CritereCommunEleveur)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' False asks for the list sorted by Code_critere_economique rather than by name.
        Dim listeCriteresEconomiques As List(Of CritereEconomique) = ChargerListeCriteresEconomiquesByProduction(production.Code_production, False)

        Dim listeCriteres As List(Of CritereCommunEleveur) = New List(Of CritereCommunEleveur)
        For Each critere As CritereEconomique In listeCriteresEconomiques
            listeCriteres.Add(critere.GetCritereCommun)
        Next
        Return listeCriteres
    End Function

    Public Shared Function ChargerListeCriteresEconomiquesByProduction(codeProduction As Integer, orderAlphabetique As Boolean) As List(Of CritereEconomique)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            Dim ListeCriteresEconomiqueDB As List(Of CritereEconomique) = New List(Of CritereEconomique)
            ' Each link row of the production yields the criterion it references through CritereX,
            ' so a production without links gives an empty list.
            ListeCriteresEconomiqueDB = (From atel In db.CritereEconomiqueProduction
                                            Where atel.Code_production = codeProduction
                                            Select atel.CritereX).ToList


            ' False sorts by criterion code, True sorts by Nom.
            If Not orderAlphabetique Then
                ListeCriteresEconomiqueDB = ListeCriteresEconomiqueDB.OrderBy(Function(x) x.Code_critere_economique).ToList()
            Else
                ListeCriteresEconomiqueDB = ListeCriteresEconomiqueDB.OrderBy(Function(x) x.Nom).ToList()
            End If

            Return ListeCriteresEconomiqueDB
        Catch ex As Exception
            ' Any query failure is swallowed here, so callers cannot tell an error from a
            ' production with no criteria.
            Return New List(Of CritereEconomique)
        End Try
    End Function

    Public Shared Function IsCritereUtilise(codeCritere As Integer) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            Dim nb As Integer
            ' Counts links in every production, so a criterion attached to any single production
            ' counts as used.
            nb = (From listeCrit In db.CritereEconomiqueProduction
                           Where listeCrit.Code_critere_economique = codeCritere).Count
            If nb > 0 Then
                Return True
            End If
        Catch ex As Exception
            ' After the message is shown, execution falls through to return False.
            MsgBox(ex.Message)
        End Try
        Return False
    End Function

    Public Shared Sub SauvegarderCriteres(codeProduction As Integer, ListeCriteres As List(Of CritereEconomique))
        ' The flag returned by DebuterTransaction is handed to FinirTransaction in Finally, which
        ' runs on success and on failure alike.
        Dim connexionOuverteIci As Boolean = False
        Try
            connexionOuverteIci = DebuterTransaction()
            ' Removes all existing links of this production and submits them before any insert, within
            ' one transaction, so the saved set becomes exactly ListeCriteres.
            db.CritereEconomiqueProduction.DeleteAllOnSubmit((From crit In db.CritereEconomiqueProduction Where crit.Code_production = codeProduction))
            db.SubmitChanges()

            ' A Nothing list leaves the production with no links once the delete above is
            ' committed.
            If Not IsNothing(ListeCriteres) Then
                For Each element1 As CritereEconomique In (From element In ListeCriteres)
                    ' One link is queued per list entry, each with Statut 1, and all are submitted
                    ' together below.
                    db.CritereEconomiqueProduction.InsertOnSubmit(New CritereEconomiqueProduction() With {.Code_production = codeProduction, .Code_critere_economique = element1.Code_critere_economique, .Statut = 1})
                Next
                db.SubmitChanges()
            End If
            db.Transaction.Commit()
        Catch ex As Exception
            ' The exception is logged and not rethrown, so a failed save returns normally to the
            ' caller.
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            If db.Transaction IsNot Nothing Then db.Transaction.Rollback()
            DiscardInsertsAndDeletes()
        Finally
            FinirTransaction(connexionOuverteIci)
        End Try
    End Sub

End Class
