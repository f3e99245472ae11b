''' <summary>
''' Loads, saves and deletes the per-breeder criterion rows of db.CritereElevageProductionEleveur,
''' each keyed by production, level, race, criterion code and breeder, and mostly scoped to the
''' CODE_TECHNICIEN_BASE user and CODE_REGION_BASE region. Loading turns stored rows into
''' CritereCommunEleveur objects through GetCritereCommun. Saving compares an entered list with the
''' stored rows: it updates matches, deletes stored rows that have no entry and inserts entries that
''' have no row. Criterion code 4 also replaces the breeder's EffetEnvironnementEleveur row for the
''' production. Failures are logged, and the write methods call GestionBase.DiscardInsertsAndDeletes
''' so queued changes do not carry into later submits on db.
''' </summary>
Public Class CritereElevageProductionEleveurRepository
    Inherits CritereCommunProductionEleveurRepository

    ''' <summary>
    ''' The rows are filtered by the current breeder and by the production, level and race of
    ''' productionConcret; phase and ration type play no part. Each row is mapped in query order, so
    ''' the result has one common criterion per stored row.
    ''' </summary>
    Overrides Function ChargerListeCriteresCommunEleveur(eleveurAtelierState As EleveurAtelierState, productionConcret As ProductionConcret) As List(Of CritereCommunEleveur)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim listeCriteresElevage As List(Of CritereElevageProductionEleveur) = ChargerListeCriteresEleveur(productionConcret.Production.Code_production, productionConcret.Niveau.Code_niveau, productionConcret.Race.Code_race, eleveurAtelierState.EleveurEnCours.Code_eleveur)
            Dim listecritere_cc As New List(Of CritereCommunEleveur)
            For Each critereElevage As CritereElevageProductionEleveur In listeCriteresElevage
                listecritere_cc.Add(critereElevage.GetCritereCommun)
            Next
            Return listecritere_cc
        Catch ex As Exception
            ' Any failure is logged and yields an empty list.
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return New List(Of CritereCommunEleveur)
        End Try
    End Function

    ''' <summary>
    ''' Deletes the breeder's rows for every production, level and race in a single submit. It
    ''' matches on the breeder's own user and region codes, not on the base constants used by the
    ''' other methods.
    ''' </summary>
    Shared Sub SupprimerCriteres(eleveur As Eleveur)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            db.CritereElevageProductionEleveur.DeleteAllOnSubmit(From el In db.CritereElevageProductionEleveur Where el.Code_eleveur = eleveur.Code_eleveur And el.Code_user = eleveur.Code_user And el.Code_region_user = eleveur.Code_region_user)
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub
    ''' <summary>
    ''' Returns only rows stored under the base technician and region codes, which are the codes the
    ''' save methods write. The result is an empty list when nothing matches. The initial New List
    ''' is replaced by the query result.
    ''' </summary>
    Shared Function ChargerListeCriteresEleveur(codeProduction As Integer, codeNiveau As Integer, codeRace As Integer, codeEleveur As Integer) As List(Of CritereElevageProductionEleveur)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim listeCriteres As New List(Of CritereElevageProductionEleveur)
            listeCriteres = (From val In db.CritereElevageProductionEleveur Where val.Code_niveau = codeNiveau And val.Code_production = codeProduction And _
                                                                        val.Code_race = codeRace And val.Code_eleveur = codeEleveur And _
                                                                        val.Code_region_user = CODE_REGION_BASE And val.Code_user = CODE_TECHNICIEN_BASE).Select(Function(val) val).ToList()
            Return listeCriteres
        Catch ex As Exception
            ' Errors are passed on to the caller, which logs them.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns True once everything is committed, and False on any exception after logging and
    ''' discarding queued inserts and deletes. Phase and ration type are read here, but the rows do
    ''' not use them.
    ''' </summary>
    Friend Overrides Function SauvegarderListeCriteresCommunEleveur(EleveurAtelierState As EleveurAtelierState, productionConcret As ProductionConcret, listeCriteresCommun As List(Of CritereCommunEleveur)) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim codeEleveur As Integer = EleveurAtelierState.EleveurEnCours.Code_eleveur
            Dim codeProduction As Integer = productionConcret.Production.Code_production
            Dim codeRace As Integer = productionConcret.Race.Code_race
            Dim codeNiveau As Integer = productionConcret.Niveau.Code_niveau
            Dim codePhase As Integer = productionConcret.Phase.Code_phase
            Dim codeTypeRation As Integer = productionConcret.TypeRation.Code_type_ration
            ' First pass. Each stored row whose code matches an entered criterion takes that
            ' entry's value, and the entry is flagged IsDataBaseAdded. Stored rows with no match
            ' are queued for deletion. For example, stored codes {1,2} and entered codes {2,3}
            ' delete row 1, update row 2 and leave 3 for the insert pass. If a code is entered
            ' twice, the last value wins.
            Dim listeCriteresElevage As List(Of CritereElevageProductionEleveur) = ChargerListeCriteresEleveur(codeProduction, codeNiveau, codeRace, codeEleveur)
            For Each critereElevage In listeCriteresElevage
                Dim mAjouterCriteres As Boolean = False
                For Each critereSaisi In listeCriteresCommun
                    If critereElevage.Code_critere_elevage = critereSaisi.Code_critere Then
                        critereElevage.Valeur = critereSaisi.Valeur
                        critereSaisi.IsDataBaseAdded = True
                        mAjouterCriteres = True
                    End If
                Next
                If mAjouterCriteres = False Then
                    db.CritereElevageProductionEleveur.DeleteOnSubmit(critereElevage)
                End If
            Next
            ' Second pass. Only unflagged entries become new rows. Entries whose Valeur is Nothing
            ' are skipped, so clearing a value removes a stored row (first pass) but never creates
            ' one. Non-numeric code or value text makes Parse throw, so the method returns False.
            For Each critereSaisi In listeCriteresCommun
                If Not critereSaisi.IsDataBaseAdded Then
                    Dim codeCritere As Integer = Integer.Parse(critereSaisi.Code_critere)
                    If Not IsNothing(critereSaisi.Valeur) Then
                        Dim valeurCritere As Single = Single.Parse(critereSaisi.Valeur)
                        If Not IsNothing(valeurCritere) Then
                            Dim critereElevage As New CritereElevageProductionEleveur With {.Code_critere_elevage = codeCritere, .Code_eleveur = EleveurAtelierState.EleveurEnCours.Code_eleveur, _
                                                                                            .Code_production = codeProduction, .Code_race = codeRace, .Code_niveau = codeNiveau, _
                                                                                            .Code_user = CODE_TECHNICIEN_BASE, .Code_region_user = CODE_REGION_BASE, _
                                                                                            .Valeur = valeurCritere, .Statut = 1}
                            db.CritereElevageProductionEleveur.InsertOnSubmit(critereElevage)
                        End If
                    End If
                End If
                ' This applies to every entered criterion with code 4, whether it was matched,
                ' inserted or had no value. The environment row takes Batiment, Eau and Paille
                ' from the entry itself. The intermediate SubmitChanges also commits every update,
                ' delete and insert queued so far, so a later failure leaves those changes already
                ' written.
                If critereSaisi.Code_critere = 4 Then
                    db.EffetEnvironnementEleveur.DeleteAllOnSubmit(From cal In db.EffetEnvironnementEleveur _
                                    Where cal.Code_eleveur = EleveurAtelierState.EleveurEnCours.Code_eleveur And cal.Code_user = CODE_TECHNICIEN_BASE And _
                                    cal.Code_region_user = CODE_REGION_BASE And cal.Code_production = codeProduction)
                    db.SubmitChanges()
                    Dim effetEnvironnement As New EffetEnvironnementEleveur With {.Code_production = codeProduction, .Code_eleveur = EleveurAtelierState.EleveurEnCours.Code_eleveur, _
                                                                                  .Code_user = CODE_TECHNICIEN_BASE, .Code_region_user = CODE_REGION_BASE, _
                                                                                  .Batiment = critereSaisi.Batiment, .Eau = critereSaisi.Eau, .Paille = critereSaisi.Paille, .Statut = 1}
                    db.EffetEnvironnementEleveur.InsertOnSubmit(effetEnvironnement)
                    db.SubmitChanges()
                End If
            Next
            ' Commits whatever is still queued. When no code-4 entry was present, this is the only
            ' submit, so all of the reconciliation is written at once.
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Looks up a single value by its full key, including the criterion code. It returns Nothing
    ''' both when no row exists and when the lookup fails, so callers cannot tell the two cases
    ''' apart.
    ''' </summary>
    Shared Function ChargerValeurCritereEleveur(codeProduction As Integer, codeNiveau As Integer, codeRace As Integer, codeEleveur As Integer, codeCritere As Integer) As Single?
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' The new instance is only a placeholder; the query result replaces it.
            Dim critereElevage As New CritereElevageProductionEleveur
            ' SingleOrDefault throws when more than one row matches. The catch logs that and
            ' returns Nothing.
            critereElevage = (From val In db.CritereElevageProductionEleveur Where val.Code_niveau = codeNiveau And val.Code_production = codeProduction And _
                                                                        val.Code_race = codeRace And val.Code_eleveur = codeEleveur And _
                                                                        val.Code_region_user = CODE_REGION_BASE And val.Code_user = CODE_TECHNICIEN_BASE And _
                                                                        val.Code_critere_elevage = codeCritere).Select(Function(val) val).SingleOrDefault
            If IsNothing(critereElevage) Then
                Return Nothing
            Else
                Return critereElevage.Valeur
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Unlike SauvegarderListeCriteresCommunEleveur, this never deletes rows missing from the list
    ''' and does not report success. Each grid entry carries its own production, race and level, so
    ''' one call can touch several productions.
    ''' </summary>
    Shared Sub SauvegarderCritereElevage(listeCriteresElevage As List(Of TableauCriteresProduction), codeEleveur As Integer, ucSaisieEnvironnement As SaisieEnvironnement)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            For Each critereProduction In listeCriteresElevage
                Dim codeCritereElevage As Integer = Integer.Parse(critereProduction.Code_critere)
                ' An entry with no value is skipped completely, including the code-4 environment
                ' replacement below.
                If Not IsNothing(critereProduction.Valeur) Then
                    Dim valeurCritere As Single = Single.Parse(critereProduction.Valeur)
                    Dim codeProduction As Integer = critereProduction.Code_production
                    Dim codeRace As Integer = critereProduction.Code_race
                    Dim codeNiveau As Integer = critereProduction.Code_niveau
                    Dim listeCriteres = From crit In db.CritereElevageProductionEleveur _
                                        Where crit.Code_eleveur = codeEleveur And crit.Code_user = CODE_TECHNICIEN_BASE And _
                                        crit.Code_region_user = CODE_REGION_BASE And crit.Code_production = codeProduction And _
                                        crit.Code_race = codeRace And crit.Code_critere_elevage = codeCritereElevage And _
                                        crit.Code_niveau = codeNiveau _
                                        Select crit
                    ' Count and Single each run the query. Single throws when more than one row
                    ' matches, which sends control to the catch and discards queued inserts and
                    ' deletes.
                    If listeCriteres.Count > 0 Then
                        Dim critereElevage As CritereElevageProductionEleveur = listeCriteres.Single
                        If IsNothing(valeurCritere) Then
                            db.CritereElevageProductionEleveur.DeleteOnSubmit(critereElevage)
                        End If
                        ' The tracked row is changed in memory. The new value is written at the
                        ' next SubmitChanges, which may be the code-4 submit of a later entry.
                        If (critereElevage.Valeur <> valeurCritere) Or (IsNothing(critereElevage.Valeur) And Not IsNothing(valeurCritere)) Then
                            critereElevage.Valeur = valeurCritere
                        End If
                    Else
                        ' A new row gets Statut 1 and the base user and region codes, matching
                        ' what ChargerListeCriteresEleveur later filters on.
                        If Not IsNothing(valeurCritere) Then
                            Dim critereElevage = New CritereElevageProductionEleveur With {.Code_critere_elevage = codeCritereElevage, _
                                                                                           .Code_eleveur = codeEleveur, _
                                                                                           .Code_production = codeProduction, _
                                                                                           .Code_race = codeRace, _
                                                                                           .Code_niveau = codeNiveau, _
                                                                                           .Code_user = CODE_TECHNICIEN_BASE, _
                                                                                           .Code_region_user = CODE_REGION_BASE, _
                                                                                           .Valeur = valeurCritere, _
                                                                                           .Statut = 1}
                            db.CritereElevageProductionEleveur.InsertOnSubmit(critereElevage)
                        End If
                    End If
                    ' This is the same replacement as in the save above. The delete is submitted
                    ' before the insert, which also commits the changes for every earlier row.
                    If codeCritereElevage = 4 Then
                        ' The building, water and straw values come from the ucSaisieEnvironnement
                        ' control, not from the entry. Every code-4 entry therefore writes the
                        ' same environment values, once for each production it names.
                        db.EffetEnvironnementEleveur.DeleteAllOnSubmit(From cal In db.EffetEnvironnementEleveur _
                                        Where cal.Code_eleveur = codeEleveur And cal.Code_user = CODE_TECHNICIEN_BASE And _
                                        cal.Code_region_user = CODE_REGION_BASE And cal.Code_production = codeProduction)
                        db.SubmitChanges()
                        Dim effetEnvironnement As New EffetEnvironnementEleveur With {.Code_production = codeProduction, .Code_eleveur = codeEleveur, .Code_user = CODE_TECHNICIEN_BASE, .Code_region_user = CODE_REGION_BASE, _
                                                                                      .Batiment = ucSaisieEnvironnement.GetBatiment, .Eau = ucSaisieEnvironnement.GetEau, .Paille = ucSaisieEnvironnement.GetPaille, .Statut = 1}
                        db.EffetEnvironnementEleveur.InsertOnSubmit(effetEnvironnement)
                        db.SubmitChanges()
                    End If
                End If
            Next
            ' Final commit for rows queued after the last code-4 submit, or for all rows when no
            ' entry has code 4.
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

End Class
