' Manages one world product (ProduitMondial) for editing, together with its nutrient values and
' its mineral parameters, and persists them through the LINQ to SQL context db. The class keeps
' two versions of each piece of state: an edited copy that the screen changes, and a source
' version used both as the persisted entity and as the baseline for change detection.
' CreateNewProduit or OpenProduit must run first to set both product fields, then
' ChargerListeNutriments fills the nutrient lists. AjouterProduit or ModifierProduit then
' validate, copy the edits onto the source and submit. The transfer region computes colour codes
' and transfer flags for moving products to national lists.
Imports System.Reflection
Imports System.Windows

Public Class ProduitMondialViewModel
    Inherits ProduitCommunViewModel

    ''' <summary>
    ''' Edited copy of the product. It is built by CreateNewProduit or by copying in OpenProduit,
    ''' and every validation, save and delete reads its Code_produit_mondial.
    ''' </summary>
    Private _produitMondialEnCours As ProduitMondial
    ''' <summary>
    ''' Baseline version of the product. After OpenProduit it is the object passed in. On insert it
    ''' is the entity handed to the context. It is compared with the edited copy to detect changes.
    ''' </summary>
    Private _produitMondialSource As ProduitMondial
    Private _nutrimentsEnCours As List(Of NutrimentProduitMondial) ' liste les nutriments du produit courant
    Private _nutrimentsSource As List(Of NutrimentProduitMondial) ' liste les valeurs initiales des nutriments du produit courant pour savoir si une modif a été apportée

#Region "Propriétés"
    ''' <summary>
    ''' Ratio du produit en cours
    ''' </summary>
    ''' <value>
    ''' </value>
    ''' <returns>
    ''' </returns>
    ''' <remarks></remarks>

    Public Overrides ReadOnly Property ProduitEnCours As Object
        Get
            Return _produitMondialEnCours
        End Get
    End Property

#End Region

#Region "Functions"
    ''' <summary>
    ''' Retourne le produit en cours
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetProduitEnCours() As Object
        Return _produitMondialEnCours
    End Function

    ''' <summary>
    ''' Retourne la liste des nutriments en cours
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetListeNutrimentsEnCours() As IList
        Return _nutrimentsEnCours
    End Function

    ''' <summary>
    ''' Retourne le nom du produit en cours
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property NomProduitOrig As String
        Get
            ' The name is always the empty string for a world product; the call only logs the
            ' method entry.
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Retourne la liste des produits mondiaux
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetListeElements(ByVal obsolete As Boolean, _
                                                      Optional ByVal toutesLesMarques As Boolean = False, _
                                                      Optional ByVal inconnu As Boolean = False, _
                                                      Optional ByVal mineraux As Boolean = False) As Object
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim laListe As List(Of ProduitMondial)
            ' A failure is logged and turns into Nothing, so callers must handle a Nothing list as
            ' well as an empty one.
            laListe = BaseRepository.ProduitMondialRepository.GetListeElements(obsolete, toutesLesMarques)
            Return laListe
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ajouter en base un produit mondial
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function AjouterProduit() As Boolean
        ' The product is validated as new (Valider(False)) and its MS nutrient is checked before
        ' anything is written. If either check fails, nothing is written and the method returns
        ' False.
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        '(Validation du nom,Catégorie...)
        If _produitMondialEnCours.Valider(False) AndAlso ValiderNutrimentMS() Then
            ' The product code is generated before the insert, so SauvegarderNutriments and the
            ' translation record can use Code_produit_mondial after the submit.
            _produitMondialEnCours.SetCodeProduit()
            _produitMondialEnCours.Date_creation = DateTime.Now
            _produitMondialEnCours.Statut = 1
            ' The edits are copied onto the source object, and that object is the one inserted.
            ' The edited copy stays detached from the context, while the source becomes the
            ' tracked entity.
            _produitMondialSource.CopyFrom(_produitMondialEnCours)
            db.ProduitMondial.InsertOnSubmit(_produitMondialSource)
            Try
                db.SubmitChanges()
                ' A translation entry is recorded under the type key "PRODUIT_MONDIAL" only for
                ' these three roles; for other users the product is saved without one.
                If EST_RESPONSABLE_NATION Or ADMINISTRATEUR Or DEVELOPPEUR Then
                    TraductionRepository.EnregistreDonneeTraduite(CStr(_produitMondialEnCours.Code_produit_mondial), _produitMondialEnCours.Nom, "PRODUIT_MONDIAL", "")
                End If
                ' The product row has already been submitted at this point, so a False from the
                ' nutrient save does not remove the product.
                If Not SauvegarderNutriments() Then
                    Return False
                End If
                ' Mineral parameters are saved on every successful insert.
                ' SauvegarderParametresMineraux logs its own errors and does not throw, so its
                ' outcome never changes the True returned below.
                SauvegarderParametresMineraux()
            Catch ex As Exception
                Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
                ' Pending inserts and deletes are dropped from the context, so a later
                ' SubmitChanges does not retry the failed insert.
                GestionBase.DiscardInsertsAndDeletes()
                Return False
            End Try
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Valide pour le produit mondial en cours la valeur du nutriment MS
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ValiderNutrimentMS() As Boolean
        ' Checks the nutrient with code 1, which the message below calls MS. It must have a value
        ' unless its row is collapsed. The value must be in 0 to 100, and 0 is accepted only for
        ' category 11. If these checks pass, the rest of the list goes through ValiderNutriments.
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim nutrimentMS As NutrimentProduitMondial
        Dim valMS As Boolean
        valMS = False
        ' SingleOrDefault expects at most one row with code 1 in the current list; two rows with
        ' that code make it throw.
        nutrimentMS = _nutrimentsEnCours.Where(Function(nut) nut.Code_nutriment = 1).Select(Function(nut) nut).SingleOrDefault
        ' A row with Visibility.Collapsed counts as filled even when it has no value, so a hidden
        ' MS does not block saving.
        If Not IsNothing(nutrimentMS.Valeur) Or nutrimentMS.Etat.Visible = Visibility.Collapsed Then
            valMS = True
        End If

        If Not valMS Then
            FunctionsApplication.MsgBox(TraitementChaines.Traduire("Attention, vous devez renseigner une valeur MS non nulle !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Return False
        Else
            ' And binds tighter than Or, so this reads (value = 0 and category not 11) or value <
            ' 0 or value > 100. Example: 0 in category 11 passes, 0 in category 5 fails, 120 fails
            ' everywhere, and 35 passes.
            If nutrimentMS.Valeur = 0 And _produitMondialEnCours.CategorieX.Code_categorie <> 11 Or nutrimentMS.Valeur < 0 _
                Or nutrimentMS.Valeur > 100 Then
                FunctionsApplication.MsgBox(TraitementChaines.Traduire("La valeur MS ne respecte pas les bornes", False, False, "") & " (0 - 100)", MsgBoxStyle.OkOnly, Nothing)
                Return False
            Else
                Return ValiderNutriments(_nutrimentsEnCours)
            End If
        End If

    End Function

    ''' <summary>
    ''' Modifie un produit en base 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ModifierProduit(ByVal produitCalcul As Boolean, _
                                              Optional ByVal produitRation As ProduitCalcul = Nothing, _
                                              Optional ByVal changerNomProduitsCalcul As Boolean = False) As Boolean
        ' Same flow as AjouterProduit, but validation runs with Valider(True), the status becomes
        ' 2, and no insert is queued. SubmitChanges writes whatever the context tracks on the
        ' source object that the edits were copied onto.
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        If _produitMondialEnCours.Valider(True) AndAlso ValiderNutrimentMS() Then
            _produitMondialEnCours.Date_modif = DateTime.Now
            _produitMondialEnCours.Statut = 2
            _produitMondialSource.CopyFrom(_produitMondialEnCours)
            Try
                db.SubmitChanges()
                If EST_RESPONSABLE_NATION Or ADMINISTRATEUR Or DEVELOPPEUR Then
                    TraductionRepository.EnregistreDonneeTraduite(CStr(_produitMondialEnCours.Code_produit_mondial), _produitMondialEnCours.Nom, "PRODUIT_MONDIAL", "")
                End If
                ' Nutrient rows are rewritten only when the current list differs from the
                ' snapshot, which avoids a delete and reinsert when only product fields changed.
                If NutrimentsModifies() Then
                    If Not SauvegarderNutriments() Then
                        Return False
                    End If
                End If
                SauvegarderParametresMineraux()
            Catch ex As Exception
                Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
                ' On failure only pending updates are discarded, unlike the insert path, which
                ' discards inserts and deletes.
                GestionBase.DiscardUpdates()
                Return False
            End Try
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Supprime un produit mondial
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function SupprimerProduit(ByVal listeProduits As IList, Optional ByVal test As Boolean = False) As Boolean
        ' Each selected product is deleted along with its nutrients and mineral parameters.
        ' National products that came from it are detached. A product whose nutrients or
        ' parameters cannot be removed is skipped, and the loop continues.
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            ' suppression des produits mondiaux selectionnés
            For Each prodM As ProduitMondial In listeProduits
                ' The helpers below read the code from _produitMondialEnCours. It is therefore
                ' replaced by a copy of each product in turn, and after the loop it holds the last
                ' product in the list.
                _produitMondialEnCours = New ProduitMondial
                _produitMondialEnCours.CopyFrom(prodM)
                ' SupprimerNutriments submits its own delete right away. The product delete and
                ' the national product updates are only queued, and the single SubmitChanges after
                ' the loop commits them.
                If SupprimerNutriments() Then
                    If SupprimerParametresMineraux() Then
                        db.ProduitMondial.DeleteOnSubmit(prodM)
                        ' National products are detached only when the product itself was queued for
                        ' deletion.
                        Dim codeProduitM As Integer = prodM.Code_produit_mondial
                        'Modif automatique des produits nationaux ayant provenus des produits mondiaux 
                        Dim listeProdsNationaux As List(Of ProduitNational) = (From source In db.ProduitNational Where source.Origine = "M" _
                                                                                   And source.Code_produit_orig = codeProduitM Select source).ToList
                        ' Example: a national product with Origine "M" and Code_produit_orig 42
                        ' becomes Origine "N" with no original code when world product 42 is
                        ' deleted.
                        For Each prod As ProduitNational In listeProdsNationaux
                            prod.Code_produit_orig = Nothing
                            prod.Origine = "N"
                        Next
                    End If
                End If
            Next
            db.SubmitChanges()
            ' The test flag suppresses the confirmation box but leaves the deletion itself
            ' unchanged.
            If Not test Then
                FunctionsApplication.MsgBox(TraitementChaines.Traduire("Suppression effectuée !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            End If
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            ' Queued deletes are dropped. Nutrient deletions already submitted inside
            ' SupprimerNutriments stay committed.
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Charge la liste des nutriments pour le produit mondial en cours
    ''' </summary>
    ''' <param name="visu">indique si on veut juste visualiser le nutriment</param>
    ''' <param name="ajout">indique si on charge pour un ajout d'un produit</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ChargerListeNutriments(Optional ByVal visu As Boolean = False, Optional ByVal ajout As Boolean = False) As Object
        ' Builds one row per nutrient in display order. In add mode every row is empty. Otherwise
        ' each row is a copy of the stored value, or an empty row when the product has none. A
        ' snapshot copy of the list is stored in _nutrimentsSource for NutrimentsModifies.
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim listeNutriments As List(Of Nutriment)

            'Chargement de la liste des nutriments
            listeNutriments = NutrimentRepository.GetListeElementsOrdreAffichage(False)

            'Creation de la liste des nutriments pour un ajout
            If ajout Then
                ' Both lists are replaced before AjouteNutriment runs, because that method appends
                ' to _nutrimentsEnCours.
                _nutrimentsEnCours = New List(Of NutrimentProduitMondial)
                _nutrimentsSource = New List(Of NutrimentProduitMondial)
                For Each nut As Nutriment In listeNutriments
                    AjouteNutriment(nut)
                Next
                For Each nut As NutrimentProduitMondial In _nutrimentsEnCours
                    nut.Etat.EstActive = Not visu
                    ' Nutrients with codes 133 to 136 are always inactive, whatever visu says.
                    If ({133, 134, 135, 136}).Contains(nut.Code_nutriment) Then
                        nut.Etat.EstActive = False
                    End If
                Next
                ' The snapshot holds separate copies, so edits to the current rows do not change
                ' the baseline that NutrimentsModifies compares against.
                For Each nut As NutrimentProduitMondial In _nutrimentsEnCours
                    Dim nutriment As New NutrimentProduitMondial
                    nutriment.CopyFrom(nut)
                    _nutrimentsSource.Add(nutriment)
                Next
                Return _nutrimentsEnCours
            End If

            ' Chargement des nutriments existants de la base pour le produit 
            Dim results = (From nutr In db.NutrimentProduitMondial _
                          Where nutr.Code_produit_mondial = _produitMondialEnCours.Code_produit_mondial _
                          Select nutr).ToList


            ' Example: with display codes 1, 2 and 3 and stored rows for 1 and 3, the list becomes
            ' a copy of 1, a new empty row for 2 and a copy of 3, in that order.
            _nutrimentsSource = New List(Of NutrimentProduitMondial)
            _nutrimentsEnCours = New List(Of NutrimentProduitMondial)
            'Creation de la liste des nutriments pour le produit
            For Each nut As Nutriment In listeNutriments
                Dim code_nutr As Integer = nut.Code_nutriment
                ' Two stored rows with the same nutrient code make SingleOrDefault throw. The
                ' handler then logs the error and returns Nothing.
                Dim nut_pm = (From np In results _
                              Where np.Code_nutriment = code_nutr _
                              Select np).SingleOrDefault
                If Not IsNothing(nut_pm) Then
                    Dim nut_mond = New NutrimentProduitMondial
                    nut_mond.CopyFrom(nut_pm)
                    ' The list holds copies of the entities returned by the query, so edits do not
                    ' change objects tracked by the context.
                    _nutrimentsEnCours.Add(nut_mond)
                Else
                    AjouteNutriment(nut)
                End If
            Next
            For Each nut As NutrimentProduitMondial In _nutrimentsEnCours
                Dim nutriment As New NutrimentProduitMondial
                nutriment.CopyFrom(nut)
                _nutrimentsSource.Add(nutriment)
            Next
            For Each nut As NutrimentProduitMondial In _nutrimentsEnCours
                nut.Etat.EstActive = Not visu
                If ({133, 134, 135, 136}).Contains(nut.Code_nutriment) Then
                    nut.Etat.EstActive = False
                End If
            Next
            Return _nutrimentsEnCours
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Charge la liste des nutriments pour la duplication d'un produit
    ''' </summary>
    ''' <param name="typeProduit">indique le type du produit (mondial)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ChargerListeNutrimentsProduitCopie(ByVal produit As Object, ByVal typeProduit As Location) As Object
        ' Builds the nutrient rows for a duplicate of another product, which may be a farmer,
        ' world, national or regional product. Each nutrient takes its value and Ms flag from the
        ' source product when the source has a matching row. The rows carry the code of the
        ' current world product, and the snapshot list is left empty.
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim listeNutrimentsProduit As IList
            _nutrimentsEnCours = New List(Of NutrimentProduitMondial)
            _nutrimentsSource = New List(Of NutrimentProduitMondial)
            Dim listeNutriments As List(Of Nutriment)
            listeNutriments = NutrimentRepository.GetListeElementsOrdreAffichage(False)

            ' The source nutrients are read from the table matching the product's location.
            ' National rows are limited to CODE_PAYS_BASE, and regional rows to the product's own
            ' region.
            Select Case typeProduit
                Case Location.ELEVEUR  'Produit eleveur
                    listeNutrimentsProduit = NutrimentProduitRepository.GetListeElementsProduit(CType(produit, Produit).Code_produit, _
                                                                               CType(produit, Produit).Code_user, _
                                                                               CType(produit, Produit).Code_region_user)
                Case Location.MONDIAL  ' produit mondial
                    listeNutrimentsProduit = (From nutr In db.NutrimentProduitMondial _
                                          Where nutr.Code_produit_mondial = CType(produit, ProduitMondial).Code_produit_mondial _
                                          Select nutr).ToList
                Case Location.NATIONAL  ' produit national
                    listeNutrimentsProduit = (From nutr In db.NutrimentProduitNational _
                                          Where nutr.Code_produit_national = CType(produit, ProduitNational).Code_produit_national _
                                          And nutr.Code_pays = CODE_PAYS_BASE Select nutr).ToList
                Case Location.REGIONAL ' produit regional
                    listeNutrimentsProduit = (From nutr In db.NutrimentProduitRegional _
                                          Where nutr.Code_produit_regional = CType(produit, ProduitRegional).Code_produit_regional _
                                          And nutr.Code_region = CType(produit, ProduitRegional).Code_region Select nutr).ToList
                Case Else
                    ' An unlisted location leaves this Nothing, so the lookup below throws, and
                    ' the handler returns Nothing.
                    listeNutrimentsProduit = Nothing
            End Select


            For Each nut As Nutriment In listeNutriments
                Dim nutProdDupl = New NutrimentProduitMondial
                Dim nutCode As Integer = nut.Code_nutriment
                ' The rows are matched by Code_nutriment through late binding on Object, because
                ' the four source row types differ.
                Dim nutrimentProduit = (From source In listeNutrimentsProduit.Cast(Of Object)() _
                                        Where source.Code_nutriment = nutCode _
                                        Select source).SingleOrDefault
                nutProdDupl.Code_nutriment = nutCode
                nutProdDupl.NutrimentX = nut
                nutProdDupl.Code_produit_mondial = _produitMondialEnCours.Code_produit_mondial
                ' Active flags are set only for administrators; for other users the rows keep
                ' whatever EstActive their constructor gives.
                If ADMINISTRATEUR Then
                    nutProdDupl.Etat.EstActive = True
                    If ({133, 134, 135, 136}).Contains(nutProdDupl.Code_nutriment) Then
                        nutProdDupl.Etat.EstActive = False
                    End If
                End If
                If Not IsNothing(nutrimentProduit) Then
                    nutProdDupl.Valeur = nutrimentProduit.Valeur
                    nutProdDupl.Ms = nutrimentProduit.Ms
                Else
                    nutProdDupl.Valeur = Nothing
                    nutProdDupl.Ms = False
                End If
                _nutrimentsEnCours.Add(nutProdDupl)
            Next
            Return _nutrimentsEnCours
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Sauvegarde la liste des nutriments du produit mondial
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SauvegarderNutriments() As Boolean
        ' Keeps only visible rows that have a value. Each kept row records in Valeur_precedente
        ' the value held in the snapshot. All stored rows of the product are then replaced by
        ' copies of the kept rows, and the snapshot is refreshed so the list reads as unchanged.
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim listeNutriments As New List(Of NutrimentProduitMondial)
            For Each nut As NutrimentProduitMondial In _nutrimentsEnCours
                If nut.Etat.Visible = Visibility.Visible AndAlso Not IsNothing(nut.Valeur) Then
                    With nut
                        .Code_produit_mondial = _produitMondialEnCours.Code_produit_mondial
                        Dim codeN As Integer = .Code_nutriment
                        ' recuperer dans quelle cellule se trouve la valeur en bd avant de l'effacer
                        Dim nutP As NutrimentProduitMondial = _
                         (From np In _nutrimentsSource _
                         Where np.Code_nutriment = codeN).SingleOrDefault
                        ' A nutrient absent from the snapshot, such as one newly filled, gets no
                        ' previous value.
                        If Not IsNothing(nutP) Then
                            .Valeur_precedente = nutP.Valeur
                        Else
                            .Valeur_precedente = Nothing
                        End If
                    End With
                    listeNutriments.Add(nut)
                End If
            Next
            ' supprimer d'abord tous les nutriments du produit mondial courant
            db.NutrimentProduitMondial.DeleteAllOnSubmit(From np In db.NutrimentProduitMondial Where np.Code_produit_mondial = _produitMondialEnCours.Code_produit_mondial)
            ' The old rows are removed in their own submit before the inserts, so the new rows
            ' with the same codes do not collide with rows still present.
            db.SubmitChanges()
            ' rentrer la liste des nutriments du produit mondial
            For Each nut As NutrimentProduitMondial In listeNutriments
                ' Copies are inserted with status 1, which leaves the in-memory rows on screen
                ' untracked by the context.
                If Not IsNothing(nut.Valeur) Then
                    nut.Statut = 1
                    Dim nutriment As New NutrimentProduitMondial
                    nutriment.CopyFrom(nut)
                    db.NutrimentProduitMondial.InsertOnSubmit(nutriment)
                End If
            Next
            db.SubmitChanges()
            _nutrimentsSource.Clear()
            For Each nut As NutrimentProduitMondial In _nutrimentsEnCours
                Dim nutriment As New NutrimentProduitMondial
                nutriment.CopyFrom(nut)
                _nutrimentsSource.Add(nutriment)
            Next

            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            ' If the insert submit fails, the delete has already been committed, and only the
            ' pending inserts are discarded.
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Supprime les nutriments du produit mondial en cours
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SupprimerNutriments() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            ' Deletes every nutrient row of the current product and commits immediately; a product
            ' with no rows still returns True.
            db.NutrimentProduitMondial.DeleteAllOnSubmit(From ar In db.NutrimentProduitMondial Where ar.Code_produit_mondial = _produitMondialEnCours.Code_produit_mondial)
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Supprime les objectifs et les types fourrages du produit mondial en cours
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SupprimerParametresMineraux() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            ' Objectives are removed before forage types. If the objectives step reports failure,
            ' the forage types are not attempted.
            If Not ParametresMineralRepository.SupprimerObjectifsProduitMondial(_produitMondialEnCours.Code_produit_mondial) Then
                Return False
            End If
            Return ParametresMineralRepository.SupprimerTypesFourrageProduitMondial(_produitMondialEnCours.Code_produit_mondial)
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Créer un nouveau produit mondial
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function CreateNewProduit() As Object
        ' Both product versions start with brand code 0 and the same brand object. EstClassEgal
        ' therefore sees no difference from the brand alone, and AjouterProduit has a source
        ' object to copy into.
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        _produitMondialEnCours = New ProduitMondial
        _produitMondialSource = New ProduitMondial
        Dim marque As Marque = (From source In db.Marque Where source.Code_marque = 0 Select source).SingleOrDefault
        _produitMondialEnCours.Code_marque = 0
        _produitMondialEnCours.MarqueX = marque
        _produitMondialSource.Code_marque = 0
        _produitMondialSource.MarqueX = marque
        Return _produitMondialEnCours
    End Function

    ''' <summary>
    ''' Ouvre le produit sélectionné
    ''' </summary>
    ''' <param name="produitChoisi"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OpenProduit(ByVal produitChoisi As Object) As Object
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' The chosen object becomes the source. The edited version is a fresh copy, so edits stay
        ' off the chosen object until a save copies them back.
        _produitMondialEnCours = New ProduitMondial
        _produitMondialSource = produitChoisi
        _produitMondialEnCours.CopyFrom(_produitMondialSource)
        Return _produitMondialEnCours

    End Function

    ''' <summary>
    ''' Indique si les valeurs des nutriments ont été modifiées pour le produit mondial en cours
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function NutrimentsModifies() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' With no snapshot loaded, the nutrients always count as unchanged.
        If Not IsNothing(_nutrimentsSource) Then
            If Not EstListesEgales(_nutrimentsEnCours, _nutrimentsSource) Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Indique si le produit possède des modifs à sauvegarder
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ModificationApportee() As Boolean
        ' Checks nutrients first, then mineral parameters, then the product's own fields, and
        ' stops at the first difference found.
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        If NutrimentsModifies() Then
            Return True
        ElseIf ParametresMineralModifies() Then
            Return True
        Else
            Return Not EstClassEgal(_produitMondialEnCours, _produitMondialSource)
        End If
    End Function

    ''' <summary>
    ''' Iddique si les Paramètres Minéraux du produit courant ont été modifiés
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ParametresMineralModifies() As Boolean
        ' Only products of a mineral type are compared. Each list counts as changed when both are
        ' set and differ, or when only the current one is set. Example: current objectives set and
        ' source objectives Nothing gives True, while current Nothing gives False whatever the
        ' source holds.
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        If _produitMondialEnCours.EstUnTypeMineral Then
            If Not IsNothing(_produitMondialEnCours.ListeObjectifs) AndAlso Not IsNothing(_produitMondialSource.ListeObjectifs) Then
                If Not EstListesEgales(_produitMondialEnCours.ListeObjectifs, _produitMondialSource.ListeObjectifs) Then
                    Return True
                End If
            ElseIf Not IsNothing(_produitMondialEnCours.ListeObjectifs) Then
                Return True
            End If
            If Not IsNothing(_produitMondialEnCours.ListeTypesFourrages) AndAlso Not IsNothing(_produitMondialSource.ListeTypesFourrages) Then
                If Not EstListesEgales(_produitMondialEnCours.ListeTypesFourrages, _produitMondialSource.ListeTypesFourrages) Then
                    Return True
                End If
            ElseIf Not IsNothing(_produitMondialEnCours.ListeTypesFourrages) Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Ajoute un nutriment au produit mondial en cours
    ''' </summary>
    ''' <param name="nutriment">objet Nutriment</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function AjouteNutriment(ByVal nutriment As Nutriment) As Object
        ' Appends an empty row to _nutrimentsEnCours, which must already exist. NutrimentX is
        ' fetched again by code rather than taken from the argument. The whole list is returned,
        ' not the new row.
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim nut As New NutrimentProduitMondial With {.Code_produit_mondial = _produitMondialEnCours.Code_produit_mondial,
                                                         .Code_nutriment = nutriment.Code_nutriment,
                                                         .NutrimentX = NutrimentRepository.GetElementByCode(nutriment.Code_nutriment),
                                                         .Ms = False,
                                                         .Valeur = Nothing}
            _nutrimentsEnCours.Add(nut)
            Return _nutrimentsEnCours
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
            Return Nothing
        End Try
    End Function

    Public Overrides ReadOnly Property CodeProduit As Integer
        Get
            ' The property reads the code through late binding on the Object returned by
            ' ProduitEnCours.
            Return ProduitEnCours.Code_produit_mondial
        End Get
    End Property

#End Region

#Region "Transferts de ration"

    ''' <summary>
    ''' Charge la liste des produits mondiaux pour le transfert, coche s'ils ont déjà été transférés
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ChargerListeProduits(Optional ByVal listeProduitsTransferes As IList = Nothing, _
                                                   Optional ByVal codeRegion As Integer = 0, _
                                                   Optional ByVal toutesLesMarques As Boolean = False) As Object
        ' Every product gets Couleur 1. EstTransfere is True when the given list holds an entry
        ' with the same Code_produit_mondial, matched by late binding. Without a list, every
        ' product is marked not transferred.
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            ' Chargement de la liste des produits mondiaux
            Dim listeProduitsMond As List(Of ProduitMondial) = BaseRepository.ProduitMondialRepository.GetListeElements(False, toutesLesMarques)
            For Each produit As ProduitMondial In listeProduitsMond
                produit.Couleur = 1
                If Not IsNothing(listeProduitsTransferes) Then
                    Dim codeProduitM As Integer = produit.Code_produit_mondial
                    Dim prodACocher As ProduitMondial = listeProduitsTransferes.Cast(Of Object).Where(Function(source) source.Code_produit_mondial = codeProduitM) _
                        .Select(Function(source) source).FirstOrDefault
                    If Not IsNothing(prodACocher) Then
                        produit.EstTransfere = True
                    Else
                        produit.EstTransfere = False
                    End If
                Else
                    produit.EstTransfere = False
                End If
            Next
            Return listeProduitsMond
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Charge la couleur pour les produits sources déjà transférés (origine 'M')
    ''' </summary>
    ''' <param name="source">produit source</param>
    ''' <param name="destination">produit de destination</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ChargerCouleurSource(ByVal source As IList, ByVal destination As IList) As IList
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Couleur is 1 when a national product in the destination has this product as its
        ' original, and 2 otherwise. Example: code 7 with a national product whose
        ' Code_produit_orig is 7 gives 1. Entries that are not ProduitNational are ignored.
        For Each produitS As ProduitMondial In source
            Dim estDejaTransfere As Boolean = False
            If Not IsNothing(destination) Then
                For Each proNatO As Object In destination
                    If TypeOf proNatO Is ProduitNational Then
                        If CType(proNatO, ProduitNational).Code_produit_orig = produitS.Code_produit_mondial Then
                            estDejaTransfere = True
                            Exit For
                        End If
                    End If
                Next
            End If
            If estDejaTransfere Then
                produitS.Couleur = 1
            Else
                produitS.Couleur = 2
            End If
        Next
        Return source
    End Function

    ''' <summary>
    ''' Charge la liste des nutriments pour le transfert de ration
    ''' </summary>
    ''' <param name="produit">indique le produit sélectionné</param>
    ''' <param name="association">indique le nom de l'intervenant qui gère le nutriment du manger</param>
    ''' <param name="listeNutrimentsSource">indique la liste des nutriments du manger</param>
    ''' <param name="onForce">indique si les valeurs du produit sont pour rafraichir la liste</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ChargerNutrimentsProduit(ByVal produit As Object, _
                                                       Optional ByVal association As String = "", _
                                                       Optional ByVal listeNutrimentsSource As IList = Nothing, _
                                                       Optional ByVal onForce As Boolean = False) As Object
        ' The transfer list is built once per product and reused on later calls unless onForce is
        ' set. The association step then runs on every call, whether the list was rebuilt or
        ' reused.
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim produittransfert As ProduitMondial = produit
        If IsNothing(produittransfert.ListeNutrimentsTransfert) Or onForce Then
            Dim lesNutrimentsTransfert = (From source In db.NutrimentProduitMondial _
                                          Where source.Code_produit_mondial = produittransfert.Code_produit_mondial _
                                          Select source).ToList
            Dim listeNutriments As List(Of Nutriment) = NutrimentRepository.GetListeElementsOrdreAffichage(False)
            produittransfert.ListeNutrimentsTransfert = New List(Of Nutriment)
            For Each nut As Nutriment In listeNutriments
                Dim codeN As Integer = nut.Code_nutriment
                Dim nutrimentSource As NutrimentProduitMondial = (From source In lesNutrimentsTransfert _
                          Where source.Code_nutriment = codeN _
                          Select source).SingleOrDefault
                If Not IsNothing(nutrimentSource) Then
                    ' When the product has no stored row, Gere_par and Valeur are cleared but Ms
                    ' keeps the value the repository object already had.
                    nut.Valeur = nutrimentSource.Valeur
                    nut.Ms = nutrimentSource.Ms
                Else
                    nut.Gere_par = Nothing
                    nut.Valeur = Nothing
                End If
                nut.Couleur = 1
                nut.CouleurValeur = 1
                ' ValeurSource and MsSource keep the product's own values. CopierValeursNutriments
                ' restores Valeur and Ms from them after the association step has overwritten
                ' them.
                nut.ValeurSource = nut.Valeur
                nut.MsSource = nut.Ms
                nut = CloneObjet(nut)
                produittransfert.ListeNutrimentsTransfert.Add(nut)
            Next
        End If

        If association <> "" Then
            If Not IsNothing(produittransfert.ListeNutrimentsTransfert) Then
                For Each nutriment As Nutriment In produittransfert.ListeNutrimentsTransfert
                    Dim codeNutriment As Integer = nutriment.Code_nutriment
                    'en propriété des nutriments je stocke le nom de l'intervenant qui gère le nutriment (exemple : éleveur, national...)
                    nutriment.Gere_par = association
                    If Not IsNothing(listeNutrimentsSource) Then
                        ' Every entry takes the manager name. When a source list is given, the
                        ' values come from its row with the same code. If there is no matching
                        ' row, the value is cleared and the Ms flag is kept.
                        Dim nutrimentSource = (From nutrimentSource1 In listeNutrimentsSource.Cast(Of Object) Where nutrimentSource1.Code_nutriment = codeNutriment).SingleOrDefault
                        If Not IsNothing(nutrimentSource) Then
                            nutriment.Valeur = nutrimentSource.Valeur
                            nutriment.Ms = nutrimentSource.Ms
                        Else
                            nutriment.Valeur = Nothing
                        End If
                    End If
                Next
            End If
        End If
        Return produittransfert
    End Function

    ''' <summary>
    ''' Retourne la liste des nutriments d'origine avec la valeur d'origine
    ''' </summary>
    ''' <param name="source">produit source</param>
    ''' <param name="destination">produit destination</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function CopierValeursNutriments(ByVal source As Object, ByVal destination As Object) As IList
        ' Acts only when the destination is a national product, and otherwise returns the source
        ' list untouched. Each nutrient is reset to its own source values. Then, for each nutrient
        ' the destination also has, it sets the destination colour, the manager code and, in some
        ' cases, the value shown.
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim prodM As ProduitMondial = source
        Dim prodNDest As ProduitNational
        Dim estDejaTransfere As Boolean
        If TypeOf destination Is ProduitNational Then
            prodNDest = destination
            estDejaTransfere = False
            ' The product counts as already transferred when the national product's original code
            ' equals this product's code.
            If prodNDest.Code_produit_orig = prodM.Code_produit_mondial Then
                estDejaTransfere = True
            End If
            For Each prod As Nutriment In prodM.ListeNutrimentsTransfert
                prod.CouleurValeur = 1
                prod.Valeur = prod.ValeurSource
                prod.Ms = prod.MsSource
                If Not IsNothing(prodNDest.ListeNutrimentsTransfert) Then
                    Dim code_n = prod.Code_nutriment
                    Dim nutDest As Nutriment = (From nutTr In prodNDest.ListeNutrimentsTransfert Where nutTr.Code_nutriment = code_n Select nutTr).SingleOrDefault
                    If Not IsNothing(nutDest) Then
                        prod.ValeurDestination = nutDest.Valeur
                        prod.MsDestination = nutDest.Ms
                        ' AndAlso binds tighter than OrElse. The branch is therefore taken when
                        ' the product is not yet transferred, or when the destination row is
                        ' managed by someone other than "M".
                        If Not estDejaTransfere OrElse Not IsNothing(nutDest.Gere_par) AndAlso nutDest.Gere_par <> "M" Then
                            ' Not yet transferred always ends in colour 3 with manager "M". For a
                            ' transferred product whose row is managed elsewhere, such as "N" with
                            ' 12 against a source of 10, the row shows 12, gets CouleurValeur 3
                            ' and keeps "N". When both values are empty, it gets colour 1 and "M".
                            If (IsNothing(nutDest.Valeur) AndAlso IsNothing(prod.ValeurSource)) And estDejaTransfere Then
                                prod.CouleurDestination = 1
                                prod.Gere_par = "M"
                            Else
                                prod.CouleurDestination = 3
                                If estDejaTransfere Then
                                    prod.Valeur = nutDest.Valeur
                                    prod.Ms = nutDest.Ms
                                    prod.CouleurValeur = 3
                                    prod.Gere_par = nutDest.Gere_par
                                Else
                                    prod.Gere_par = "M"
                                End If
                            End If
                        ElseIf IsNothing(nutDest.Valeur) And Not IsNothing(prod.ValeurSource) Then
                            prod.CouleurDestination = 3
                            prod.Gere_par = "M"
                        Else
                            prod.CouleurDestination = 1
                            prod.Gere_par = "M"
                        End If
                    End If
                End If
            Next
        End If
        Return prodM.ListeNutrimentsTransfert
    End Function


    ''' <summary>
    ''' Charge la couleur des produits de destination
    ''' </summary>
    ''' <param name="source">liste des produits source</param>
    ''' <param name="listeDestinations">liste des produits destination</param>
    ''' <param name="locationSource">indique d'où viennent les produits sources</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ChargerCouleurProduitsDestination(ByVal source As IList, ByRef listeDestinations As IList, ByVal locationSource As Location) As IList
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        If Not IsNothing(listeDestinations) Then
            'Methode pour attribuer les couleurs pour les produits 
            listeDestinations = ChargerCouleurDestination(listeDestinations, locationSource)
            If Not IsNothing(source) Then
                For Each elmt In listeDestinations
                    ' When a source list is given, each destination's Couleur is set to 1 here, so
                    ' its final colour is 1 or 4.
                    CType(elmt, ProduitMondial).Couleur = 1 'Pour mettre couleur par defaut du produit 
                    'Si la source est un produit national on verifie si les noms des produits de destination correspondent aux noms des produits nationaux cochés 
                    'et on le met en couleur code 4 
                    Select Case locationSource
                        ' Only national sources are compared, by exact name. Example: a
                        ' destination named "Foin" and a checked national product "Foin" gives
                        ' Couleur 4, while "foin" would stay 1.
                        Case Location.NATIONAL
                            For Each prodN As ProduitNational In source
                                If TypeOf elmt Is ProduitMondial Then
                                    If CType(elmt, ProduitMondial).Nom = prodN.Nom Then
                                        CType(elmt, ProduitMondial).Couleur = 4
                                    End If
                                End If
                            Next
                    End Select
                Next
            End If
        End If
        Return listeDestinations
    End Function

#End Region

#Region "Paramètres minéraux"
    ''' <summary>
    ''' Charge la liste des types fourrages pour le produit mondial en cours
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub ChargerListeTypesFourrages()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            ' The repository is called twice rather than copying, so the source and the edited
            ' product hold separate lists that ParametresMineralModifies can compare. Both lists
            ' are loaded with the source's code.
            _produitMondialSource.ListeTypesFourrages = ParametresMineralRepository.ChargerListeTypesFourragesProduitMondial(_produitMondialSource.Code_produit_mondial)
            _produitMondialEnCours.ListeTypesFourrages = ParametresMineralRepository.ChargerListeTypesFourragesProduitMondial(_produitMondialSource.Code_produit_mondial)
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Charge la liste des objectifs minéraux pour le produit mondial en cours
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub ChargerListeObjectifsMineraux()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            ' Objectives are loaded the same way, as two separate lists, so edits to the edited
            ' product's list never alter the baseline.
            _produitMondialSource.ListeObjectifs = ParametresMineralRepository.ChargerListeObjectifsMinerauxProduitMondial(_produitMondialSource.Code_produit_mondial)
            _produitMondialEnCours.ListeObjectifs = ParametresMineralRepository.ChargerListeObjectifsMinerauxProduitMondial(_produitMondialSource.Code_produit_mondial)
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Sauvegarde les objectifs minéraux ainsi que les types fourrages pour le produit mondial en cours
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SauvegarderParametresMineraux()
        ' A product that is not a mineral type is saved with empty lists, which replaces any
        ' stored objectives and forage types. Afterwards the source lists are rebuilt from
        ' CloneObjet copies, so ParametresMineralModifies reports no change right after a save.
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            If Not _produitMondialEnCours.EstUnTypeMineral Then
                _produitMondialEnCours.ListeObjectifs = New List(Of ObjectifMineral)
                _produitMondialEnCours.ListeTypesFourrages = New List(Of TypeFourrage)
            End If
            ParametresMineralRepository.SauvegarderObjectifsProduitMondial(_produitMondialEnCours.ListeObjectifs, _produitMondialEnCours.Code_produit_mondial)
            ParametresMineralRepository.SauvegarderTypesFourragesProduitMondial(_produitMondialEnCours.ListeTypesFourrages, _produitMondialEnCours.Code_produit_mondial)
            If Not IsNothing(_produitMondialEnCours.ListeTypesFourrages) Then
                _produitMondialSource.ListeTypesFourrages.Clear()
                _produitMondialSource.ListeTypesFourrages = New List(Of TypeFourrage)
                For Each value In _produitMondialEnCours.ListeTypesFourrages
                    Dim val As TypeFourrage = CloneObjet(value)
                    _produitMondialSource.ListeTypesFourrages.Add(val)
                Next
            End If
            If Not IsNothing(_produitMondialEnCours.ListeObjectifs) Then
                _produitMondialSource.ListeObjectifs.Clear()
                _produitMondialSource.ListeObjectifs = New List(Of ObjectifMineral)
                For Each value In _produitMondialEnCours.ListeObjectifs
                    Dim val As ObjectifMineral = CloneObjet(value)
                    _produitMondialSource.ListeObjectifs.Add(val)
                Next
            End If
        Catch ex As Exception
            ' Errors are only logged, not rethrown, so AjouterProduit and ModifierProduit still
            ' return True when this step fails.
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
        End Try
    End Sub

#End Region

End Class
