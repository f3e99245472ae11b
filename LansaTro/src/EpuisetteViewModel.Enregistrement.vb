' Loads and saves an epuisette record and its child rows through the LINQ to SQL context db. Every
' query and every saved row is limited to CODE_TECHNICIEN_BASE and CODE_REGION_BASE.
' ChargerParametres copies stored parameter values onto the in-memory EpuisetteEnCours. For the
' bovine workshop it also loads the animal rows. AjouterEpuisette and ModifierEpuisette validate
' the record, copy it into EpuisetteSource and submit it. They then rewrite each child table by
' deleting its rows and inserting new ones. A failure at any step discards pending changes and
' returns False.
Imports Microsoft.Win32

Partial Public Class EpuisetteViewModel

    Public Sub ChargerParametres()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            ' Only stored rows for the current epuisette and the base technician and region are
            ' read.
            Dim listeParametres = (From par In db.ParametreEpuisette
                               Where par.Code_epuisette = EpuisetteEnCours.Code_epuisette _
                                        AndAlso par.Code_user = CODE_TECHNICIEN_BASE AndAlso par.Code_region_user = CODE_REGION_BASE
                               Select par).ToList

            For Each source In listeParametres
                ' SingleOrDefault expects each stored Code_parametre to appear at most once in
                ' ListeParametres. An exception here or on the next line ends the loop early, and
                ' earlier values stay applied.
                Dim parametre = (From par In EpuisetteEnCours.ListeParametres
                               Where par.Code_parametre = source.Code_parametre
                               Select par).SingleOrDefault
                parametre.Valeur = source.Valeur
            Next

            If EpuisetteEnCours.TypeEpuisettes.Code_atelier = Declarations.TypeAtelier.BOVIN Then
                ' The animal table is replaced by the stored rows, so any unsaved in-memory rows
                ' are dropped.
                EpuisetteEnCours.ListeTableauEpuisette = (From an In db.DonneeAnimalEpuisette
                                                             Where an.Code_epuisette = EpuisetteEnCours.Code_epuisette _
                                                             AndAlso an.Code_user = CODE_TECHNICIEN_BASE AndAlso an.Code_region_user = CODE_REGION_BASE _
                                                             Select an).ToList
                ' The six parameters are made read-only only when at least one animal row was
                ' loaded. An empty result leaves them editable.
                If Not IsNothing(EpuisetteEnCours.ListeTableauEpuisette) AndAlso EpuisetteEnCours.ListeTableauEpuisette.Count <> 0 Then

                    Dim ListeParametresBovin = (From source In EpuisetteEnCours.ListeParametres
                                                       Where {CodesParametres.PoidsEntree, CodesParametres.PoidsVifVente, CodesParametres.PoidsCarcasseObjectif, _
                                                                   CodesParametres.RendementCarcasse, CodesParametres.DureeDePresence, CodesParametres.GMQ}.Contains(source.Code_parametre)).ToList

                    For Each parbovin In ListeParametresBovin
                        parbovin.EstEnabled = False
                    Next
                End If


            End If
        Catch ex As Exception
            ' Errors are logged and not rethrown, so callers cannot tell a partial load from a
            ' full one.
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
        End Try
    End Sub

    Public Function AjouterEpuisette(ByVal ration As List(Of QuantiteProduitEpuisette)) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        ' If validation fails, nothing is written and the function returns False.
        If EpuisetteEnCours.Valider(EtatEcran.AJOUT) Then
            EpuisetteEnCours.SetCodeEpuisette()
            ' Statut is set to 1 on add and to 2 on modify.
            EpuisetteEnCours.Statut = 1
            ' The edited values are copied into EpuisetteSource, the entity that db writes.
            EpuisetteSource.CopyFrom(EpuisetteEnCours)

            db.Epuisette.InsertOnSubmit(EpuisetteSource)

            ' SauvegarderAliments, SauvegarderParametres and SauvegarderDonneesAnimal log and
            ' discard their own failures, then rethrow, so this catch also sees them and returns
            ' False.
            Try
                ' The header is submitted first. Each child save then stamps its rows with the
                ' header's Code_epuisette.
                db.SubmitChanges()
                SauvegarderAliments()
                SauvegarderParametres()
                SauvegarderDonneesAnimal()
                ' The ration and nutrients are saved only when a calculation exists and its
                ' Code_calcul is nonzero. For example, a calculation with code 0 skips both.
                If Not IsNothing(CalculEnCours) Then
                    If CalculEnCours.Code_calcul <> 0 Then
                        SauvegarderRation(ration)
                        SauvegarderNutriments()
                    End If
                End If

                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
                ' On add, the pending inserts and deletes are discarded.
                GestionBase.DiscardInsertsAndDeletes()
            End Try
        End If
        Return False
    End Function

    Public Function ModifierEpuisette(ByVal ration As List(Of QuantiteProduitEpuisette)) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        If EpuisetteEnCours.Valider(EtatEcran.MODIFICATION) Then
            EpuisetteEnCours.Statut = 2
            EpuisetteSource.CopyFrom(EpuisetteEnCours)

            Try
                db.SubmitChanges()
                SauvegarderAliments()
                SauvegarderParametres()
                SauvegarderDonneesAnimal()
                If Not IsNothing(CalculEnCours) AndAlso CalculEnCours.Code_calcul <> 0 Then
                    SauvegarderRation(ration)
                    SauvegarderNutriments()
                End If
                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
                ' On modify, the pending updates are discarded instead of inserts and deletes.
                GestionBase.DiscardUpdates()
            End Try
        End If
        Return False
    End Function

    Private Sub SauvegarderAliments()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            ' Delete-then-insert replaces the whole set of feed rows, so feeds removed in the view
            ' disappear from the database.
            db.AlimentEpuisette.DeleteAllOnSubmit(From al In db.AlimentEpuisette
                                                  Where al.Code_epuisette = EpuisetteEnCours.Code_epuisette _
                                                     AndAlso al.Code_user = CODE_TECHNICIEN_BASE AndAlso al.Code_region_user = CODE_REGION_BASE)
            ' The deletes are flushed before any insert, so the new rows replace the old set
            ' instead of mixing with it.
            db.SubmitChanges()
            ' Only Code_epuisette and Statut are stamped here. Each feed keeps the user and region
            ' codes it already carries.
            For Each element1 In EpuisetteEnCours.ListeAlimentsEpuisette
                element1.Code_epuisette = EpuisetteEnCours.Code_epuisette
                element1.Statut = 1
                db.AlimentEpuisette.InsertOnSubmit(element1)
            Next

            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
            Throw
        End Try
    End Sub

    Private Sub SauvegarderParametres()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            db.ParametreEpuisette.DeleteAllOnSubmit(From pe In db.ParametreEpuisette
                                                   Where pe.Code_epuisette = EpuisetteEnCours.Code_epuisette _
                                                      AndAlso pe.Code_user = CODE_TECHNICIEN_BASE AndAlso pe.Code_region_user = CODE_REGION_BASE)
            db.SubmitChanges()
            For Each element1 In EpuisetteEnCours.ListeParametres
                ' A parameter whose Valeur is Nothing is skipped. Because its old row was just
                ' deleted, clearing a value removes it from the database.
                If Not IsNothing(element1.Valeur) Then
                    element1.Code_epuisette = EpuisetteEnCours.Code_epuisette
                    element1.Code_user = CODE_TECHNICIEN_BASE
                    element1.Code_region_user = CODE_REGION_BASE
                    element1.Statut = 1
                    ' A fresh ParametreEpuisette is inserted rather than the list item itself. The
                    ' bound view item therefore never becomes a db entity.
                    Dim par = New ParametreEpuisette
                    par.CopyFrom(element1)
                    db.ParametreEpuisette.InsertOnSubmit(par)
                    ' Each parameter is submitted on its own. A failure partway leaves the earlier
                    ' ones already written.
                    db.SubmitChanges()
                End If
            Next
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
            Throw
        End Try
    End Sub

    Private Sub SauvegarderDonneesAnimal()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            db.DonneeAnimalEpuisette.DeleteAllOnSubmit(From pe In db.DonneeAnimalEpuisette
                                                  Where pe.Code_epuisette = EpuisetteEnCours.Code_epuisette _
                                                     AndAlso pe.Code_user = CODE_TECHNICIEN_BASE AndAlso pe.Code_region_user = CODE_REGION_BASE)
            db.SubmitChanges()
            ' When ListeTableauEpuisette is Nothing, the deletes still run, so all stored animal
            ' rows are removed and none are written back.
            If Not IsNothing(EpuisetteEnCours.ListeTableauEpuisette) Then
                For Each element1 In EpuisetteEnCours.ListeTableauEpuisette
                    element1.Code_epuisette = EpuisetteEnCours.Code_epuisette
                    element1.Code_user = CODE_TECHNICIEN_BASE
                    element1.Code_region_user = CODE_REGION_BASE
                    element1.Statut = 1
                    db.DonneeAnimalEpuisette.InsertOnSubmit(element1)
                Next

                ' A single submit writes all animal rows. An empty list makes this submit a no-op.
                db.SubmitChanges()
            End If

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
            Throw
        End Try
    End Sub


End Class
