' Propagates updated national and regional products onto the products linked to them, reporting
' progress through a BackgroundWorker and recording changes in a MajLogger that the user may open
' afterwards. LancerMajProduit is the entry point. It first pushes national changes to regional
' products, then pushes national and regional changes to the éleveur products of the base
' technician and region, and finally checks national products that come from world products. Each
' phase reads a module-level list of changed products, hands each match to the TransfertDirector
' builder or to TransfertProduitModule depending on NOUVEAU_TRANSFERT, then clears that list.
' After the transfers, clean-up passes use SQL to unlink any local product whose source no longer
' exists.
Imports System.ComponentModel
Public Class MajProduitsAtomatique
    ''' <summary>
    ''' Receives every progress report, so it must have WorkerReportsProgress enabled; otherwise
    ''' ReportProgress throws.
    ''' </summary>
    Private _worker As BackgroundWorker
    ''' <summary>
    ''' Running counter shared by all phases, so it keeps rising across the three lists instead of
    ''' restarting at zero. It counts handled items and is not a percentage.
    ''' </summary>
    Private _progress As Int32 = 0
    ''' <summary>
    ''' Created in LancerMajProduit only when at least one list has items. The transfer helpers pass
    ''' it on to the builder or log into it, so they rely on it being set by then.
    ''' </summary>
    Private _logger As MajLogger

    Public Sub New(worker As BackgroundWorker)
        _worker = worker
    End Sub

    ''' <summary>
    ''' Reports the current count and then increments it, so the first item of a run is reported as
    ''' 0 and the Nth as N-1. nom travels as UserState and is empty for null list entries.
    ''' </summary>
    Private Sub UpdateProgress(Optional nom As String = "")
        _worker.ReportProgress(_progress, nom)
        _progress += 1
    End Sub

    Public Sub LancerMajProduit()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        '' Lancement des maj automatique et logguage
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        ' When all three lists are Nothing or empty, the whole block, logger included, is skipped;
        ' MajProduitsMondiaux still runs below.
        If ((Not IsNothing(ListeProduitsRegionauxAModifier) AndAlso ListeProduitsRegionauxAModifier.Count > 0) Or (Not IsNothing(ListeProduitsNationauxAModifier) AndAlso ListeProduitsNationauxAModifier.Count > 0) Or (Not IsNothing(ListeProduitsNationauxVersRegonauxAModifier) AndAlso ListeProduitsNationauxVersRegonauxAModifier.Count > 0)) Then
            _logger = New MajLogger()
            System.Threading.Thread.Sleep(1000)
            ' National-to-regional changes run first and get their own report. If the user answers
            ' No, the log is only closed.
            If MajProduitsNationauxVersRegionaux() Then
                ''Affiche le rapport seulement si des modifications ont été faites.
                If FunctionsApplication.MsgBox(
                    TraitementChaines.Traduire("Des modifications ont été faites dans vos produits clients suite à une mise à jour de données, voulez-vous les visualiser ?", False), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    _logger.ShowLog()
                Else
                    _logger.CloseLog()
                End If
                ' Replacing the logger starts a fresh log, so the éleveur report below does not
                ' repeat the regional entries already offered.
                _logger = Nothing
                _logger = New MajLogger
            End If
            ' Or, unlike OrElse, evaluates both calls, so the regional update runs even when the
            ' national one already returned True. The report is offered if either one made a
            ' change.
            If MajProduitsNationaux() Or MajProduitsRegionaux() Then
                ''Affiche le rapport seulement si des modifications ont été faites.
                If FunctionsApplication.MsgBox(
                    TraitementChaines.Traduire("Des modifications ont été faites dans vos produits éleveurs suite à une mise à jour de données, voulez-vous les visualiser ?", False), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    _logger.ShowLog()
                Else
                    _logger.CloseLog()
                End If
            End If
            _logger.CloseLog()
            _logger = Nothing
        End If
        ' Runs even when no list had items; its own flag turns it into a no-op if
        ' MajProduitsRegionaux already ran it.
        MajProduitsMondiaux()
        GestionBase.OpenBaseCaltalin(False)
    End Sub

    ''' <summary>
    ''' Pushes each changed national product onto the regional products copied from it, without
    ''' updating prices. Only a region manager (EST_RESPONSABLE_REGION) does this, after
    ''' GestionBase.CreerBackupMaj. Returns True once any transfer was launched.
    ''' </summary>
    Private Function MajProduitsNationauxVersRegionaux() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Dim changementEffectue As Boolean = False
        ' Loaded once before the loop, so every national product is matched against this same
        ' snapshot instead of a fresh query.
        Dim listeAllProduitRegional As List(Of ProduitRegional) = ProduitRegionalRepository.GetListeProduitsRegionaux
        If Not IsNothing(ListeProduitsNationauxVersRegonauxAModifier) Then
            If EST_RESPONSABLE_REGION Then
                ' One backup per call, taken before the first transfer and only on the manager
                ' path.
                GestionBase.CreerBackupMaj()
                For Each itemProdNat In ListeProduitsNationauxVersRegonauxAModifier
                    If Not IsNothing(itemProdNat) Then
                        ' Example: a national product with code 12 and country 5 selects each
                        ' regional product with Origine "N", Code_produit_orig 12 and
                        ' Code_entite_orig 5. An empty result means no transfer, but still one
                        ' progress step.
                        Dim listeRegionalsAModifier As List(Of ProduitRegional) = RenvoieListeProduitsNationauxAModifier(listeAllProduitRegional, itemProdNat.Code_produit_national, itemProdNat.Code_pays)
                        If listeRegionalsAModifier.Count > 0 Then
                            For Each itemProduit In listeRegionalsAModifier
                                TransfertDirector _
                                    .InitBuilder(itemProdNat, Location.REGIONAL, _logger) _
                                    .SetDestination(itemProduit) _
                                    .SetMajAutomatique(True) _
                                    .SetMajPrix(False) _
                                    .LancerTransfert()
                                changementEffectue = True
                            Next
                        End If
                        ' Every list entry, null ones included, counts as one progress step, so
                        ' the counter advances by the list length.
                        UpdateProgress(itemProdNat.Nom)
                    Else
                        UpdateProgress()
                    End If
                Next
            End If
        End If
        ' Cleared even when the user is not a region manager, so the pending changes are dropped
        ' and not kept for a later run.
        ListeProduitsNationauxVersRegonauxAModifier = Nothing
        GestionBase.OpenBaseCaltalin(False)
        Return changementEffectue
    End Function

    ''' <summary>
    ''' Applies each changed national product to the base technician's éleveur products linked to
    ''' it, without price, then unlinks products whose national source was deleted. The return value
    ''' reflects only the transfer loop; the clean-up does not change it.
    ''' </summary>
    Private Function MajProduitsNationaux() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Dim changementEffectue As Boolean = False
        ' Products with Statut 3 are left out here and again in
        ' RenvoieListeProduitsNationauxAModifier, so they are never updated.
        Dim listeAllProduitEleveur As List(Of Produit) = (From source In db.Produit Where source.Code_user = CODE_TECHNICIEN_BASE And source.Statut <> 3
        ).ToList
        If Not IsNothing(ListeProduitsNationauxAModifier) Then
            Dim regionDeBase As Region = RegionModel.GetElementByCode(CODE_REGION_BASE)
            For Each itemProdNatModifie In ListeProduitsNationauxAModifier
                If Not IsNothing(itemProdNatModifie) Then
                    Dim listeProduitsAMettreAJourNat As List(Of Produit) = RenvoieListeProduitsNationauxAModifier(listeAllProduitEleveur, itemProdNatModifie.Code_produit_national, itemProdNatModifie.Code_pays)
                    If listeProduitsAMettreAJourNat.Count > 0 Then
                        For Each itemProduit In listeProduitsAMettreAJourNat
                            TransfertDirector.
                                InitBuilder(itemProdNatModifie, Location.ELEVEUR, _logger).
                                SetDestination(itemProduit).
                                SetMajAutomatique(True).
                                SetMajPrix(False).
                                LancerTransfert()
                            changementEffectue = True
                        Next
                    End If
                    UpdateProgress(itemProdNatModifie.Nom)
                Else
                    UpdateProgress()
                End If
            Next
            ' Clean-up that runs only when the list was not Nothing. An exception in either loop
            ' is logged and ends the clean-up, leaving the remaining products untouched.
            Try
                Dim listeAllProduitNationaux As List(Of ProduitNational) = (From source In db.ProduitNational).ToList
                ' Scans every product with Origine "N", not just the base technician's, so all
                ' users' copies are checked.
                Dim listeAllProduitNationauxOrig As List(Of Produit) = (From source In db.Produit Where source.Origine = "N").ToList
                For Each produit As Produit In listeAllProduitNationauxOrig
                    If Not IsNothing(produit.Code_produit_orig) Then
                        Dim codeProdOrig = produit.Code_produit_orig
                        Dim codeEntiteOrig = produit.Code_entite_orig
                        ' SingleOrDefault gives Nothing when no national product has this code and
                        ' country, and throws when several do, which sends control to the Catch
                        ' below.
                        Dim item As ProduitNational = listeAllProduitNationaux.Where(Function(source) source.Code_produit_national = codeProdOrig And source.Code_pays = codeEntiteOrig).SingleOrDefault
                        ' The orphan becomes origin 'T' with statut 2, loses its link and its
                        ' Regional flag, and its nutrient rows get Gere_par 'T' as well.
                        If IsNothing(item) Then
                            'Cas ou le produit d'origine nationale a été supprimé ,  on transfère le statut du produit "client" en touche
                            myBaseConnector.LanceRequete("Update Nutriment_produit set Gere_par = 'T', statut = 2 where Code_produit = " & produit.Code_produit _
                                              & " and Code_user = " & produit.Code_user _
                                              & " and Code_region_user = " & produit.Code_region_user)
                            Dim request As String = "Update Produit set Origine = 'T', Code_produit_orig = null, Code_entite_orig = null, Regional = 0, statut = 2 where Code_produit = " & produit.Code_produit
                            request &= " and Code_user = " & produit.Code_user & " and Code_region_user = " & produit.Code_region_user
                            myBaseConnector.LanceRequete(request)
                        End If
                    End If
                Next
                ' The updates above went through myBaseConnector as raw SQL; SubmitChanges flushes
                ' only the changes tracked by the db context.
                db.SubmitChanges()

                ' Same check for regional products copied from a national product, matched on code
                ' and country. Here both the product and its nutrient rows get status À_valider.
                Dim listeAllProduitRegionauxOrig As List(Of ProduitRegional) = ProduitRegionalRepository.GetElementByOrigine("N")
                For Each item As ProduitRegional In listeAllProduitRegionauxOrig
                    If Not IsNothing(item.Code_produit_orig) Then
                        Dim codeProdOrig = item.Code_produit_orig
                        Dim codeEntiteOrig = item.Code_entite_orig
                        Dim prodNatOrig As ProduitNational = listeAllProduitNationaux.Where(Function(source) source.Code_produit_national = codeProdOrig _
                                                                                                And source.Code_pays = codeEntiteOrig).SingleOrDefault
                        If IsNothing(prodNatOrig) Then
                            'Cas ou le produit d'origine nationale a été supprimé ,  le produit régional repasse en gestion régionale
                            myBaseConnector.LanceRequete("Update Nutriment_produit_regional set Gere_par = 'R', statut = " & CType(EtatProduit.À_valider, Byte) & " where Code_produit_regional= " & item.Code_produit_regional _
                                                        & " and Code_region = " & item.Code_region)
                            Dim request As String = "Update Produit_regional set Origine = 'R', Code_produit_orig = null, Code_entite_orig = null, statut = " & CType(EtatProduit.À_valider, Byte) & " where Code_produit_regional = " & item.Code_produit_regional
                            request &= " and Code_region = " & item.Code_region
                            myBaseConnector.LanceRequete(request)
                        End If
                    End If
                Next
                db.SubmitChanges()
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
        End If

        ' Cleared whether or not the clean-up succeeded.
        ListeProduitsNationauxAModifier = Nothing
        GestionBase.OpenBaseCaltalin(False)
        Return changementEffectue
    End Function

    ''' <summary>
    ''' Selects the Produit copies of one national product: Origine "N", Code_produit_orig equal to
    ''' the national code, Code_entite_orig equal to the country, and Statut other than 3. The
    ''' filter runs in memory on the preloaded list.
    ''' </summary>
    Private Function RenvoieListeProduitsNationauxAModifier(listeAllProduits As List(Of Produit), codeProduitNational As Integer, codePays As Integer) As List(Of Produit)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Dim listeSelectProduits = (From prod In listeAllProduits
        Where prod.Code_produit_orig = codeProduitNational And prod.Origine = "N" And prod.Code_entite_orig = codePays And prod.Statut <> 3).ToList()
        Return listeSelectProduits
    End Function

    ''' <summary>
    ''' Regional overload with the same origin, code and country match but no status filter, so
    ''' regional products of any status are selected.
    ''' </summary>
    Private Function RenvoieListeProduitsNationauxAModifier(listeAllProduits As List(Of ProduitRegional), codeProduitNational As Integer, codePays As Integer) As List(Of ProduitRegional)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Dim listeSelectProduits = (From prod In listeAllProduits
                                   Where prod.Code_produit_orig = codeProduitNational And prod.Origine = "N" And prod.Code_entite_orig = codePays).ToList()
        Return listeSelectProduits
    End Function

    ''' <summary>
    ''' Applies each changed regional product to the éleveur products of the base technician in the
    ''' base region, then runs the link clean-ups, the Patch34 confirmation and the world-product
    ''' check. changementEffectue turns True for any non-null entry, whether or not a transfer
    ''' happened.
    ''' </summary>
    Private Function MajProduitsRegionaux() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        ' Snapshot taken once; products inserted by TransferefProduitParNom during the loop are
        ' not added to it.
        Dim listeAllProduitEleveurOfRegion As List(Of Produit) = (From source In db.Produit Where source.Code_user = CODE_TECHNICIEN_BASE And source.Code_region_user = CODE_REGION_BASE
                                                    ).ToList
        Dim changementEffectue As Boolean = False
        If Not IsNothing(ListeProduitsRegionauxAModifier) Then

            For Each itemProdRegional In ListeProduitsRegionauxAModifier
                If Not IsNothing(itemProdRegional) Then
                    GestionApplication.EcritLog(itemProdRegional.Nom)
                    changementEffectue = True
                    Dim codeTechnicien = CODE_TECHNICIEN_BASE
                    Dim codeProduitRegional As Integer = (itemProdRegional.Code_produit_regional)
                    Dim codeRegionRegional As Integer = (itemProdRegional.Code_region)
                    GestionApplication.EcritLog(itemProdRegional.Nom)
                    Dim listeProduitsAMettreAJourRegio As List(Of Produit)
                    ' The code match comes first, against products already flagged Regional.
                    ' TransferefProduitParNom runs only when that finds nothing; it links
                    ' same-named products or creates a new one.
                    If Not TransfererProduitRegionalParCode(listeAllProduitEleveurOfRegion, itemProdRegional) Then
                        TransferefProduitParNom(listeAllProduitEleveurOfRegion, itemProdRegional)
                    End If
                    ' Non-regional products linked by code and region then get the optional
                    ' nutrient overwrite and a transfer without price. Example: regional code 40
                    ' in region 3 picks products with Regional False, Code_produit_orig 40 and
                    ' Code_entite_orig 3.
                    listeProduitsAMettreAJourRegio = (From prod In listeAllProduitEleveurOfRegion
                                        Where prod.Regional = False And prod.Code_produit_orig = codeProduitRegional And prod.Code_entite_orig = codeRegionRegional).ToList()
                    If listeProduitsAMettreAJourRegio.Count > 0 Then
                        EcraserNutrimentsProduits(listeProduitsAMettreAJourRegio)
                        TransfererProduitsNonRegionaux(listeProduitsAMettreAJourRegio, itemProdRegional)
                    End If
                    UpdateProgress(itemProdRegional.Nom)
                Else
                    UpdateProgress()

                End If
            Next
            ' Reset after the loop, so the forced nutrient overwrite applies only during this one
            ' pass.
            ECRASER_PRODUITS = False

            Try
                Dim listeAllProduitRegionaux As List(Of ProduitRegional) = ProduitRegionalRepository.GetListeAllProduitsRegionaux
                ' Products with Origine "R" are matched on code and region. An orphan becomes
                ' origin 'T' with statut 2 and its nutrients are marked 'T'; unlike the national
                ' case, the Regional flag is left as is.
                Dim listeAllProduitRegionauxOrig As List(Of Produit) = (From source In db.Produit Where source.Origine = "R").ToList
                For Each produit As Produit In listeAllProduitRegionauxOrig
                    If produit.Origine = "R" Then
                        If Not IsNothing(produit.Code_produit_orig) Then
                            Dim codeProdReg = produit.Code_produit_orig
                            Dim codeEntiteReg = produit.Code_entite_orig
                            Dim item As ProduitRegional = listeAllProduitRegionaux.Where(Function(source) source.Code_produit_regional = codeProdReg _
                                                                                            And source.Code_region = codeEntiteReg).SingleOrDefault
                            If IsNothing(item) Then
                                'Si le produit régional a changé d'entite mais ne pointe plus sur le meme produit régional que le prod,cela veut dire que le produit d'origine a été supprimé , on transforme donc le produit client en touche et on confirme modif dans la base régional
                                myBaseConnector.LanceRequete("Update Nutriment_produit set Gere_par = 'T', statut = 2 where Code_produit = " & produit.Code_produit _
                                                      & " and Code_user = " & produit.Code_user _
                                                      & " and Code_region_user = " & produit.Code_region_user)
                                Dim request As String = "Update Produit set Origine = 'T', Code_produit_orig = null, Code_entite_orig = null, statut = 2 where Code_produit = " & produit.Code_produit
                                request &= " and Code_user = " & produit.Code_user & " and Code_region_user = " & produit.Code_region_user
                                myBaseConnector.LanceRequete(request)
                            End If
                        End If
                    End If
                Next
                GestionBase.OpenBaseCaltalin(False)
                ' Products still flagged Regional with Origine "R", not obsolete and with Statut
                ' other than 3 have the flag cleared and saved, and are then passed to
                ' ProduitViewModel.SupprimerProduit.
                Dim produitsEleveursCaches As List(Of Produit) = (From source In db.Produit Where source.Regional = True And source.Origine = "R" And source.Obsolete = False And source.Statut <> 3).ToList
                Dim produitVM As New ProduitViewModel
                For Each produitCache As Produit In produitsEleveursCaches
                    produitCache.Regional = False
                Next
                db.SubmitChanges()

                produitVM.SupprimerProduit(produitsEleveursCaches)
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            ListeProduitsRegionauxAModifier = Nothing


            ' Patch34 is recorded as applied the first time a run reaches this point with a
            ' regional list.
            Dim patch34 As New Patch34
            If (Not patch34.IsPatchApplique()) Then
                patch34.ConfirmeApplicationPatch()
            End If
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
            Try
                Dim listeAllProduitRegionaux As List(Of ProduitRegional) = ProduitRegionalRepository.GetListeAllProduitsRegionaux
                ' A national product with Origine "R" whose regional source is gone returns to
                ' national management: origin 'N', status À_valider, and nutrients Gere_par 'N'.
                ' The lookup matches on the regional code only, so a code present in two regions
                ' makes SingleOrDefault throw and ends this loop in the Catch.
                Dim listeAllProduitNatOrig As List(Of ProduitNational) = (From source In db.ProduitNational Where source.Origine = "R").ToList
                For Each produit As ProduitNational In listeAllProduitNatOrig

                    If Not IsNothing(produit.Code_produit_orig) Then
                        Dim codeProdOrig = produit.Code_produit_orig
                        Dim item As ProduitRegional = listeAllProduitRegionaux.Where(Function(source) source.Code_produit_regional = codeProdOrig).SingleOrDefault
                        If IsNothing(item) Then


                            myBaseConnector.LanceRequete("Update Nutriment_produit_national set Gere_par = 'N', statut = " & CType(EtatProduit.À_valider, Byte) & " where Code_produit_national = " & produit.Code_produit_national _
                                                      & " and Code_pays = " & produit.Code_pays)
                            Dim request As String = "Update Produit_national set Origine = 'N', Code_produit_orig = null, Code_entite_orig = null, statut = " & CType(EtatProduit.À_valider, Byte) & " where Code_produit_national = " & produit.Code_produit_national
                            request &= " and Code_pays = " & produit.Code_pays
                            myBaseConnector.LanceRequete(request)
                        End If
                    End If
                Next
                db.SubmitChanges()
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            ' The global check runs here and clears the flag, so MajProduitsMondiaux, called
            ' afterwards by LancerMajProduit, skips it whenever a regional list was processed.
            MajProduitsMondiaux()

        End If
        GestionBase.OpenBaseCaltalin(False)
        Return changementEffectue
    End Function


    ''' <summary>
    ''' Acts only while produitsMondiauxAVerifier is set. A national product with Origine "M" whose
    ''' world product (matched on code only) no longer exists reverts to origin 'N' with status
    ''' À_valider, and its nutrients to Gere_par 'N'.
    ''' </summary>
    Private Sub MajProduitsMondiaux()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        If produitsMondiauxAVerifier Then
            Try
                Dim listeMondiaux = (From source In db.ProduitMondial).ToList
                Dim listeAllProduitNatOrig As List(Of ProduitNational) = (From source In db.ProduitNational Where source.Origine = "M").ToList
                For Each produit As ProduitNational In listeAllProduitNatOrig
                    If Not IsNothing(produit.Code_produit_orig) Then
                        Dim codeProdOrig = produit.Code_produit_orig
                        Dim item As ProduitMondial = listeMondiaux.Where(Function(source) source.Code_produit_mondial = codeProdOrig).SingleOrDefault
                        If IsNothing(item) Then
                            myBaseConnector.LanceRequete("Update Nutriment_produit_national set Gere_par = 'N', statut = " & CType(EtatProduit.À_valider, Byte) & " where Code_produit_national = " & produit.Code_produit_national _
                                                      & " and Code_pays = " & produit.Code_pays)
                            Dim request As String = "Update Produit_national set Origine = 'N', Code_produit_orig = null, Code_entite_orig = null, statut = " & CType(EtatProduit.À_valider, Byte) & " where Code_produit_national = " & produit.Code_produit_national
                            request &= " and Code_pays = " & produit.Code_pays
                            myBaseConnector.LanceRequete(request)
                        End If
                    End If
                Next
                db.SubmitChanges()
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
            ' Cleared after the Try, so a failed check is not retried on the next call.
            produitsMondiauxAVerifier = False
        End If
    End Sub

    ''' <summary>
    ''' Code-based match for one regional product against products flagged Regional and linked by
    ''' code and region. With exactly one match, it transfers the product including price and
    ''' renames it to the regional name; with two or more, it transfers nothing. Returns True
    ''' whenever at least one match exists, which makes the caller skip the name-based fallback.
    ''' </summary>
    Private Function TransfererProduitRegionalParCode(listeAllProduits As List(Of Produit), item As ProduitRegional) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Dim result As Boolean
        Dim cr As String
        Dim codeTechnicien = CODE_TECHNICIEN_BASE
        Dim codeProduitRegional = item.Code_produit_regional
        Dim codeRegionRegional = item.Code_region
        Dim listeProduitsAMettreAJourRegio As List(Of Produit) = (From prod In listeAllProduits
                                Where prod.Regional = True And prod.Code_produit_orig = codeProduitRegional And prod.Code_entite_orig = codeRegionRegional).ToList()
        If Not IsNothing(listeProduitsAMettreAJourRegio) AndAlso listeProduitsAMettreAJourRegio.Count > 0 Then
            If listeProduitsAMettreAJourRegio.Count = 1 Then
                For Each itemProduit In listeProduitsAMettreAJourRegio

                    ' NOUVEAU_TRANSFERT chooses between the TransfertDirector builder and
                    ' TransfertProduitModule.TransfertProduitMAJ. Only the latter returns a text,
                    ' which is logged here; the builder receives the logger directly.
                    If NOUVEAU_TRANSFERT Then
                        Dim builder = TransfertDirector.InitBuilder(item, Location.ELEVEUR, _logger).SetDestination(itemProduit).SetMajPrix(True).SetMajAutomatique(True)
                        builder.LancerTransfert()
                    Else
                        cr = TransfertProduitModule.TransfertProduitMAJ(item, item.RegionX,
                                                                 Location.REGIONAL, Location.ELEVEUR,
                                                                 itemProduit, , True)
                        _logger.Log(cr)
                    End If
                    ' Renames only when the names differ and the regional name is not empty.
                    ' RenommerProduit also moves aside any other product that already uses that
                    ' name.
                    If item.Nom <> itemProduit.Nom Then
                        If item.Nom <> "" Then
                            RenommerProduit(item.Nom, itemProduit.Code_produit)
                        End If
                    End If
                Next
            End If
            result = True
        Else
            result = False
        End If
        Return result
    End Function

    ''' <summary>
    ''' Gives product codeProduit the name nomRegional within the base technician and region, first
    ''' moving any other product holding that name to a free name. Candidates are nomRegional, then
    ''' its first 44 characters plus "_perso", then its first 49 characters plus 1, 2, 3 and so on,
    ''' until no other product uses the candidate. Example: if "Foin" and "Foin_perso" are both
    ''' taken, the other "Foin" products become "Foin1", then codeProduit gets "Foin".
    ''' </summary>
    Public Shared Sub RenommerProduit(nomRegional As String, codeProduit As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Dim request As String
        Dim nomExiste As Boolean = False
        Dim nomARenommer As String
        nomARenommer = nomRegional
        Dim counter As Integer = 1
        While Not nomExiste
            Dim sr As String = "SELECT code_produit from produit where code_user =  " & CODE_TECHNICIEN_BASE
            sr &= " and code_region_user = " & CODE_REGION_BASE & " and nom = '"
            ' Single quotes are doubled so that names containing an apostrophe stay inside the SQL
            ' string literal.
            sr &= Replace(nomARenommer, "'", "''") & "'"
            sr &= " and code_produit <> " & codeProduit
            If myBaseConnector.IsLigneExists(sr) Then
                If nomARenommer = nomRegional Then

                    ' 50 minus the six characters of "_perso" keeps the candidate within 50
                    ' characters.
                    nomARenommer = Left(nomRegional, 50 - "_perso".Length) & "_perso"
                Else
                    nomARenommer = Left(nomRegional, 49) & CStr(counter)
                    counter = counter + 1
                End If
            Else
                ' When nomRegional itself was free, no other product is renamed and only the final
                ' update below runs.
                If nomARenommer <> nomRegional Then
                    If nomARenommer <> "" Then
                        request = "UPDATE produit set nom = '" & Replace(nomARenommer, "'", "''")
                        request &= "', statut = " & CType(EtatProduit.À_valider, Byte) & " where nom = '" & Replace(nomRegional, "'", "''")
                        request &= "' and code_user = " & CODE_TECHNICIEN_BASE & " and code_region_user = " & CODE_REGION_BASE
                        myBaseConnector.LanceRequete(request)
                    End If
                End If
                nomExiste = True
            End If
        End While
        ' An empty regional name leaves the product's name unchanged.
        If nomRegional <> "" Then
            request = "UPDATE PRODUIT set nom = '" & Replace(nomRegional, "'", "''") & "', statut = " & CType(EtatProduit.À_valider, Byte) & " where code_produit = "
            request &= codeProduit & " and code_user = " & CODE_TECHNICIEN_BASE & " and code_region_user = " & CODE_REGION_BASE
            myBaseConnector.LanceRequete(request)
        End If
    End Sub

    ''' <summary>
    ''' Name-based fallback used when no product is linked by code. Non-regional products of the
    ''' base technician and region with exactly the regional name have their nutrients handed to
    ''' regional management, then get a transfer including price. If none has that name, a new
    ''' product linked to the regional one is created and filled by a transfer without price.
    ''' </summary>
    Private Sub TransferefProduitParNom(listeAllProduits As List(Of Produit), item As ProduitRegional)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Dim cr As String
        Dim codeTechnicien = CODE_TECHNICIEN_BASE
        Dim codeProduitRegional = item.Code_produit_regional
        Dim codeRegionRegional = item.Code_region
        Dim listeProduitsAMettreAJourRegio As List(Of Produit) = (From prod In listeAllProduits
                                Where prod.Regional = False AndAlso prod.Nom = item.Nom AndAlso prod.Code_user = codeTechnicien AndAlso prod.Code_region_user = CODE_REGION_BASE).ToList()
        Dim nouveauProduitCree As Boolean = False
        If Not IsNothing(listeProduitsAMettreAJourRegio) AndAlso listeProduitsAMettreAJourRegio.Count > 0 Then
            Dim listCodesProduitsModifies As New List(Of Integer)
            For Each itemProduit In listeProduitsAMettreAJourRegio
                myBaseConnector.LanceRequete("UPDATE NUTRIMENT_PRODUIT set Gere_par = 'R', statut = " & CType(EtatProduit.À_valider, Byte) & " where Code_produit = " & itemProduit.Code_produit _
                                             & " and Code_user = " & CODE_TECHNICIEN_BASE & " and Code_region_user = " & CODE_REGION_BASE)
                If NOUVEAU_TRANSFERT Then
                    Dim builder = TransfertDirector.InitBuilder(item, Location.ELEVEUR, _logger).SetDestination(itemProduit).SetMajPrix(True).SetMajAutomatique(True)
                    builder.LancerTransfert()
                Else
                    cr = TransfertProduitModule.TransfertProduitMAJ(item, item.RegionX,
                                     Location.REGIONAL, Location.ELEVEUR,
                                     itemProduit, , True)
                    _logger.Log(cr)
                End If

                listCodesProduitsModifies.Add(itemProduit.Code_produit)
            Next
        Else

            'Aucun produit trouve
            'On créé le produit
            Dim codeProduit As Integer = CInt(GestionDonnees.NewCode("PRODUIT"))
            Dim intIngestible As Integer = 0
            ' "NULL" is placed into the fallback SQL insert as the literal keyword when there is
            ' no mineral range.
            Dim gammeM As String = "NULL"
            If item.Ingestibilite = True Then
                intIngestible = 1
            End If
            If Not IsNothing(item.Code_gamme_mineral) Then
                gammeM = item.Code_gamme_mineral.ToString
            End If

            Dim newProduit As New Produit() With {
                .Code_produit = codeProduit,
                .Code_user = CODE_TECHNICIEN_BASE,
                .Code_region_user = CODE_REGION_BASE,
                .Nom = item.Nom,
                .Origine = "R",
                .Code_eleveur = 0,
                .Code_produit_orig = item.Code_produit_regional,
                .Code_entite_orig = item.Code_region,
                .Code_technicien = CODE_TECHNICIEN_BASE,
                .Code_categorie = item.Code_categorie,
                .Code_ingestibilite = item.Code_ingestibilite,
                .Code_marque = item.Code_marque,
                .Code_gamme_mineral = item.Code_gamme_mineral,
                .Code_region = item.Code_region,
                .Date_creation = System.DateTime.Now,
                .Ingestibilite = CBool(intIngestible),
                .Regional = True,
                .Prix_ms = False,
                .Statut = CByte(1)
                }
            Dim newProduit2 As Produit
            ' Inserts through the db context first. On failure the same row is written by SQL,
            ' then the base is reopened and the code waits five seconds before reading the row
            ' back.
            Try
                db.Produit.InsertOnSubmit(newProduit)
                db.SubmitChanges()
            Catch ex As Exception
                GestionBase.OpenBaseCaltalin(False)
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
                Dim request As String
                request = "Insert into PRODUIT (Code_produit, Code_user, Code_region_user, Date_creation, Code_marque, Nom, Origine, "
                request &= "Code_produit_orig, Code_entite_orig, Code_technicien, Code_categorie, Code_ingestibilite, Ingestibilite, Prix_ms, Regional, Code_eleveur,Code_gamme_mineral,Statut) Values ("
                ' The date is written as yyyy/MM/dd text. The trailing constants (Prix_ms 0,
                ' Regional 1, Code_eleveur 0, Statut 1) match the object built above.
                request &= codeProduit & "," & CODE_TECHNICIEN_BASE & "," & CODE_REGION_BASE & ",'" & Format(Date.Now, "yyyy/MM/dd") & "'," & item.Code_marque & ",'" & Replace(item.Nom, "'", "''") & "','R',"
                request &= item.Code_produit_regional & ","
                request &= item.Code_region & "," & CODE_TECHNICIEN_BASE & "," & item.Code_categorie
                request &= "," & item.Code_ingestibilite & "," & intIngestible & ",0,1,0," & gammeM & ",1)"
                myBaseConnector.LanceRequete(request)
                GestionBase.OpenBaseCaltalin(False)
                Threading.Thread.Sleep(5000)
            End Try

            ' Read back by code, user and region, so the row is found whichever insert path
            ' succeeded.
            newProduit2 = (From source In db.Produit
            Where source.Code_produit = codeProduit AndAlso source.Code_user = CODE_TECHNICIEN_BASE AndAlso source.Code_region_user = CODE_REGION_BASE).FirstOrDefault
            cr = Traduire("Produit") & " " & newProduit2.Nom & " " & Traduire("créé depuis produit") & " "
            cr &= Traduire("client") & " : " & newProduit2.Nom
            _logger.Log(cr)
            If NOUVEAU_TRANSFERT Then
                Dim builder = TransfertDirector.InitBuilder(item, Location.ELEVEUR, _logger).SetDestination(newProduit2).SetMajPrix(False).SetMajAutomatique(True)
                builder.LancerTransfert()
            Else
                cr = TransfertProduitModule.TransfertProduitMAJ(item, item.RegionX,
                     Location.REGIONAL, Location.ELEVEUR,
                     newProduit2, , True)
            End If
        End If
        ' Flags by name rather than code, so every product of the base technician and region
        ' carrying this name, matched or newly created, becomes Regional with status À_valider.
        myBaseConnector.LanceRequete("UPDATE PRODUIT set Regional = 1, statut = " & CType(EtatProduit.À_valider, Byte) & " where Nom = '" & Replace(item.Nom, "'", "''") & "' and Code_user = " & CODE_TECHNICIEN_BASE & " and Code_region_user = " & CODE_REGION_BASE)
    End Sub

    ''' <summary>
    ''' Acts only while ECRASER_PRODUITS is set, and only on products whose category is Forcable.
    ''' Every nutrient row of such a product passes to regional management with status À_valider
    ''' before its transfer.
    ''' </summary>
    Private Sub EcraserNutrimentsProduits(listeProduitsAModifier As List(Of Produit))
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        If ECRASER_PRODUITS Then
            For Each item In listeProduitsAModifier
                If item.CategorieX.Forcable Then

                    myBaseConnector.LanceRequete("UPDATE NUTRIMENT_PRODUIT set Gere_par = 'R', statut = " & CType(EtatProduit.À_valider, Byte) _
                                                     & " where Code_produit = " & item.Code_produit _
                                                     & " and Code_user = " & CODE_TECHNICIEN_BASE _
                                                     & " and Code_region_user = " & CODE_REGION_BASE)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Transfers one regional product without price to each given product. With an empty list, a
    ''' single transfer is launched with no destination.
    ''' </summary>
    Private Sub TransfererProduitsNonRegionaux(listeProduitsAModifier As List(Of Produit), item As ProduitRegional)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        If listeProduitsAModifier.Count = 0 Then
            Dim cr As String
            If NOUVEAU_TRANSFERT Then
                Dim builder = TransfertDirector.InitBuilder(item, Location.ELEVEUR, _logger).SetMajPrix(False).SetMajAutomatique(True)
                builder.LancerTransfert()
            Else
                cr = TransfertProduitModule.TransfertProduitMAJ(item, item.RegionX,
                                             Location.REGIONAL, Location.ELEVEUR,
                                             , , True)
                _logger.Log(cr)
            End If
        Else
            For Each itemProduit In listeProduitsAModifier
                Dim cr As String
                If NOUVEAU_TRANSFERT Then
                    Dim builder = TransfertDirector.InitBuilder(item, Location.ELEVEUR, _logger).SetDestination(itemProduit).SetMajPrix(False).SetMajAutomatique(True)
                    builder.LancerTransfert()
                Else
                    cr = TransfertProduitModule.TransfertProduitMAJ(item, item.RegionX,
                                             Location.REGIONAL, Location.ELEVEUR,
                                             itemProduit, , True)
                    _logger.Log(cr)
                End If
            Next
        End If
    End Sub

End Class
