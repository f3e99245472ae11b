' Loads reference criteria rows from db.CritereElevageProductionReference by production, level and
' race codes, and replaces the saved rows for one code triple. ChargerListeCriteres runs the
' wildcard query and converts each row with GetCritereCommun, while the other shared loaders
' differ only in how strictly they filter. Every loader returns an empty list when the query
' throws. SauvegarderValeurs deletes and then inserts inside one transaction, and on error rolls
' it back and discards the context's pending changes.
Imports System.Reflection

Public Class CritereElevageProductionReferenceRepository
    Inherits CritereCommunReferenceRepository

    Public Overrides Function ChargerListeCriteres(productionConcret As ProductionConcret) As List(Of CritereCommunEleveur)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())

        ' This uses the variant that also accepts rows whose level or race code is 0, so general
        ' rows are returned alongside exact matches.
        Dim listeCriteresReference As List(Of CritereElevageProductionReference) = _
            CritereElevageProductionReferenceRepository.ChargerListeCriteresReferenceByProductionRace( _
                productionConcret.Production.Code_production, productionConcret.Niveau.Code_niveau, productionConcret.Race.Code_race)
        Dim listeCriteresEleveur As List(Of CritereCommunEleveur) = New List(Of CritereCommunEleveur)
        For Each critere As CritereElevageProductionReference In listeCriteresReference
            listeCriteresEleveur.Add(critere.GetCritereCommun())
        Next
        Return listeCriteresEleveur
    End Function

    Public Shared Function ChargerListeCriteresReferenceByProductionRace(codeProduction As Integer, codeNiveau As Integer, codeRace As Integer) As List(Of CritereElevageProductionReference)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())

        Try
            Dim listeCriteresReference As New List(Of CritereElevageProductionReference)
            ' Code 0 acts as a wildcard for level and race. For example, with codeNiveau 2 and
            ' codeRace 5, rows with (2,5), (0,5), (2,0) and (0,0) under the production all match.
            ' Any exception yields an empty list and is not logged, so callers see the same result
            ' as for no rows.
            listeCriteresReference = (From val As CritereElevageProductionReference In db.CritereElevageProductionReference _
                                     Where (val.Code_niveau = codeNiveau OrElse val.Code_niveau = 0) AndAlso _
                                         val.Code_production = codeProduction AndAlso _
                                         (val.Code_race = codeRace OrElse val.Code_race = 0) _
                                     Select val).ToList()
            Return listeCriteresReference
        Catch ex As Exception
            Return New List(Of CritereElevageProductionReference)
        End Try
    End Function

    Public Shared Function ChargerListeCriteresReferenceByProduction(codeProduction As Integer, codeNiveau As Integer, codeRace As Integer) As List(Of CritereElevageProductionReference)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())

        Try
            Dim listeCriteresReference As New List(Of CritereElevageProductionReference)
            ' This is an exact match with no zero wildcard. With the same inputs 2 and 5, only
            ' rows with (2,5) are returned.
            listeCriteresReference = (From val As CritereElevageProductionReference In db.CritereElevageProductionReference _
                                     Where (val.Code_niveau = codeNiveau) AndAlso _
                                         val.Code_production = codeProduction AndAlso _
                                         (val.Code_race = codeRace) _
                                     Select val).ToList()
            Return listeCriteresReference
        Catch ex As Exception
            Return New List(Of CritereElevageProductionReference)
        End Try
    End Function

    Public Shared Function ChargerListeCriteresReference(codeProduction As Integer) As List(Of CritereElevageProductionReference)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())

        Try
            ' This returns every level and race for the production.
            Dim listeCriteresReference As List(Of CritereElevageProductionReference) = (From crit As CritereElevageProductionReference In db.CritereElevageProductionReference _
                                     Where crit.Code_production = codeProduction _
                                     Select crit).ToList()
            Return listeCriteresReference
        Catch ex As Exception
            Return New List(Of CritereElevageProductionReference)
        End Try
    End Function


    Public Shared Sub SauvegarderValeurs(listeValeurs As IList, codeNiveau As Integer, codeProduction As Integer, codeRace As Integer)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())

        Dim connexionOuverteIci As Boolean = False
        Try
            Dim listeValeursAEnregistrer As New List(Of CritereElevageProductionReference)
            ' Each item is cast to CritereElevageProductionReference. An item of another type
            ' throws, and the Catch block handles it.
            For Each critere As CritereElevageProductionReference In listeValeurs
                ' A row whose three values are all 0 is not reinserted. Because the delete below
                ' clears the whole triple, zeroing a criterion removes it.
                If critere.Valeur_ref <> 0 OrElse critere.Valeur_min <> 0 OrElse critere.Valeur_max <> 0 Then
                    listeValeursAEnregistrer.Add(critere)
                End If
            Next

            ' The flag records whether the connection was opened here, so that FinirTransaction in
            ' Finally only closes what this method opened.
            connexionOuverteIci = DebuterTransaction()
            ' The delete matches the exact triple, unlike the wildcard load. Rows stored under
            ' level or race 0 survive unless the triple passed in is itself 0.
            db.CritereElevageProductionReference.DeleteAllOnSubmit(From cp As CritereElevageProductionReference _
                                                                   In db.CritereElevageProductionReference _
                                                                   Where (cp.Code_niveau = codeNiveau AndAlso cp.Code_production = codeProduction AndAlso cp.Code_race = codeRace))
            ' The deletes are submitted on their own, before any insert. If the insert step fails,
            ' the whole transaction is rolled back and the deletions are undone.
            db.SubmitChanges()
            For Each critere As CritereElevageProductionReference In listeValeursAEnregistrer
                critere.Statut = 1
                db.CritereElevageProductionReference.InsertOnSubmit(critere)
            Next
            db.SubmitChanges()
            db.Transaction.Commit()
        Catch ex As Exception
            ' The transaction can be Nothing when the failure happens before DebuterTransaction,
            ' such as a bad cast in the filtering loop.
            If db.Transaction IsNot Nothing Then
                Try
                    db.Transaction.Rollback()
                Catch exRollback As Exception
                    Logger.ErrorMessage(exRollback, MethodInfo.GetCurrentMethod())
                End Try
            End If
            MsgBox(ex.Message)
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod())
            ' Pending updates, inserts and deletes are dropped so that a later SubmitChanges on
            ' the shared context does not replay them.
            GestionBase.DiscardUpdates()
            GestionBase.DiscardInsertsAndDeletes()
        Finally
            FinirTransaction(connexionOuverteIci)
        End Try
    End Sub

End Class
