' Base class for numbered database patches, plus shared helpers that merge one product into
' another. VerifierPatch looks up the patch number in the Patch table; if it is absent, it either
' calls AppliquerPatch and records the patch only on True, or, for patches reporting
' IsPatchWithWorker, shows a RecuperationPatches dialog given this patch and its maximum and then
' records it. The Transference region rewrites the base technician's and base region's rows that
' point to one product so they point to another, summing quantities where both products share a
' calculation line, then marks the old product for deletion.
Imports System.ComponentModel

Public MustInherit Class PatchCommun

    ''' <summary>
    ''' Subclasses supply a number used as Code_patch in the Patch table, a name stored with it, and
    ''' the work itself, returning False to leave the patch unrecorded.
    ''' </summary>
    Public MustOverride Function GetNumeroPatch() As Integer
    Public MustOverride Function GetNomPatch() As String
    Public MustOverride Function AppliquerPatch() As Boolean

    ''' <summary>
    ''' Returns True when a Patch row with this patch's number exists; SingleOrDefault throws if two
    ''' rows share the number.
    ''' </summary>
    Public Overridable Function IsPatchApplique() As Boolean
        Dim patchApplique = (From pt In db.Patch Where pt.Code_patch = GetNumeroPatch() Select pt).SingleOrDefault
        If IsNothing(patchApplique) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Inserts a Patch row with the number, name and current time so IsPatchApplique returns True
    ''' from then on; an insert failure is only logged, so the patch would run again on the next
    ''' check.
    ''' </summary>
    Public Sub ConfirmeApplicationPatch()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim numeroPatch As Integer = Me.GetNumeroPatch
        Dim nomPatch As String = Me.GetNomPatch

        ' Patch 62 is never recorded, so IsPatchApplique stays False for it and VerifierPatch runs
        ' it again on every call.
        If numeroPatch = 62 Then
            Return
        End If

        Dim nouveauPatch As New Patch
        Try
            nouveauPatch.Code_patch = numeroPatch
            nouveauPatch.Date_application = Date.Now
            nouveauPatch.Nom = nomPatch
            db.Patch.InsertOnSubmit(nouveauPatch)
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing once the patch is recorded.
    ''' </summary>
    Public Sub VerifierPatch()
        If Not Me.IsPatchApplique Then
            ' On the worker path the patch is recorded after the dialog without any success value
            ' being checked, and also when GetWorkerMaximum returns 0 or less, in which case no
            ' dialog is shown and no patch work runs here.
            If Me.IsPatchWithWorker Then
                Dim maxValue As Integer = Me.GetWorkerMaximum
                Dim estAffichageFermeture As Boolean = Me.GetAffichageFermeture
                If maxValue > 0 Then
                    ' The patch instance, the maximum and the closing-display flag are handed to
                    ' the dialog before ShowDialog, which blocks until the dialog ends.
                    Dim recupeationWindow As New RecuperationPatches
                    recupeationWindow.SetPatch(Me)
                    recupeationWindow.SetMax(maxValue)
                    recupeationWindow.SetFermeture(estAffichageFermeture)
                    recupeationWindow.ShowDialog()
                    recupeationWindow.Close()
                End If
                ConfirmeApplicationPatch()
            Else
                ' Direct path: the patch is recorded only when AppliquerPatch returns True.
                If AppliquerPatch() Then
                    ConfirmeApplicationPatch()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Receives the BackgroundWorker; the base version does nothing, and the three overridables
    ''' below default to a non-worker patch with a maximum of 0 and no closing display.
    ''' </summary>
    Public Overridable Sub WorkerDoWork(worker As BackgroundWorker)
        'Do nothing
    End Sub

    Public Overridable Function IsPatchWithWorker() As Boolean
        Return False
    End Function

    Public Overridable Function GetWorkerMaximum() As Integer
        Return 0
    End Function

    Public Overridable Function GetAffichageFermeture() As Boolean
        Return False
    End Function

#Region "Transference"
    'cette methode remplace le code produit a transferer par le code produit qui le remplace
    Public Sub TransfererProduitEleveur(ByVal codeProduitATransferer As Integer, ByVal codeProduitASauvegarder As Integer)
        ' Order matters: the three helper calls first fold the old product's composition,
        ' produit_calcul and quantite_calcul rows into the kept product, so the table-wide UPDATE
        ' further down does not leave two rows of the kept product on the same calculation line.
        ' All work is limited to CODE_TECHNICIEN_BASE and CODE_REGION_BASE.
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        UpdateTableComposition(codeProduitASauvegarder, codeProduitATransferer, Declarations.CODE_TECHNICIEN_BASE, Declarations.CODE_REGION_BASE)
        UpdateTableProduitCalcul(codeProduitASauvegarder, codeProduitATransferer, Declarations.CODE_TECHNICIEN_BASE, Declarations.CODE_REGION_BASE)
        UpdateTableQuantiteCalcul(codeProduitASauvegarder, codeProduitATransferer, Declarations.CODE_TECHNICIEN_BASE, Declarations.CODE_REGION_BASE)

        'on recupere les calculs lies a la sauvegarde
        Dim request As String = "(select distinct code_calcul from nutriment_produit_calcul where code_produit = " + codeProduitASauvegarder.ToString
        request = request + " and code_user = " + CODE_TECHNICIEN_BASE.ToString + " and code_region_user = " + CODE_REGION_BASE.ToString + ")"

        'on recupere les calculs du produit a transferer
        Dim listeCodeCalculLieAuProduitSauve As New List(Of Integer) 'liste du code calcul sauvegarder
        Dim listeCodeCalculLieAuProduitTransferer As New List(Of Integer) 'liste du code calcul a eliminer

        ' Collects every calculation in nutriment_produit_calcul that already uses the kept
        ' product.
        For Each myLigne In myBaseConnector.GetAllLignes(request)
            listeCodeCalculLieAuProduitSauve.Add(myLigne("code_calcul"))
        Next

        'on verifie que le calcul du produitTrans n'est pas identique a celui de produitSauv
        Dim requestTransferer As String
        ' With no such calculation the IN list would be empty, so the second query is skipped and
        ' nothing is deleted below.
        If listeCodeCalculLieAuProduitSauve.Count > 0 Then
            requestTransferer = "select distinct code_calcul from nutriment_produit_calcul where "
            requestTransferer = requestTransferer + "code_produit = " + codeProduitATransferer.ToString + " and code_user = " + CODE_TECHNICIEN_BASE.ToString
            requestTransferer = requestTransferer + " and code_region_user = " + CODE_REGION_BASE.ToString + " and code_calcul in ("
            For Each codeCalcul As Integer In listeCodeCalculLieAuProduitSauve
                requestTransferer = requestTransferer + codeCalcul.ToString + ","
            Next
            ' Drops the trailing comma: for calculations 4 and 9 the text ending "in (4,9,"
            ' becomes "in (4,9)".
            requestTransferer = Left(requestTransferer, requestTransferer.Length - 1) + ")"

            ' The result is the calculations where both products appear; the old product's
            ' nutriment rows on them are deleted so the later UPDATE cannot duplicate the kept
            ' product there.
            For Each myLigne In myBaseConnector.GetAllLignes(requestTransferer)
                listeCodeCalculLieAuProduitTransferer.Add(myLigne("code_calcul"))
            Next
        End If

        'on supprime les calculs identiques
        Dim requestSuppressionCalcul As String
        For Each codeCalAEnlever As Integer In listeCodeCalculLieAuProduitTransferer
            requestSuppressionCalcul = "DELETE from NUTRIMENT_PRODUIT_CALCUL where Code_produit = " + codeProduitATransferer.ToString
            requestSuppressionCalcul = requestSuppressionCalcul + " and Code_calcul = " + codeCalAEnlever.ToString + " and Code_user = " + CODE_TECHNICIEN_BASE.ToString
            requestSuppressionCalcul = requestSuppressionCalcul + " and code_region_user = " + CODE_REGION_BASE.ToString
            myBaseConnector.LanceRequete(requestSuppressionCalcul)
        Next

        ' Moves all remaining rows of the old product to the kept product with statut 2; each
        ' table has its own Try, so a failure on one is logged and the others still run.
        Dim tables As String() = {"NUTRIMENT_PRODUIT_CALCUL", "PRODUIT_CALCUL", "QUANTITE_PRODUIT_ITK", "TRANSITION_ITK", "PRODUIT_EXPLOITATION", "QUANTITE_CALCUL", "PRODUIT_CALCUL_INFO"}
        For Each tableAModifier As String In tables
            Dim requete As String = "UPDATE " + tableAModifier + " set Code_produit = " + codeProduitASauvegarder.ToString + ",statut = 2"
            requete = requete + " where Code_produit = " + codeProduitATransferer.ToString + " and Code_user = " + CODE_TECHNICIEN_BASE.ToString
            requete = requete + " and Code_region_user = " + CODE_REGION_BASE.ToString
            Try
                myBaseConnector.LanceRequete(requete)
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            End Try
        Next

        'on marque le produit a supprimer
        ProduitViewModel.MarqueProduitASupprimer(codeProduitATransferer, CODE_TECHNICIEN_BASE, CODE_REGION_BASE)
    End Sub

    ''' <summary>
    ''' Repoints the old product both where it is a component and where it is the composed product,
    ''' with statut 2; both updates share one Try, so if the first fails the second is skipped and
    ''' the error is only logged.
    ''' </summary>
    Public Sub UpdateTableComposition(ByVal codeProduitASauvegarder As Integer, ByVal codeProduitASupprimer As Integer, ByVal codeUser As Integer, ByVal codeRegionUser As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            Dim requete As String = "UPDATE COMPOSITION_PRODUIT set Code_produit_composant = " + codeProduitASauvegarder.ToString + ",statut = 2"
            requete = requete + " where Code_produit_composant = " + codeProduitASupprimer.ToString + " and Code_user = " + codeUser.ToString
            requete = requete + " and Code_region_user = " + codeRegionUser.ToString
            myBaseConnector.LanceRequete(requete)

            requete = "UPDATE COMPOSITION_PRODUIT set Code_produit_compose = " + codeProduitASauvegarder.ToString + ",statut = 2"
            requete = requete + " where Code_produit_compose = " + codeProduitASupprimer.ToString + " and Code_user = " + codeUser.ToString
            requete = requete + " and Code_region_user = " + codeRegionUser.ToString
            myBaseConnector.LanceRequete(requete)
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Merges produit_calcul rows: for every calculation, step and level where both products have a
    ''' row, the kept row receives the sum of both quantite_mb values and the old row is deleted.
    ''' Rows of the old product with no counterpart are left for the UPDATE in
    ''' TransfererProduitEleveur. There is no Try here, so a failing query propagates to the caller.
    ''' </summary>
    Public Sub UpdateTableProduitCalcul(ByVal codeProduitASauvegarder As Integer, ByVal codeProduitASupprimer As Integer, ByVal codeUser As Integer, ByVal codeRegionUser As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        'on selectionne les calculs qui ont le meme code etape_calcul et le meme niveau comme un produit est utiliser que pour un calcul
        Dim request As String = "select distinct C1.code_calcul, C1.code_etape_calcul, 
                                C1.niveau, C1.quantite_mb as q1, C2.quantite_mb as q2 from produit_calcul as C1 
                                inner join (select code_calcul, code_etape_calcul, niveau, quantite_mb from produit_calcul "
        ' C2 holds the old product's rows; the outer filter makes C1 the kept product's rows on
        ' the same calculation, step and level.
        request = request + "where code_produit = " + codeProduitASupprimer.ToString
        request = request + " and code_user = " + codeUser.ToString + " and code_region_user = " + codeRegionUser.ToString
        request = request + " ) C2 on C1.code_calcul = C2.code_calcul 
                                and C1.code_etape_calcul = C2.code_etape_calcul and C1.niveau = C2.niveau"
        request = request + " where code_produit = " + codeProduitASauvegarder.ToString
        request = request + " and code_user = " + codeUser.ToString + " and code_region_user = " + codeRegionUser.ToString

        For Each myLigne In myBaseConnector.GetAllLignes(request)
            ' Example: q1 = 120 and q2 = 30.5 give 150.5, written with the invariant culture so
            ' the decimal separator in the SQL is a dot whatever the machine's locale.
            Dim resultatAddition As Double = Val(myLigne("q1")) + Val(myLigne("q2"))
            Dim requeteUpdate As String = "update produit_calcul set quantite_mb = " + resultatAddition.ToString(System.Globalization.CultureInfo.InvariantCulture)
            requeteUpdate = requeteUpdate + ", statut = " + CByte(2).ToString
            requeteUpdate = requeteUpdate + (" where code_calcul = " & myLigne("code_calcul"))
            requeteUpdate = requeteUpdate + " and code_produit = " + codeProduitASauvegarder.ToString
            requeteUpdate = requeteUpdate + " and code_user = " + codeUser.ToString
            requeteUpdate = requeteUpdate + " and code_region_user = " + codeRegionUser.ToString
            requeteUpdate = requeteUpdate + (" and code_etape_calcul = " & myLigne("code_etape_calcul"))
            requeteUpdate = requeteUpdate + (" and niveau = " & myLigne("niveau"))

            myBaseConnector.LanceRequete(requeteUpdate)

            'on efface la ligne du produit a supprimer
            Dim requeteSuppression As String = "delete from produit_calcul where code_calcul = " & myLigne("code_calcul")
            requeteSuppression = requeteSuppression + " and code_produit = " + codeProduitASupprimer.ToString
            requeteSuppression = requeteSuppression + " and code_user = " + codeUser.ToString
            requeteSuppression = requeteSuppression + " and code_region_user = " + codeRegionUser.ToString
            requeteSuppression = requeteSuppression + (" and code_etape_calcul = " & myLigne("code_etape_calcul"))
            requeteSuppression = requeteSuppression + (" and niveau = " & myLigne("niveau"))

            ' Deleting after the update leaves the summed quantity only in the kept product's row.
            myBaseConnector.LanceRequete(requeteSuppression)
        Next
    End Sub

    ''' <summary>
    ''' Same merge for quantite_calcul, but rows are matched on the calculation alone and both
    ''' quantite_mb and quantite_ms are summed, for example ms values 10 and 2.5 giving 12.5;
    ''' failures also propagate to the caller.
    ''' </summary>
    Public Sub UpdateTableQuantiteCalcul(ByVal codeProduitASauvegarder As Integer, ByVal codeProduitASupprimer As Integer, ByVal codeUser As Integer, ByVal codeRegionUser As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        'on selectionne les calculs qui ont le meme code etape_calcul et le meme niveau comme un produit est utiliser que pour un calcul
        Dim request As String = "select distinct C1.code_calcul, C1.quantite_ms as qms1, 
                                C2.quantite_ms as qms2, C1.quantite_mb as q1, C2.quantite_mb as q2 from quantite_calcul as C1 
                                inner join (select code_calcul, quantite_mb, quantite_ms from quantite_calcul "
        request = request + "where code_produit = " + codeProduitASupprimer.ToString
        request = request + " and code_user = " + codeUser.ToString + " and code_region_user = " + codeRegionUser.ToString
        request = request + " ) C2 on C1.code_calcul = C2.code_calcul "
        request = request + " where code_produit = " + codeProduitASauvegarder.ToString
        request = request + " and code_user = " + codeUser.ToString + " and code_region_user = " + codeRegionUser.ToString

        For Each myLigne In myBaseConnector.GetAllLignes(request)
            Dim resultatAdditionMB As Double = Val(myLigne("q1")) + Val(myLigne("q2"))
            Dim resultatAdditionMS As Double = Val(myLigne("qms1")) + Val(myLigne("qms2"))
            Dim requeteUpdate As String = "update quantite_calcul set quantite_mb = " + resultatAdditionMB.ToString(System.Globalization.CultureInfo.InvariantCulture)
            requeteUpdate = requeteUpdate + " , quantite_ms = " + resultatAdditionMS.ToString(System.Globalization.CultureInfo.InvariantCulture)
            requeteUpdate = requeteUpdate + ", statut = " + CByte(2).ToString
            requeteUpdate = requeteUpdate + (" where code_calcul = " & myLigne("code_calcul"))
            requeteUpdate = requeteUpdate + " and code_produit = " + codeProduitASauvegarder.ToString
            requeteUpdate = requeteUpdate + " and code_user = " + codeUser.ToString
            requeteUpdate = requeteUpdate + " and code_region_user = " + codeRegionUser.ToString

            myBaseConnector.LanceRequete(requeteUpdate)

            'on efface la ligne du produit a supprimer
            Dim requeteSuppression As String = "delete from quantite_calcul where code_calcul = " & myLigne("code_calcul")
            requeteSuppression = requeteSuppression + " and code_produit = " + codeProduitASupprimer.ToString
            requeteSuppression = requeteSuppression + " and code_user = " + codeUser.ToString
            requeteSuppression = requeteSuppression + " and code_region_user = " + codeRegionUser.ToString

            myBaseConnector.LanceRequete(requeteSuppression)
        Next
    End Sub

#End Region

End Class
