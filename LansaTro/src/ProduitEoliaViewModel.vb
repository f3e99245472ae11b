''' <summary>
''' Serves as the editing back end for ProduitEolia records: shared query functions read products
''' from db, and instance methods add, modify, deactivate or delete one product along with its
''' region links and translations. Editing works on two objects. _produitEoliaSource is the stored
''' entity, and _produitEoliaEnCours is a detached copy that the screen changes. Call
''' CreateNewProduitEolia or OpenProduitEolia first, then GetListeRegions to load both region trees,
''' before AjouterElement or ModifierElement. Saving validates the copy, pushes it into the source
''' with CopyFrom, submits, and then reconciles region links by comparing the two trees. Queries
''' return Nothing on any exception, so callers must handle a null list.
''' </summary>
Public Class ProduitEoliaViewModel
    Implements IViewModel
    ''' <summary>
    ''' Working copy bound to the screen; changes stay here until a save copies them into
    ''' _produitEoliaSource.
    ''' </summary>
    Private _produitEoliaEnCours As ProduitEolia
    ''' <summary>
    ''' Entity that db tracks (the chosen product, or a new one inserted on add); its region tree is
    ''' the baseline for detecting which checkboxes changed.
    ''' </summary>
    Private _produitEoliaSource As ProduitEolia

    ''' <summary>
    ''' With desactive True, deactivated products are included too. Sorting by NomTraduction happens
    ''' in memory after ToList, not in the query.
    ''' </summary>
    Public Shared Function GetListeElements(Optional ByVal desactive As Boolean = False) As List(Of ProduitEolia)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim listeElement As List(Of ProduitEolia)
            If desactive Then
                listeElement = (From source In db.ProduitEolia).ToList()
            Else
                listeElement = (From source In db.ProduitEolia Where source.Desactive = False).ToList()
            End If
            Return listeElement.OrderBy(Function(x) x.NomTraduction).ToList()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Interface access always excludes deactivated products.
    ''' </summary>
    Private ReadOnly Property IViewModel_GetListeElements As System.Collections.IList Implements IViewModel.GetListeElements
        Get
            Return GetListeElements(False)
        End Get
    End Property

    Public Shared Function GetListeElementsByPays(ByVal codePays As Integer) As List(Of ProduitEolia)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim listeElement As List(Of ProduitEolia)
            ' Cross join filtered on matching Code_produit_eolia, which keeps only active
            ' products. Distinct is needed because one product linked to three regions of the same
            ' country would otherwise appear three times.
            listeElement = (From source In db.ProduitEoliaRegion, produit In db.ProduitEolia
                            Where produit.Desactive = False And source.Code_pays = codePays And produit.Code_produit_eolia = source.Code_produit_eolia
                            Select source.ProduitX Distinct).ToList()
            Return listeElement.OrderBy(Function(x) x.NomTraduction).ToList()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    Public Shared Function GetListeElementsByRegion(ByVal codeRegion As Integer, ByVal codePays As Integer) As List(Of ProduitEolia)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim listeElement As List(Of ProduitEolia)
            ' Same join as the country query plus a region filter; no Distinct, since a product,
            ' country and region triple is looked up as a single link elsewhere in this class.
            listeElement = (From source In db.ProduitEoliaRegion, produit In db.ProduitEolia
                            Where produit.Desactive = False And source.Code_pays = codePays And source.Code_region = codeRegion And produit.Code_produit_eolia = source.Code_produit_eolia
                            Select source.ProduitX).ToList()
            Return listeElement.OrderBy(Function(x) x.NomTraduction).ToList()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    Public Shared Function GetListeElementsByEtape(ByVal codeEtape As Integer, ByVal codeRegion As Integer, ByVal codePays As Integer) As List(Of ProduitEolia)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim listeElement As List(Of ProduitEolia)

            ' A step link counts only when the product is also linked to the same country and
            ' region in ProduitEoliaRegion and that product is active; the products returned come
            ' from the step side.
            listeElement = (From eo In db.ProduitEoliaEtapeITK, source In db.ProduitEoliaRegion
                            Where eo.Code_etape_itk = codeEtape And source.ProduitX.Desactive = False And source.Code_region = codeRegion And source.Code_pays = codePays And
                            source.Code_produit_eolia = eo.Code_produit_eolia And source.Code_pays = eo.Code_pays And source.Code_region = eo.Code_region
                            Select eo.ProduitX).ToList()

            Return listeElement.OrderBy(Function(x) x.NomTraduction).ToList()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    Public Shared Function GetElementByCode(ByVal codeElement As Integer) As ProduitEolia
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' Returns Nothing when no row matches; a duplicate code makes SingleOrDefault throw,
            ' which the catch also turns into Nothing.
            Return (From source In db.ProduitEolia Where source.Code_produit_eolia = codeElement).SingleOrDefault()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    Public Function AjouterElement() As Boolean Implements IViewModel.AjouterElement
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Valider(False) runs the add-mode validation; nothing is written if it fails.
        If _produitEoliaEnCours.Valider(False) Then
            ' The code must be set before the copy and insert, because the region links and the
            ' translation key below both use Code_produit_eolia.
            _produitEoliaEnCours.SetCodeProduitEolia()
            _produitEoliaEnCours.Statut = 1
            _produitEoliaSource.CopyFrom(_produitEoliaEnCours)
            ' The source object, not the working copy, is inserted, so later edits to the copy do
            ' not touch the tracked row.
            db.ProduitEolia.InsertOnSubmit(_produitEoliaSource)
            Try
                db.SubmitChanges()
                ' Only these roles write the name into the translation table; for other users the
                ' product is saved without a translation row.
                If EST_RESPONSABLE_NATION Or ADMINISTRATEUR Or DEVELOPPEUR Then
                    TraductionRepository.EnregistreDonneeTraduite(CStr(_produitEoliaEnCours.Code_produit_eolia), _produitEoliaEnCours.Nom, "PRODUIT_EOLIA", "")
                End If
                ' ajout True makes SauvegarderPays treat every node as changed, so each checked
                ' node becomes a new link. Its result becomes the add's result even though the
                ' product row is already committed.
                Return SauvegarderPays(True)
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                ' Runs when the submit, translation or region save throws; queued inserts and
                ' deletes are discarded.
                GestionBase.DiscardInsertsAndDeletes()
            End Try
        End If
        Return False
    End Function

    Public Function ModifierElement() As Boolean Implements IViewModel.ModifierElement
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If _produitEoliaEnCours.Valider(True) Then
            ' Region links are saved before the product fields; if they fail, the product is left
            ' unchanged and the method returns False.
            If Not SauvegarderPays(False) Then
                Return False
            End If
            ' Statut 2 marks a modified row, versus 1 on insert.
            _produitEoliaEnCours.Statut = 2
            _produitEoliaSource.CopyFrom(_produitEoliaEnCours)
            Try
                db.SubmitChanges()
                If EST_RESPONSABLE_NATION Or ADMINISTRATEUR Or DEVELOPPEUR Then
                    TraductionRepository.EnregistreDonneeTraduite(CStr(_produitEoliaEnCours.Code_produit_eolia), _produitEoliaEnCours.Nom, "PRODUIT_EOLIA", "")
                End If
                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                GestionBase.DiscardUpdates()
            End Try
        End If
        Return False
    End Function


    ''' <summary>
    ''' Reconciles ProduitEoliaRegion rows with the checkbox tree. Both trees are walked by the same
    ''' indexes, so they must have identical shape. GetListeRegions guarantees this by loading each
    ''' tree with the same loader.
    ''' </summary>
    Private Function SauvegarderPays(ByVal ajout As Boolean) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim listeRegionAjoutees As New List(Of Integer())
            Dim listeRegionSupprimees As New List(Of Integer())
            ' Only the first root node, ListeRegion(0), is walked; its children and grandchildren
            ' are the two checkbox levels.
            For ctrRegion = 0 To _produitEoliaEnCours.ListeRegion(0).Children.Count - 1
                For ctrPays = 0 To _produitEoliaEnCours.ListeRegion(0).Children(ctrRegion).Children.Count - 1
                    Dim changeRegion = _produitEoliaEnCours.ListeRegion(0).Children(ctrRegion).Children(ctrPays).IsChecked <> _produitEoliaSource.ListeRegion(0).Children(ctrRegion).Children(ctrPays).IsChecked
                    ' On add, every leaf is forced to count as changed. Unchecked leaves then go
                    ' to the delete list, and their lookup finds no row for a new product, so they
                    ' are skipped.
                    changeRegion = If(ajout, True, changeRegion)
                    If changeRegion Then
                        If _produitEoliaEnCours.ListeRegion(0).Children(ctrRegion).Children(ctrPays).IsChecked Then
                            ' Each entry holds the outer node's Code first and the inner node's
                            ' Code second; the loops below store them as Code_pays and Code_region
                            ' respectively.
                            listeRegionAjoutees.Add(New Integer() {_produitEoliaEnCours.ListeRegion(0).Children(ctrRegion).Code, _produitEoliaEnCours.ListeRegion(0).Children(ctrRegion).Children(ctrPays).Code})
                        Else
                            listeRegionSupprimees.Add(New Integer() {_produitEoliaEnCours.ListeRegion(0).Children(ctrRegion).Code, _produitEoliaEnCours.ListeRegion(0).Children(ctrRegion).Children(ctrPays).Code})
                        End If
                    End If
                Next
            Next

            For Each region In listeRegionAjoutees
                Dim prodEoliaRegion As New ProduitEoliaRegion
                prodEoliaRegion.Code_pays = region(0)
                prodEoliaRegion.Code_region = region(1)
                prodEoliaRegion.Code_produit_eolia = _produitEoliaEnCours.Code_produit_eolia
                ' Navigation references are cleared so that only the code columns set above define
                ' the link.
                prodEoliaRegion.PaysX = Nothing
                prodEoliaRegion.RegionX = Nothing
                prodEoliaRegion.ProduitX = Nothing
                prodEoliaRegion.Statut = 1
                db.ProduitEoliaRegion.InsertOnSubmit(prodEoliaRegion)
                ' Each insert is submitted on its own, while the deletes below are batched into
                ' the single submit at the end.
                db.SubmitChanges()
            Next

            For Each region In listeRegionSupprimees
                ' A missing link yields Nothing and is skipped, so a leaf unchecked both before
                ' and after cannot cause an error.
                Dim prodEoliaRegion = (From source In db.ProduitEoliaRegion Where source.Code_produit_eolia = _produitEoliaEnCours.Code_produit_eolia And source.Code_pays = region(0) And source.Code_region = region(1)).SingleOrDefault()
                If Not IsNothing(prodEoliaRegion) Then
                    db.ProduitEoliaRegion.DeleteOnSubmit(prodEoliaRegion)
                End If
            Next
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardUpdates()

        End Try
        Return False
    End Function

    ''' <summary>
    ''' With test True, the method only reports whether every product is free of ITK and step
    ''' references, returning False at the first one in use. With test False, unreferenced products
    ''' are deleted and referenced ones are deactivated. For example, given A with no references and
    ''' B with one ProduitEoliaITK row, A is deleted with its translations and region links, B gets
    ''' Desactive True, and the message lists B's name.
    ''' </summary>
    Public Function SupprimerElement(ByVal listeProduitsEolia As System.Collections.IList, Optional test As Boolean = False) As Boolean Implements IViewModel.SupprimerElement
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim count As Integer
            Dim produitEoliaInseree As String = ""
            Dim produitEoliaEtape As String = ""
            If test Then
                For Each produitTest As ProduitEolia In listeProduitsEolia
                    ' Pre-check before anything is modified, so test mode never changes data for a
                    ' product that is in use.
                    If (From listeAtel In db.ProduitEoliaITK Where listeAtel.Code_produit_eolia = produitTest.Code_produit_eolia).Count() > 0 OrElse (From listeCrit In db.ProduitEoliaEtapeITK Where listeCrit.Code_produit_eolia = produitTest.Code_produit_eolia).Count() > 0 Then
                        Return False
                    End If
                Next
            End If
            For Each produitInsere As ProduitEolia In listeProduitsEolia
                ' Overwrites the class's working copy as a side effect; an open edit is lost after
                ' a delete.
                _produitEoliaEnCours = New ProduitEolia
                _produitEoliaEnCours.CopyFrom(produitInsere)
                count = (From listeAtel In db.ProduitEoliaITK Where listeAtel.Code_produit_eolia = _produitEoliaEnCours.Code_produit_eolia).Count()
                If count = 0 Then
                    count = (From listeCrit In db.ProduitEoliaEtapeITK Where listeCrit.Code_produit_eolia = _produitEoliaEnCours.Code_produit_eolia).Count()
                    If count = 0 Then
                        ' Translations are removed first, and a failure there stops the loop.
                        ' Products already handled earlier in the loop keep their queued changes.
                        If Not SupprimerTraduction(_produitEoliaEnCours.Code_produit_eolia) Then
                            Return False
                        End If
                        db.ProduitEoliaRegion.DeleteAllOnSubmit(From source In db.ProduitEoliaRegion Where source.Code_produit_eolia = _produitEoliaEnCours.Code_produit_eolia)
                        ' Region links are submitted before the product delete is queued, since
                        ' the product is deleted in the later submit.
                        db.SubmitChanges()
                        db.ProduitEolia.DeleteOnSubmit(produitInsere)
                    Else
                        produitInsere.Desactive = True
                        produitEoliaEtape = produitEoliaEtape & produitInsere.Nom & vbCrLf
                        If test Then
                            Return False
                        End If
                    End If
                Else
                    produitInsere.Desactive = True
                    produitEoliaInseree = produitEoliaInseree & produitInsere.Nom & vbCrLf
                    If test Then
                        Return False
                    End If
                End If
            Next
            ' Commits the queued product deletes and the Desactive flags set in the loop.
            db.SubmitChanges()
            If Not test Then
                ' Products blocked by ITK use and by step use are reported in separate paragraphs
                ' of one message box.
                If produitEoliaInseree <> "" Or produitEoliaEtape <> "" Then
                    Dim message As String = ""
                    If produitEoliaInseree <> "" Then
                        message = TraitementChaines.Traduire("Impossible de supprimer produits Nutrilia : ", False, False, "") & vbCrLf & produitEoliaInseree & vbCrLf & TraitementChaines.Traduire("un Road Book au moins travaille avec ces produit Nutrilia !", False, False, "") & vbCrLf
                    End If
                    If produitEoliaEtape <> "" Then
                        message = message & TraitementChaines.Traduire("Impossible de supprimer produits Nutrilia : ", False, False, "") & vbCrLf & produitEoliaEtape & vbCrLf & TraitementChaines.Traduire("une étape de Road Book au moins porte sur ces Produit Nutrilia !", False, False, "")
                    End If
                    FunctionsApplication.MsgBox(message, MsgBoxStyle.OkOnly, Nothing)
                Else
                    FunctionsApplication.MsgBox(TraitementChaines.Traduire("Suppression effectuée !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                End If
            End If
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    Public Function ModificationApportee() As Boolean Implements IViewModel.ModificationApportee
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' True when the working copy differs from the source by EstEgal, meaning there are unsaved
        ' edits.
        Return Not _produitEoliaEnCours.EstEgal(_produitEoliaSource)
    End Function

    Function CreateNewProduitEolia() As ProduitEolia
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Both objects start empty, and the copy is filled from the source so the two begin equal.
        _produitEoliaSource = New ProduitEolia
        _produitEoliaEnCours = New ProduitEolia
        _produitEoliaEnCours.CopyFrom(_produitEoliaSource)
        Return _produitEoliaEnCours
    End Function

    Function OpenProduitEolia(ByVal produitEoliaChoisi As ProduitEolia) As ProduitEolia
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        _produitEoliaEnCours = New ProduitEolia
        ' The chosen object itself becomes the source, so it is updated in place only when a save
        ' runs CopyFrom.
        _produitEoliaSource = produitEoliaChoisi
        _produitEoliaEnCours.CopyFrom(_produitEoliaSource)
        Return _produitEoliaEnCours
    End Function

    Public Function SupprimerTraduction(ByVal codeProduitEolia As Integer) As Boolean Implements IViewModel.SupprimerTraduction
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' Deletes every Traduction row under this code for the table name "PRODUIT_EOLIA", the
            ' same key used when the name is saved on add or modify.
            db.Traduction.DeleteAllOnSubmit(From ar In db.Traduction Where (ar.Code = codeProduitEolia And ar.Nom_table = "PRODUIT_EOLIA"))
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    Public Function GetListeRegions() As List(Of TreeProduitEoliaPays)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' A positive code means the product already exists, so its tree is loaded with the current
        ' links checked; otherwise the full unchecked tree is loaded.
        If _produitEoliaEnCours.Code_produit_eolia > 0 Then
            ' Each tree is loaded separately so source and working copy are distinct instances;
            ' checking a box on the copy leaves the baseline intact for the comparison in
            ' SauvegarderPays.
            _produitEoliaSource.ListeRegion = TreeProduitEoliaPays.ChargeTousRegionByProduit(_produitEoliaEnCours.Code_produit_eolia)
            _produitEoliaEnCours.ListeRegion = TreeProduitEoliaPays.ChargeTousRegionByProduit(_produitEoliaEnCours.Code_produit_eolia)
        Else
            _produitEoliaSource.ListeRegion = TreeProduitEoliaPays.ChargeTousRegion()
            _produitEoliaEnCours.ListeRegion = TreeProduitEoliaPays.ChargeTousRegion()
        End If
        Return _produitEoliaEnCours.ListeRegion
    End Function

End Class
