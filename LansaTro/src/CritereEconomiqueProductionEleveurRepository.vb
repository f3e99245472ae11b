' Reads and writes per-breeder economic criterion values in db.CritereEconomiqueProductionEleveur.
' Every read and write uses the base technician and base region constants together with the
' production, level, breed and breeder codes. Loading goes through RequeteCriteresEleveur, and the
' override converts each row into a common criterion for the base repository. The list save
' reconciles stored rows with the caller's list and commits everything with one SubmitChanges.
' When a save fails, the error is logged and GestionBase.DiscardInsertsAndDeletes is called.
Imports System.Data.Linq

Public Class CritereEconomiqueProductionEleveurRepository
    Inherits CritereCommunProductionEleveurRepository

    ''' <summary>
    ''' Takes the codes from productionConcret and the current breeder, then maps each entity
    ''' through GetCritereCommun. Any exception is logged and returns an empty list, so callers see
    ''' the same result for "no criteria" and for a failure.
    ''' </summary>
    Public Overrides Function ChargerListeCriteresCommunEleveur(ByVal eleveurAtelierState As EleveurAtelierState, ByVal productionConcret As ProductionConcret) As List(Of CritereCommunEleveur)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim listeCritereEconomique = CritereEconomiqueProductionEleveurRepository.ChargerListeCriteresEleveur(productionConcret.Production.Code_production, productionConcret.Niveau.Code_niveau,
                                             productionConcret.Race.Code_race, eleveurAtelierState.EleveurEnCours.Code_eleveur)
            Dim listeCritereEconomiqueCommun = New List(Of CritereCommunEleveur)()
            For Each crit In listeCritereEconomique
                listeCritereEconomiqueCommun.Add(crit.GetCritereCommun())
            Next
            Return listeCritereEconomiqueCommun
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return New List(Of CritereCommunEleveur)()
        End Try
    End Function

    ''' <summary>
    ''' Wraps the query so an exception is logged and turned into an empty list instead of
    ''' propagating. The list created at declaration is always replaced, either by the query result
    ''' or in the catch.
    ''' </summary>
    Public Shared Function ChargerListeCriteresEleveur(codeProduction As Integer, codeNiveau As Integer, codeRace As Integer, codeEleveur As Integer) As List(Of CritereEconomiqueProductionEleveur)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim listeCriteres As New List(Of CritereEconomiqueProductionEleveur)
        Try
            listeCriteres = RequeteCriteresEleveur(codeProduction, codeNiveau, codeRace, codeEleveur)
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            listeCriteres = New List(Of CritereEconomiqueProductionEleveur)
        End Try
        Return listeCriteres

    End Function

    ''' <summary>
    ''' All six conditions must hold. ToList runs the query immediately, and the returned entities
    ''' are tracked by db, so later changes to them are written by the next SubmitChanges.
    ''' </summary>
    Private Shared Function RequeteCriteresEleveur(codeProduction As Integer, codeNiveau As Integer, codeRace As Integer, codeEleveur As Integer) As List(Of CritereEconomiqueProductionEleveur)
        Return (From val In db.CritereEconomiqueProductionEleveur
                Where val.Code_niveau = codeNiveau And val.Code_production = codeProduction And val.Code_race = codeRace _
                And val.Code_eleveur = codeEleveur And _
                val.Code_region_user = CODE_REGION_BASE And val.Code_user = CODE_TECHNICIEN_BASE
                Select val).ToList
    End Function

    Friend Overrides Function SauvegarderListeCriteresCommunEleveur(EleveurAtelierState As EleveurAtelierState, productionConcret As ProductionConcret, ByVal listeCriteresCommun As List(Of CritereCommunEleveur)) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim codeEleveur As Integer = EleveurAtelierState.EleveurEnCours.Code_eleveur
            Dim codeProduction As Integer = productionConcret.Production.Code_production
            Dim codeRace As Integer = productionConcret.Race.Code_race
            Dim codeNiveau As Integer = productionConcret.Niveau.Code_niveau
            Dim codePhase As Integer = productionConcret.Phase.Code_phase
            Dim codeTypeRation As Integer = productionConcret.TypeRation.Code_type_ration

            Dim listeCritereEconomiquesEleveur = CritereEconomiqueProductionEleveurRepository.RequeteCriteresEleveur(codeProduction, codeNiveau,
                                             codeRace, codeEleveur)

            ' Each stored row is compared with every caller entry. A match takes the caller's
            ' value and flags that entry IsDataBaseAdded so the insert pass skips it. A row with
            ' no match is queued for deletion. Example: stored codes 3 and 5 with caller codes 3
            ' and 7 gives 3 updated, 5 deleted and 7 inserted.
            For Each critere In listeCritereEconomiquesEleveur
                Dim trouve As Boolean = False
                For Each crit In listeCriteresCommun
                    If critere.Code_critere_economique = crit.Code_critere Then
                        ' The conversion to Single throws if Valeur is not convertible, and the
                        ' catch then makes the method return False.
                        critere.Valeur = CType(crit.Valeur, Single)
                        crit.IsDataBaseAdded = True
                        trouve = True
                    End If
                Next
                If trouve.Equals(False) Then
                    db.CritereEconomiqueProductionEleveur.DeleteOnSubmit(critere)
                End If
            Next
            ' The second pass inserts only the entries that no stored row matched. Integer.Parse
            ' or Single.Parse on non-numeric text throws and aborts the whole save. Entries whose
            ' Valeur is Nothing are skipped.
            For Each crit In listeCriteresCommun
                If Not crit.IsDataBaseAdded Then
                    Dim codeCritere As Integer = Integer.Parse(crit.Code_critere)
                    If Not IsNothing(crit.Valeur) Then
                        Dim valeurCritere As Single = Single.Parse(crit.Valeur)
                        If Not IsNothing(valeurCritere) Then
                            ' New rows get Statut 1 and the base technician and region codes, so
                            ' they satisfy the RequeteCriteresEleveur filter on the next load.
                            Dim critereEleveur As New CritereEconomiqueProductionEleveur With {.Code_critere_economique = codeCritere,
                                                                  .Code_eleveur = EleveurAtelierState.EleveurEnCours.Code_eleveur,
                                                                  .Code_production = codeProduction, .Code_race = codeRace,
                                                                  .Code_niveau = codeNiveau,
                                                                  .Code_user = CODE_TECHNICIEN_BASE, .Code_region_user = CODE_REGION_BASE,
                                                                  .Valeur = valeurCritere, .Statut = 1}
                            db.CritereEconomiqueProductionEleveur.InsertOnSubmit(critereEleveur)
                        End If
                    End If
                End If
            Next

            ' Updates, deletions and insertions are committed together, and True is returned only
            ' after the submit succeeds.
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the single matching value, or Nothing when no row matches. SingleOrDefault throws if
    ''' several rows match, and the catch turns that, like any other error, into Nothing without
    ''' logging.
    ''' </summary>
    Public Shared Function ChargerValeurCritereEleveur(codeProduction As Integer, codeNiveau As Integer, codeRace As Integer,
                                                       codeEleveur As Integer, codeCritere As Integer) As Single?
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' This new instance is immediately replaced by the query result.
            Dim crit = New CritereEconomiqueProductionEleveur()
            crit = (From val In db.CritereEconomiqueProductionEleveur
                          Where val.Code_niveau = codeNiveau And
                           val.Code_production = codeProduction And
                           val.Code_race = codeRace And val.Code_eleveur = codeEleveur And
                           val.Code_region_user = CODE_REGION_BASE And val.Code_user = CODE_TECHNICIEN_BASE And val.Code_critere_economique = codeCritere
                           Select val).SingleOrDefault()
            If IsNothing(crit) Then
                Return Nothing
            End If
            Return crit.Valeur
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Each entry carries its own production, race and level codes, so one call can cover several
    ''' productions for the same breeder. Rows for criteria that are not in the list are left
    ''' untouched.
    ''' </summary>
    Public Shared Sub SauvegarderCritereEconomiques(listeCriteresEconomiques As List(Of TableauCriteresProduction), codeEleveur As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Try
                For Each crit In listeCriteresEconomiques
                Dim codeCritere As Integer = Integer.Parse(crit.Code_critere)
                If Not IsNothing(crit.Valeur) Then
                    Dim valeur As Single
                    valeur = Single.Parse(crit.Valeur)
                    ' The query is deferred, so Count and then Single each run it against the
                    ' database. Single throws if more than one row matches.
                    Dim resultQueryEleveur = (From critereEleveur In db.CritereEconomiqueProductionEleveur
                   Where critereEleveur.Code_eleveur = codeEleveur And
                    critereEleveur.Code_user = CODE_TECHNICIEN_BASE And critereEleveur.Code_region_user = CODE_REGION_BASE And
                    critereEleveur.Code_production = crit.Code_production And critereEleveur.Code_race = crit.Code_race And
                    critereEleveur.Code_critere_economique = codeCritere And
                     critereEleveur.Code_niveau = crit.Code_niveau
                   Select critereEleveur)
                    If resultQueryEleveur.Count > 0 Then
                        Dim critereExistant As CritereEconomiqueProductionEleveur = resultQueryEleveur.Single()
                        If IsNothing(valeur) Then
                            db.CritereEconomiqueProductionEleveur.DeleteOnSubmit(critereExistant)
                        End If
                        ' The existing row is changed in place as a tracked entity and is written
                        ' by the final SubmitChanges.
                        If critereExistant.Valeur <> valeur Or IsNothing(critereExistant.Valeur) And Not IsNothing(valeur) Then
                            critereExistant.Valeur = valeur
                        End If
                    Else
                        ' With no stored row, a new one is queued with Statut 1 and the base user
                        ' and region codes.
                        If Not IsNothing(valeur) Then
                            Dim critereEleveur As New CritereEconomiqueProductionEleveur With {.Code_critere_economique = codeCritere,
                                                         .Code_eleveur = codeEleveur, .Code_production = crit.Code_production, .Code_race = crit.Code_race,
                                                         .Code_niveau = crit.Code_niveau, .Code_user = CODE_TECHNICIEN_BASE, .Code_region_user = CODE_REGION_BASE,
                                                         .Valeur = valeur, .Statut = 1}
                            db.CritereEconomiqueProductionEleveur.InsertOnSubmit(critereEleveur)
                        End If
                    End If
                End If
            Next
                ' One submit covers all entries. If any exception occurs, including a parse
                ' failure on one entry, pending inserts and deletes are discarded and the caller
                ' learns of it only through the log.
                db.SubmitChanges()
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                GestionBase.DiscardInsertsAndDeletes()
            End Try


    End Sub
    ''' <summary>
    ''' Deletes every criterion row of the breeder across all productions, races and levels. It
    ''' matches on the breeder's own user and region codes instead of the base constants used
    ''' elsewhere. Rows saved by the other methods are therefore removed only when those codes equal
    ''' CODE_TECHNICIEN_BASE and CODE_REGION_BASE.
    ''' </summary>
    Public Shared Sub SupprimerCriteres(eleveur As Eleveur)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            db.CritereEconomiqueProductionEleveur.DeleteAllOnSubmit((From el In db.CritereEconomiqueProductionEleveur Where el.Code_eleveur = eleveur.Code_eleveur And
                el.Code_user = eleveur.Code_user And el.Code_region_user = eleveur.Code_region_user))
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()

        End Try
    End Sub

End Class
