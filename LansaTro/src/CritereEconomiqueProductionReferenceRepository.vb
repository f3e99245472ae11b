' Loads reference economic criteria by production, level and race, and replaces the stored
' reference values for one production, level and race combination. ChargerListeCriteres goes
' through the lookup that treats 0 in Code_niveau or Code_race as a wildcard.
' ChargerListeCriteresReferenceByProduction matches exactly, using the same key that
' SauvegarderValeurs deletes on. SauvegarderValeurs keeps only rows with a non-zero value, deletes
' the old rows inside a transaction and inserts the kept rows before committing. All of them work
' on the shared db context.
Imports LansaTro.FunctionsApplication

Public Class CritereEconomiqueProductionReferenceRepository
    Inherits CritereCommunReferenceRepository

    Public Overrides Function ChargerListeCriteres(ByVal productionConcret As ProductionConcret) As System.Collections.Generic.List(Of CritereCommunEleveur)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' There is no Try here: query failures come back as an empty list, but an exception from
        ' GetCritereCommun reaches the caller.
        Dim liste = ChargerListeCriteresReferenceByProductionRace(productionConcret.Production.Code_production, productionConcret.Niveau.Code_niveau, productionConcret.Race.Code_race)
        Dim listeCritereCommun As New List(Of CritereCommunEleveur)
        For Each critere As CritereEconomiqueProductionReference In liste
            listeCritereCommun.Add(critere.GetCritereCommun)
        Next
        Return listeCritereCommun
    End Function

    ''' <summary>
    ''' Cette procedure charge la liste des criteres de la production passee en parametre
    ''' </summary>
    Public Shared Function ChargerListeCriteresReferenceByProductionRace(ByVal codeProduction As Integer, ByVal codeNiveau As Integer, ByVal codeRace As Integer) As List(Of CritereEconomiqueProductionReference)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            Dim listeRetour As New List(Of CritereEconomiqueProductionReference)
            ' A 0 in Code_niveau or Code_race acts as a wildcard. For example, with codeNiveau 3
            ' and codeRace 5, the rows keyed (3,5), (0,5), (3,0) and (0,0) are all returned, so
            ' generic rows come back alongside the specific ones.
            listeRetour = (From val In db.CritereEconomiqueProductionReference _
                           Where ((val.Code_niveau = codeNiveau Or val.Code_niveau = 0) _
                           And val.Code_production = codeProduction) _
                           And (val.Code_race = codeRace Or val.Code_race = 0) _
                           Select val).ToList()
            Return listeRetour
        Catch ex As Exception
            Return New List(Of CritereEconomiqueProductionReference)
        End Try
    End Function
    ''' <summary>
    ''' Cette procedure charge la liste des criteres de la production passee en parametre
    ''' </summary>
    Public Shared Function ChargerListeCriteresReferenceByProduction(ByVal codeProduction As Integer, ByVal codeNiveau As Integer, ByVal codeRace As Integer) As List(Of CritereEconomiqueProductionReference)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            Dim listeRetour As New List(Of CritereEconomiqueProductionReference)
            ' Exact matching: rows stored with level 0 or race 0 are left out, unlike the wildcard
            ' lookup above.
            listeRetour = (From val In db.CritereEconomiqueProductionReference _
                           Where ((val.Code_niveau = codeNiveau) _
                           And val.Code_production = codeProduction) _
                           And val.Code_race = codeRace _
                           Select val).ToList()
            Return listeRetour
        Catch ex As Exception
            Return New List(Of CritereEconomiqueProductionReference)
        End Try
    End Function

    ''' <summary>
    ''' No level, race or country filter is applied: every row of the production is returned.
    ''' </summary>
    Public Shared Function ChargerListeCriteresReference(ByVal codeProduction As Integer) As List(Of CritereEconomiqueProductionReference)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            Dim listeRetour As New List(Of CritereEconomiqueProductionReference)
            listeRetour = (From crit In db.CritereEconomiqueProductionReference _
                           Where crit.Code_production = codeProduction _
                           Select crit).ToList()
            Return listeRetour
        Catch ex As Exception
            Return New List(Of CritereEconomiqueProductionReference)
        End Try
    End Function

    ''' <summary>
    ''' Each item in listeValeurs must be a CritereEconomiqueProductionReference, because the For
    ''' Each casts every item to that type.
    ''' </summary>
    Public Shared Sub SauvegarderValeurs(ByVal listeValeurs As IList, ByVal codeNiveau As Integer, ByVal codeProduction As Integer, ByVal codeRace As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim connexionOuverteIci As Boolean = False
        Try
            Dim listeAInserer As New List(Of CritereEconomiqueProductionReference)
            For Each val As CritereEconomiqueProductionReference In listeValeurs
                ' A row is kept when at least one of Valeur_ref, Valeur_min or Valeur_max is
                ' non-zero. For example, min 0, ref 0 and max 12 is kept, while all zeros is
                ' dropped. A dropped row is still deleted below, so clearing its values removes it
                ' from the table.
                Dim valueNotEmpty As Boolean? = val.Valeur_min <> 0
                Dim minOrMaxValueNotEmpty As Boolean? = (val.Valeur_ref <> 0) Or valueNotEmpty
                valueNotEmpty = val.Valeur_max <> 0
                minOrMaxValueNotEmpty = minOrMaxValueNotEmpty Or valueNotEmpty
                If minOrMaxValueNotEmpty Then
                    listeAInserer.Add(val)
                End If
            Next

            ' The flag it returns is handed to FinirTransaction in the Finally block, whatever the
            ' outcome.
            connexionOuverteIci = DebuterTransaction()

            'On supprime les anciennes valeurs
            db.CritereEconomiqueProductionReference.DeleteAllOnSubmit(From cp In db.CritereEconomiqueProductionReference _
                                                                      Where cp.Code_niveau = codeNiveau _
                                                                      And cp.Code_production = codeProduction _
                                                                      And cp.Code_race = codeRace)
            ' The deletions are sent here, inside the transaction, before any insert is queued.
            db.SubmitChanges()

            For Each value In listeAInserer
                ' Each inserted row gets Statut 1, whatever value it arrived with.
                value.Statut = 1
                db.CritereEconomiqueProductionReference.InsertOnSubmit(value)
            Next

            'On commit le tout
            db.SubmitChanges()
            ' The deletions and insertions become permanent together, only at this commit.
            db.Transaction.Commit()
        Catch ex As Exception
            ' The error is shown to the user and logged. The pending changes on the shared context
            ' are then discarded, and Rollback runs only when db.Transaction is set.
            MsgBox(ex.Message)
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            DiscardUpdates()
            DiscardInsertsAndDeletes()
            If db.Transaction IsNot Nothing Then db.Transaction.Rollback()
        Finally
            ' This runs on success and on failure.
            FinirTransaction(connexionOuverteIci)
        End Try
    End Sub
End Class
