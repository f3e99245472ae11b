Imports System.Reflection

''' <summary>
''' Reads and saves the reference values of the production criteria (CRITERE_PRODUCTION_REFERENCE).
''' </summary>
Public Class CritereProductionReferenceRepository
    Inherits CritereCommunReferenceRepository

    Public Overrides Function ChargerListeCriteres(productionConcret As ProductionConcret) As List(Of CritereCommunEleveur)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())

        Dim codeTypeRation As Integer = 0
        ' A missing ration type or phase becomes 0, the code reference rows use for all. For
        ' example, with no ration type and phase 2, rows stored under ration type 0 and phase 2
        ' are read.
        If Not IsNothing(productionConcret.TypeRation) Then codeTypeRation = productionConcret.TypeRation.Code_type_ration
        Dim codePhase As Integer = 0
        If Not IsNothing(productionConcret.Phase) Then codePhase = productionConcret.Phase.Code_phase
        Dim listeCriteresEleveur As New List(Of CritereCommunEleveur)
        ' This call has no Try block here, so a production, level or breed that is Nothing throws
        ' to the caller.
        For Each critere As CritereProductionReference In ChargerListeCriteresReferenceByProduction(productionConcret.Production.Code_production, codeTypeRation,
                                                                                                    productionConcret.Niveau.Code_niveau, productionConcret.Race.Code_race, codePhase)
            ' GetCritereCommun copies the level, breed and reference, minimum and maximum values
            ' onto the criterion's common item.
            listeCriteresEleveur.Add(critere.GetCritereCommun())
        Next
        Return listeCriteresEleveur
    End Function

    ''' <summary>Every reference value of the production, whatever its level, breed, ration type and phase.</summary>
    Public Shared Function ChargerListeCriteresReference(codeProduction As Integer) As List(Of CritereProductionReference)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try
            Return (From crit As CritereProductionReference In db.CritereProductionReference
                    Where crit.Code_production = codeProduction
                    Select crit).ToList()
        Catch ex As Exception
            ' Any query error gives an empty list.
            Return New List(Of CritereProductionReference)
        End Try
    End Function

    ''' <summary>The reference values of exactly this production, ration type, level, breed and phase.</summary>
    Public Shared Function ChargerListeCriteresReferenceByProduction(codeProduction As Integer, codeTypeRation As Integer, codeNiveau As Integer, codeRace As Integer, codePhase As Integer) As List(Of CritereProductionReference)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try
            ' Every key column must match exactly; rows stored under 0 are not read in place of a
            ' specific ration type or phase.
            Return (From crit As CritereProductionReference In db.CritereProductionReference
                    Where crit.Code_production = codeProduction AndAlso crit.Code_type_ration = codeTypeRation AndAlso
                          crit.Code_niveau = codeNiveau AndAlso crit.Code_race = codeRace AndAlso crit.Code_phase = codePhase
                    Select crit).ToList()
        Catch ex As Exception
            Return New List(Of CritereProductionReference)
        End Try
    End Function

    ''' <summary>
    ''' Replaces the reference values of this level, production, breed, ration type and phase with
    ''' those of the list that hold a value (reference, minimum or maximum).
    ''' </summary>
    Public Shared Sub SauvegarderValeurs(listeValeurs As IList, codeNiveau As Integer, codeProduction As Integer, codeRace As Integer, codeTypeRation As Integer, codePhase As Integer)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try
            db.CritereProductionReference.DeleteAllOnSubmit(From cp As CritereProductionReference In db.CritereProductionReference
                                                            Where cp.Code_niveau = codeNiveau AndAlso cp.Code_production = codeProduction AndAlso cp.Code_race = codeRace AndAlso
                                                                  cp.Code_type_ration = codeTypeRation AndAlso cp.Code_phase = codePhase)
            ' The deletion is submitted on its own, before any insert, so the new rows with the
            ' same keys do not collide with rows still pending deletion. The two submits are not
            ' wrapped together here, so a failure on the inserts leaves the combination with no
            ' rows.
            db.SubmitChanges()
            ' Each item is cast to CritereProductionReference; an item of any other type throws,
            ' and the exception is handled by the Catch.
            For Each critere As CritereProductionReference In listeValeurs
                ' An entry whose three values are all Nothing or 0 gets no row. For example,
                ' reference Nothing, minimum 0 and maximum 5 is kept.
                If critere.Valeur_ref.GetValueOrDefault() <> 0 OrElse critere.Valeur_min.GetValueOrDefault() <> 0 OrElse critere.Valeur_max.GetValueOrDefault() <> 0 Then
                    Dim nouveau As New CritereProductionReference
                    ' CopyFrom copies every writable property, CritereX and the ration type flags
                    ' included. The key columns are then overwritten, so the row is stored under
                    ' the given combination whatever combination it came from.
                    nouveau.CopyFrom(critere)
                    nouveau.Code_niveau = codeNiveau
                    nouveau.Code_production = codeProduction
                    nouveau.Code_race = codeRace
                    nouveau.Code_type_ration = codeTypeRation
                    nouveau.Code_phase = codePhase
                    ' Every saved row gets Statut 1.
                    nouveau.Statut = 1
                    db.CritereProductionReference.InsertOnSubmit(nouveau)
                End If
            Next
            db.SubmitChanges()
        Catch ex As Exception
            ' The error is shown and logged, and pending changes are discarded; the deletion
            ' submitted before the inserts stays in effect.
            MsgBox(ex.Message)
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod())
            GestionBase.DiscardUpdates()
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

End Class
