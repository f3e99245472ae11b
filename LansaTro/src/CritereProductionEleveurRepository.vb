''' <summary>
''' Stores each farmer's technical (production) criteria for a production, ration type, level,
''' breed and phase, as its economic and rearing siblings do. Reads and writes are limited to rows
''' tagged with CODE_TECHNICIEN_BASE and CODE_REGION_BASE.
''' </summary>
Public Class CritereProductionEleveurRepository
    Inherits CritereCommunProductionEleveurRepository

    Public Overrides Function ChargerListeCriteresCommunEleveur(eleveurAtelierState As EleveurAtelierState, productionConcret As ProductionConcret) As List(Of CritereCommunEleveur)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' ProductionConcret's type ration and phase are not checked for Nothing here, so a
            ' missing part throws and the method returns an empty list.
            Return ChargerListeCriteresEleveur(productionConcret.Production.Code_production, productionConcret.TypeRation.Code_type_ration, productionConcret.Niveau.Code_niveau,
                                               productionConcret.Race.Code_race, eleveurAtelierState.EleveurEnCours.Code_eleveur, productionConcret.Phase.Code_phase) _
                                               .Select(Function(c) c.GetCritereCommun()).ToList()
        Catch ex As Exception
            Return New List(Of CritereCommunEleveur)
        End Try
    End Function

    Shared Function ChargerListeCriteresEleveur(codeProduction As Integer, codeTypeRation As Integer, codeNiveau As Integer, codeRace As Integer, codeEleveur As Integer, codePhase As Integer) As List(Of CritereProductionEleveur)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' All nine key columns are matched, with user and region fixed to the base codes, so
            ' rows stored under any other user or region are never read.
            Return (From val In db.CritereProductionEleveur Where val.Code_niveau = codeNiveau And val.Code_production = codeProduction And
                    val.Code_race = codeRace And val.Code_eleveur = codeEleveur And val.Code_type_ration = codeTypeRation And val.Code_phase = codePhase And
                    val.Code_region_user = CODE_REGION_BASE And val.Code_user = CODE_TECHNICIEN_BASE).ToList()
        Catch ex As Exception
            ' A query failure returns an empty list, which callers cannot tell apart from a
            ' combination that has no rows.
            Return New List(Of CritereProductionEleveur)
        End Try
    End Function

    Friend Overrides Function SauvegarderListeCriteresCommunEleveur(EleveurAtelierState As EleveurAtelierState, productionConcret As ProductionConcret, listeCriteresCommun As List(Of CritereCommunEleveur)) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim codeEleveur As Integer = EleveurAtelierState.EleveurEnCours.Code_eleveur
            Dim codeProduction As Integer = productionConcret.Production.Code_production
            Dim codeRace As Integer = productionConcret.Race.Code_race
            Dim codeNiveau As Integer = productionConcret.Niveau.Code_niveau
            Dim codePhase As Integer = productionConcret.Phase.Code_phase
            Dim codeTypeRation As Integer = productionConcret.TypeRation.Code_type_ration
            ' Stored rows absent from the entered list are deleted, matched rows take the new value.
            For Each critere In ChargerListeCriteresEleveur(codeProduction, codeTypeRation, codeNiveau, codeRace, codeEleveur, codePhase)
                ' The inner loop does not stop at the first match, so when the entered list holds
                ' a code twice, the last entry's value is kept.
                Dim trouve As Boolean = False
                For Each critereSaisi In listeCriteresCommun
                    If critere.Code_critere = critereSaisi.Code_critere Then
                        ' A matched row takes the entered value even when it is Nothing, so the
                        ' row stays with an empty value and is not deleted.
                        critere.Valeur = critereSaisi.Valeur
                        ' This flag on the caller's object tells the insert loop below that the
                        ' entry already has a row; it is not reset here.
                        critereSaisi.IsDataBaseAdded = True
                        trouve = True
                    End If
                Next
                ' The delete is only queued; it reaches the database with the inserts at the
                ' single submit below.
                If Not trouve Then db.CritereProductionEleveur.DeleteOnSubmit(critere)
            Next
            For Each critereSaisi In listeCriteresCommun
                ' Example: stored rows 5 and 9, entered 5 = "12" and 7 with no value. Row 5 is
                ' updated to 12, row 9 is deleted, and 7 gets no row.
                If Not critereSaisi.IsDataBaseAdded AndAlso Not IsNothing(critereSaisi.Valeur) Then
                    ' Integer.Parse and Single.Parse throw on text that is not a number. The
                    ' exception is caught below, so nothing is submitted.
                    db.CritereProductionEleveur.InsertOnSubmit(New CritereProductionEleveur With {.Code_critere = Integer.Parse(critereSaisi.Code_critere), .Code_eleveur = codeEleveur,
                                                               .Code_production = codeProduction, .Code_race = codeRace, .Code_niveau = codeNiveau,
                                                               .Code_type_ration = codeTypeRation, .Code_phase = codePhase,
                                                               .Code_user = CODE_TECHNICIEN_BASE, .Code_region_user = CODE_REGION_BASE,
                                                               .Valeur = Single.Parse(critereSaisi.Valeur), .Statut = 1})
                End If
            Next
            ' The queued deletes, the value updates and the inserts are sent in one submit.
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
            ' False is returned only after an exception, so callers can tell a failed save from a
            ' successful one.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Nothing when no row matches or on any error, including several matching rows.
    ''' </summary>
    Shared Function ChargerValeurCritereEleveur(codeProduction As Integer, codeTypeRation As Integer, codeNiveau As Integer, codeRace As Integer, codeEleveur As Integer, codeCritere As Integer, codePhase As Integer) As Single?
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' Every row of the combination is loaded, then filtered in memory on the criterion
            ' code. SingleOrDefault throws when two rows match, and that error ends in the Catch.
            Dim critere = ChargerListeCriteresEleveur(codeProduction, codeTypeRation, codeNiveau, codeRace, codeEleveur, codePhase).Where(Function(c) c.Code_critere = codeCritere).SingleOrDefault()
            If IsNothing(critere) Then Return Nothing
            Return critere.Valeur
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Upserts each entered criterion with its own production, ration type, level, breed and phase;
    ''' an entry with no value is skipped. One submit for the whole list; a failure is only logged.
    ''' </summary>
    Shared Sub SauvegarderCritereTechniques(listeCriteresTechniques As List(Of TableauCriteresProduction), codeEleveur As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            For Each crit In listeCriteresTechniques
                If Not IsNothing(crit.Valeur) Then
                    Dim codeCritere As Integer = Integer.Parse(crit.Code_critere)
                    Dim valeur As Single = Single.Parse(crit.Valeur)
                    ' The existing row is looked up again for each entry, because entries may
                    ' differ in production, ration type, level, breed and phase.
                    Dim critereExistant = ChargerListeCriteresEleveur(crit.Code_production, crit.Code_type_ration, crit.Code_niveau, crit.Code_race, codeEleveur, crit.Code_phase) _
                                          .Where(Function(c) c.Code_critere = codeCritere).SingleOrDefault()
                    If IsNothing(critereExistant) Then
                        db.CritereProductionEleveur.InsertOnSubmit(New CritereProductionEleveur With {.Code_critere = codeCritere, .Code_eleveur = codeEleveur,
                                                                   .Code_production = crit.Code_production, .Code_race = crit.Code_race, .Code_niveau = crit.Code_niveau,
                                                                   .Code_type_ration = crit.Code_type_ration, .Code_phase = crit.Code_phase,
                                                                   .Code_user = CODE_TECHNICIEN_BASE, .Code_region_user = CODE_REGION_BASE,
                                                                   .Valeur = valeur, .Statut = 1})
                    Else
                        ' Only the loaded entity is changed here; the update reaches the database
                        ' at the submit after the loop.
                        critereExistant.Valeur = valeur
                    End If
                End If
            Next
            ' Submitting happens after the loop, so a parse error on any entry stops the whole
            ' list, and no entry is stored.
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

    ''' <summary>
    ''' Removes the farmer's rows, matched on the farmer's own user and region codes as the sibling
    ''' repositories do.
    ''' </summary>
    Shared Sub SupprimerCriteres(eleveur As Eleveur)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' Rows of every production, level, breed, ration type and phase for the farmer are
            ' removed.
            db.CritereProductionEleveur.DeleteAllOnSubmit(From el In db.CritereProductionEleveur Where el.Code_eleveur = eleveur.Code_eleveur And el.Code_user = eleveur.Code_user And el.Code_region_user = eleveur.Code_region_user)
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

End Class
