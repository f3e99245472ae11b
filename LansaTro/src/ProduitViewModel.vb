' Edits one product at a time through a working copy (_produitEnCours) and a snapshot
' (_produitSource), with matching working and snapshot lists of nutrient values. Change checks
' compare each pair, DiscardChanges copies the snapshot over the working copy, and AjouterProduit
' or ModifierProduit copy the working copy over the snapshot before writing through the LINQ data
' context; deletion, archiving and renaming use raw SQL. Once SetRationEnCours supplies a ration,
' the nutrient methods switch to ration-level lists and prices also reach that ration's
' calculation rows. OpenProduit or CreateNewProduit comes first, then nutrient and price loading,
' then a save or a discard.
Imports System.Reflection
Imports System.Windows
Imports LansaTro.BaseRepository
Imports System.Data.Linq.SqlClient


''' <summary>
''' Class ProduitViewModel.
''' </summary>
Public Class ProduitViewModel
    Inherits ProduitCommunViewModel

#Region "Variables"

    ''' <summary>
    ''' The produit en cours
    ''' </summary>
    Private _produitEnCours As Produit

    ''' <summary>
    ''' The produit source
    ''' </summary>
    Private _produitSource As Produit

    ''' <summary>
    ''' The nutriments en cours
    ''' </summary>
    Private _nutrimentsEnCours As List(Of NutrimentProduit)

    ''' <summary>
    ''' The nutriments source
    ''' </summary>
    Private _nutrimentsSource As List(Of NutrimentProduit)

    ''' <summary>
    ''' The nutriments ration en cours
    ''' </summary>
    Private _nutrimentsRationEnCours As List(Of NutrimentsRationEnCours)

    ''' <summary>
    ''' The nutriments ration source
    ''' </summary>
    Private _nutrimentsRationSource As List(Of NutrimentsRationEnCours)

    ''' <summary>
    ''' The ration en cours
    ''' </summary>
    Private RationEnCours As Ration

    ''' <summary>
    ''' Indicates whether a price is calculated in a ration or not
    ''' </summary>
    Private _prixProduitCalcul As Boolean = False
#End Region

#Region "Propriétés"
    ''' <summary>
    ''' Le produit en cours
    ''' </summary>
    Public Overrides ReadOnly Property ProduitEnCours As Object
        Get
            ' Typed Object to match the base class, so callers that read members such as
            ' Code_produit through this property, as the mineral-parameter methods below do, rely
            ' on late binding. It returns the same instance as GetProduitEnCours.
            Return _produitEnCours
        End Get
    End Property

    ''' <summary>
    ''' Le produit source
    ''' </summary>
    Public Overrides ReadOnly Property ProduitSource As Object
        Get
            ' The snapshot that DiscardChanges restores from and that the save methods overwrite
            ' from the working copy. After OpenProduit it is the very object the caller passed in,
            ' not a copy of it.
            Return _produitSource
        End Get
    End Property

    ''' <summary>
    ''' Retourner le produit en cours
    ''' </summary>
    Public Overrides Function GetProduitEnCours() As Object
        Return _produitEnCours
    End Function

    ''' <summary>
    ''' Retourner la liste des nutriments en cours
    ''' </summary>
    Public Overrides Function GetListeNutrimentsEnCours() As IList
        ' Returns the product-level list only. While a ration is set, the edited values live in
        ' _nutrimentsRationEnCours, and this list may be Nothing or left over from an earlier
        ' load.
        Return _nutrimentsEnCours
    End Function

    ''' <summary>
    ''' Lire la legende d'un produit
    ''' </summary>
    ''' <value>The nom produit orig.</value>
    ''' <returns>System.String.</returns>
    Public Overrides ReadOnly Property NomProduitOrig As String
        Get
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

            ' Only origins N, M and R have a source record whose name can be shown. Any other
            ' origin, such as the T set by ModifierProduit or ArchiverProduitSQL, yields an empty
            ' caption.
            If _produitEnCours.Origine <> "N" And _produitEnCours.Origine <> "M" And _produitEnCours.Origine <> "R" Then
                Return ""
            End If

            ''''''Cas où le produit provient d'une base produit entité dont on ne connaît pas la région
            If _produitEnCours.Origine = "M" Then
                ' The world-level record is matched on the product code alone, with no entity
                ' filter. SingleOrDefault yields Nothing when no row matches, and that case
                ' returns an empty caption.
                Dim prodMondial = (From source In Declarations.db.ProduitMondial
                              Where source.Code_produit_mondial = _produitEnCours.Code_produit_orig
                              Select source).SingleOrDefault
                If IsNothing(prodMondial) Then Return ""
                ' The prefix goes through Traduire before the source name is appended, so the
                ' label is the translated "Produit mondial : " followed by the matched record's
                ' Nom.
                Return Traduire("Produit mondial : ") + prodMondial.Nom

            End If

            If _produitEnCours.Origine = "N" Then
                ' National records are keyed by both the product code and Code_entite_orig, which
                ' is matched against Code_pays, so the same product code under another country
                ' does not match.
                Dim prodNational = (From source In Declarations.db.ProduitNational
                                     Where source.Code_produit_national = _produitEnCours.Code_produit_orig And source.Code_pays = _produitEnCours.Code_entite_orig
                                     Select source).SingleOrDefault
                If IsNothing(prodNational) Then Return ""
                Return Traduire("Produit national : ") + prodNational.Nom

            End If

            ' Reached only for origin R. Code_entite_orig is passed to the regional repository as
            ' the second key, next to the product code.
            Dim prodRegional = ProduitRegionalRepository.GetElementByCode(_produitEnCours.Code_produit_orig, _produitEnCours.Code_entite_orig)
            If IsNothing(prodRegional) Then
                Return ""
            End If

            Return Traduire("Produit client : ") + prodRegional.Nom
        End Get
    End Property

    ''' <summary>
    ''' Charger la liste de type de fourrages
    ''' </summary>
    Public Overrides Sub ChargerListeTypesFourrages()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try

            ' The snapshot and the working copy each get the result of their own repository call,
            ' both keyed on the snapshot's product, user and region codes. ProduitSource must
            ' therefore be set, by OpenProduit or CreateNewProduit, before this runs.
            CType(ProduitSource, ProduitCommun).ListeTypesFourrages = ParametresMineralRepository.ChargerListeTypesFourragesProduit(ProduitSource.Code_produit, ProduitSource.Code_user, ProduitSource.Code_region_user)
            CType(ProduitEnCours, ProduitCommun).ListeTypesFourrages = ParametresMineralRepository.ChargerListeTypesFourragesProduit(ProduitSource.Code_produit, ProduitSource.Code_user, ProduitSource.Code_region_user)

        Catch ex As Exception
            ' The error is logged and swallowed, so either list may be left unset and the caller
            ' gets no failure signal.
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Charger la liste d'objectifs minéraux 
    ''' </summary>
    Public Overrides Sub ChargerListeObjectifsMineraux()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Try
            ' Follows the same pattern as ChargerListeTypesFourrages: two separate loads keyed on
            ' the snapshot's codes. ParametresMineralModifies later compares the two objective
            ' lists to detect edits.
            CType(ProduitSource, ProduitCommun).ListeObjectifs = ParametresMineralRepository.ChargerListeObjectifsMinerauxProduit(ProduitSource.Code_produit, ProduitSource.Code_user, ProduitSource.Code_region_user)
            CType(ProduitEnCours, ProduitCommun).ListeObjectifs = ParametresMineralRepository.ChargerListeObjectifsMinerauxProduit(ProduitSource.Code_produit, ProduitSource.Code_user, ProduitSource.Code_region_user)

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

#End Region

#Region "Méthodes"
    ''' <summary>
    ''' Obtenir la liste des produits
    ''' </summary>
    ''' <param name="obsolete">if set to <c>true</c> [obsolete].</param>
    ''' <param name="toutesLesMarques">if set to <c>true</c> [toutes les marques].</param>
    ''' <returns>Liste (de produits)</returns>
    Public Overrides Function GetListeElements(obsolete As Boolean, Optional toutesLesMarques As Boolean = False, Optional inconnu As Boolean = False, Optional mineraux As Boolean = False) As Object
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Try
            ' Passes all four filters straight to the repository. The Catch below turns any
            ' exception into a Nothing result, so callers must handle Nothing rather than expect
            ' an empty list.
            Dim listeProduits As List(Of Produit) = ProduitRepository.GetListeElements(obsolete, toutesLesMarques, inconnu, mineraux)
            Return listeProduits

        Catch Ex As Exception
            Logger.ErrorMessage(Ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Obtenir la liste des produits sans regional
    ''' </summary>
    ''' <returns>Liste (de produits)</returns>
    Public Function GetListeElementsSansRegional(Optional toutesLesMarques As Boolean = False) As Object
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Try
            ' A thin wrapper with the same error contract: the exception is logged and the result
            ' is Nothing.
            Return ProduitRepository.GetListeElementsSansRegional(toutesLesMarques)

        Catch Ex As Exception
            Logger.ErrorMessage(Ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Retourner le produit par code
    ''' </summary>
    ''' <param name="codeProduit">le code du produit</param>
    ''' <returns>le produit.</returns>
    Public Shared Function GetElementByCode(codeProduit As Integer, Optional codeUser As Integer = -1, Optional codeRegion As Integer = -1) As Produit
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Try
            ' A negative user or region code, including the default -1, falls back to the base
            ' technician or base region. So GetElementByCode(12) looks up product 12 for
            ' CODE_TECHNICIEN_BASE and CODE_REGION_BASE.
            If codeUser < 0 Then codeUser = Declarations.CODE_TECHNICIEN_BASE
            If codeRegion < 0 Then codeRegion = Declarations.CODE_REGION_BASE

            ' The three codes together select one row. SingleOrDefault returns Nothing when there
            ' is no match, and any exception, including one raised by a multiple match, is caught
            ' and also returns Nothing.
            Dim prod = (From source In Declarations.db.Produit
                                Where source.Code_produit = codeProduit And source.Code_user = codeUser And source.Code_region_user = codeRegion
                            Select source).SingleOrDefault

            Return prod

        Catch Ex As Exception
            Logger.ErrorMessage(Ex, MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Charger la liste de produits dont au moins un nutriment est imposé
    ''' </summary>
    ''' <returns>Liste (de produits).</returns>
    Public Overrides Function ChargerListeElementNutrimentsImpose(obsolete As Boolean, Optional toutesLesMarques As Boolean = False) As List(Of Produit)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Try
            ' Candidate products come from the repository. Each one is returned when it has fewer
            ' active nutrient rows than its category expects, or when any nutrient listed for its
            ' category is missing from its rows.
            Dim listeProduit = ProduitRepository.ChargerListeElementNutrimentsImpose(obsolete, toutesLesMarques)
            Dim listeNutrimentsProduits = NutrimentProduitRepository.GetListeElementsActives
            Dim listeCategories As List(Of Categorie) = CategorieViewModel.GetListeElements()
            ' Sorting by code makes Last the highest category code, so the loop below creates one
            ' counter slot for each code from 0 up to it. For example, categories 2, 5 and 9 give
            ' ten slots, and slots with no category stay 0.
            Dim listeCatSorted As List(Of Categorie) = listeCategories.OrderBy(Function(x) x.Code_categorie).ToList
            Dim listeNutrimentsCat As New List(Of Integer)
            Dim q As Integer
            For q = 0 To listeCatSorted.Last.Code_categorie
                listeNutrimentsCat.Add(0)
            Next
            For Each cat In listeCatSorted
                ' Fills each category's slot with the number of nutrients that category expects.
                ' The slot is then indexed directly by a product's Code_categorie.
                listeNutrimentsCat(cat.Code_categorie) = NutrimentCategorieRepository.GetQuantiteNutrimentsByCodeCategorie(cat.Code_categorie)
            Next
            Dim listeNutrimentCategorie = NutrimentCategorieRepository.GetQuantiteNutriments
            Dim listeRetour As New List(Of Produit)
            For Each produit In listeProduit
                ' Counts the active nutrient rows that share this product's code. The join is on
                ' Code_produit alone, so user and region codes play no part in the count.
                Dim quantite = (From qte In listeProduit
                                Join nutr In listeNutrimentsProduits
                                    On qte.Code_produit Equals nutr.Code_produit
                                Where qte.Code_produit = produit.Code_produit).Count        'Determiner le nombre de nutriments imposés
                ' Example: with a category slot of 8, a product with 6 rows is returned at once. A
                ' product with 8 or more rows goes through the nutrient-by-nutrient check in the
                ' Else branch.
                If quantite < listeNutrimentsCat(produit.Code_categorie) Then           'Comparer à ceux de la catégorie
                    listeRetour.Add(produit)
                Else
                    ' The nutrients expected for the product's category, ordered by nutrient code.
                    ' Each one is searched for among the product's own rows.
                    Dim listeNutrCategorie = (From source In listeNutrimentCategorie Where source.Code_categorie = produit.Code_categorie Select source Order By source.Code_nutriment).ToList
                    Dim listeNutrimentsProduit As New List(Of NutrimentProduit)
                    For Each nutr In listeNutrimentsProduits
                        If nutr.Code_produit = produit.Code_produit Then listeNutrimentsProduit.Add(nutr)
                    Next
                    For Each nutrCateg In listeNutrCategorie
                        Dim trouve As Boolean = False
                        For Each nutrProduit In listeNutrimentsProduit
                            If nutrCateg.Code_nutriment = nutrProduit.Code_nutriment Then
                                trouve = True
                                ' A matched row is removed so that one product row can satisfy
                                ' only one category entry. The loop exits right after the removal,
                                ' so enumeration does not continue over the changed list.
                                listeNutrimentsProduit.Remove(nutrProduit)
                                Exit For
                            End If
                        Next
                        ' The first category nutrient with no matching row adds the product and
                        ' stops checking it, so each pass of the outer loop adds a product at most
                        ' once.
                        If trouve = False Then                              'Un des nutriments de la catégorie n'est pas imposé
                            listeRetour.Add(produit)
                            Exit For
                        End If
                    Next
                End If
            Next
            ' Products whose rows cover every nutrient of their category are not in the result.
            Return listeRetour

        Catch Ex As Exception
            Logger.ErrorMessage(Ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Redonner les valeurs d'origine après modification
    ''' </summary>
    Public Overrides Sub DiscardChanges()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Try
            ' Restores the working product from the snapshot, field by field through CopyFrom.
            _produitEnCours.CopyFrom(_produitSource)
            ' Submits the data context's pending changes right after the restore. If this throws,
            ' the Catch discards pending inserts and deletes.
            Declarations.db.SubmitChanges()
            ' The product nutrient list is rebuilt only when both lists exist. The working list is
            ' emptied and refilled with new NutrimentProduit objects filled from each snapshot
            ' item, so later edits land on those new objects. The ration-level lists are not
            ' restored here.
            If Not IsNothing(_nutrimentsSource) And Not IsNothing(_nutrimentsEnCours) Then
                _nutrimentsEnCours.Clear()
                For Each elt In _nutrimentsSource
                    Dim newElt = New NutrimentProduit
                    newElt.CopyFrom(elt)
                    _nutrimentsEnCours.Add(newElt)
                Next
            End If

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

    Public Overrides Sub CopierProduit()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
    End Sub

    ''' <summary>
    ''' creation d un nouveau produit ajoute a la base Caltalin
    ''' </summary>
    Public Overrides Function AjouterProduit() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        ' Both checks must pass: the product's own Valider, called with False and the EstCopie
        ' flag, and ValiderNutrimentMS, which shows its own messages. AndAlso skips the nutrient
        ' check when the product check already fails.
        If _produitEnCours.Valider(False, EstCopie) AndAlso ValiderNutrimentMS() Then
            _produitEnCours.SetCodeProduit()
            _produitEnCours.Date_creation = DateTime.Now
            ' New products are always stored under the base technician and base region, whatever
            ' codes the working copy held before.
            _produitEnCours.Code_user = CODE_TECHNICIEN_BASE
            _produitEnCours.Code_region_user = CODE_REGION_BASE
            _produitEnCours.Statut = StatutEnregistrement.Ajoute
            ' The snapshot takes the working values, and the snapshot object is the one handed to
            ' InsertOnSubmit. The data context therefore tracks the snapshot, while the working
            ' copy stays a separate object.
            _produitSource.CopyFrom(_produitEnCours)
            Declarations.db.Produit.InsertOnSubmit(_produitSource)
            Try
                Declarations.db.SubmitChanges()
                ' EstCopie is cleared only after a successful submit, so a failed save keeps the
                ' copy state for the next attempt.
                EstCopie = False
                ' Nutrients are written only after the product row has been submitted. If that
                ' step fails, the method returns False and the mineral parameters are not saved.
                If SauvegarderNutriments() = False Then
                    Return False
                End If
                SauvegarderParametresMineraux()
                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                ' On a failed submit, pending inserts and deletes are discarded and control falls
                ' through to return False.
                GestionBase.DiscardInsertsAndDeletes()
            End Try
        End If

        Return False

    End Function

    ''' <summary>
    ''' Valider nutriments MS
    ''' </summary>
    ''' <returns>System.Boolean.</returns>
    Function ValiderNutrimentMS() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Dim existe As Boolean = False

        Dim nutriment
        ' The MS nutrient is read from the ration list when a ration is set, otherwise from the
        ' product list. SingleOrDefault expects at most one MS entry in that list.
        If Not IsNothing(RationEnCours) Then
            nutriment = (From nut In _nutrimentsRationEnCours
                                Where nut.Code_nutriment = CodesNutriments.MS
                                Select nut).SingleOrDefault
            ' MS counts as given when it has a value, or when CacherNutriments has collapsed it
            ' because the category does not use it.
            If Not IsNothing(nutriment.Valeur) Or nutriment.Etat.Visible = Visibility.Collapsed Then
                existe = True
            End If

        Else
            nutriment = (From nut In _nutrimentsEnCours
                                 Where nut.Code_nutriment = CodesNutriments.MS
                                 Select nut).SingleOrDefault
            If Not IsNothing(nutriment.Valeur) Or nutriment.Etat.Visible = Visibility.Collapsed Then
                existe = True
            End If

        End If

        If Not existe Then
            ' The user is warned through a translated message box, and AjouterProduit or
            ' ModifierProduit then skip the save.
            MsgBox(Traduire("Attention, vous devez renseigner une valeur MS non nulle !"))
            Return False
        End If

        ' Bounds check: negative values and values above 100 fail, and 0 fails unless the
        ' product's category code is 11. For example, 35 passes, 0 passes only in category 11, and
        ' 100.5 fails with a message showing the 0 - 100 range.
        If (nutriment.Valeur = 0 And _produitEnCours.CategorieX.Code_categorie <> 11) Or nutriment.Valeur < 0 Or nutriment.Valeur > 100 Then
            MsgBox(Traduire("La valeur MS ne respecte pas les bornes") + " (0 - 100)")
            Return False
        End If
        ' Once MS passes, the whole list goes to ValiderNutriments, choosing the same list as the
        ' MS lookup did.
        If Not IsNothing(RationEnCours) Then
            Return ValiderNutriments(_nutrimentsRationEnCours)
        Else
            Return ValiderNutriments(_nutrimentsEnCours)
        End If
    End Function

    ''' <summary>
    ''' Modifie un produit existant
    ''' </summary>
    ''' <param name="produitCalcul">Calcul courant</param>
    ''' <param name="produitRation">Produitcalcul de la ration (pour sauvegarder le prix)</param>
    ''' <param name="changerNomProduitsCalcul">if set to <c>true</c> [changer nom produits calcul].</param>
    ''' <returns>Boolean</returns>
    Public Overrides Function ModifierProduit(produitCalcul As Boolean, Optional ByVal produitRation As ProduitCalcul = Nothing, Optional ByVal changerNomProduitsCalcul As Boolean = False) As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        ' Uses the same two checks as AjouterProduit, except that Valider is called with True.
        If _produitEnCours.Valider(True, EstCopie) = True AndAlso ValiderNutrimentMS() Then
            ' An empty origin is derived from the product name through RenvoieCode. A hit under
            ' PRODUIT_REGIONAL gives R, otherwise a hit under PRODUIT_NATIONAL gives N, and
            ' anything else gives T. An origin that is already set is kept.
            If _produitEnCours.Origine = "" Then
                If RenvoieCode(_produitEnCours.Nom, "PRODUIT_REGIONAL") <> "" Then
                    _produitEnCours.Origine = "R"
                ElseIf RenvoieCode(_produitEnCours.Nom, "PRODUIT_NATIONAL") <> "" Then
                    _produitEnCours.Origine = "N"
                Else
                    _produitEnCours.Origine = "T"
                End If
            End If
            ' When a ration line is passed and this is not a calculation product, Nom and
            ' Nom_ration are aligned. A non-empty Nom_ration overwrites Nom; otherwise Nom is
            ' copied into it, so Nom "ORGE" with an empty Nom_ration leaves both as "ORGE".
            If Not IsNothing(produitRation) And produitCalcul = False Then
                If _produitEnCours.Nom_ration <> "" Then
                    _produitEnCours.Nom = _produitEnCours.Nom_ration
                Else
                    _produitEnCours.Nom_ration = _produitEnCours.Nom
                End If
            End If
            _produitEnCours.Date_modif = DateTime.Now
            _produitEnCours.Statut = StatutEnregistrement.AModifier
            ' The snapshot takes every working value before the submit, so after a successful save
            ' it holds the state that was written.
            _produitSource.CopyFrom(_produitEnCours)
            Try
                Declarations.db.SubmitChanges()
                ' With produitCalcul, the passed ration line gets the price and the ration's
                ' calculation rows get the ingestibility and the ration name. Here produitRation
                ' is typed ProduitCalcul, so the private overload of SauvegarderPrixRation is
                ' chosen.
                If produitCalcul Then
                    SauvegarderPrixRation(produitRation)
                    SauvegarderIngestibilite()
                Else
                    ' ProduitEnCours is typed Object, so this call resolves to the public Object
                    ' overload. That overload copies the working product's Prix_kg and Prix_ms to
                    ' every linked calculation row.
                    If Not IsNothing(produitRation) Then SauvegarderPrixRation(ProduitEnCours)
                End If
                ' Nutrients are written only when NutrimentsModifies finds a difference between
                ' the working list and the snapshot list.
                If NutrimentsModifies() Then
                    If produitCalcul Then
                        ' A calculation product is saved only into the ration's in-memory nutrient
                        ' list. Otherwise the ration list is also updated when a ration exists,
                        ' and then the stored product nutrients are saved; a failure there returns
                        ' False.
                        SauvegarderNutrimentsCalcul()
                    Else

                        If Not IsNothing(RationEnCours) Then SauvegarderNutrimentsCalcul()
                        If SauvegarderNutriments() = False Then
                            Return False
                        End If

                    End If

                End If
                ' Mineral parameters are saved on every successful modification, whether or not
                ' ParametresMineralModifies reports a change.
                SauvegarderParametresMineraux()

                ' With changerNomProduitsCalcul, each non-archived calculation of the base user
                ' and region that holds this product gets the new name in PRODUIT_CALCUL_INFO,
                ' with statut 2. The calculations are found through PRODUIT_CALCUL.
                If changerNomProduitsCalcul Then
                    Dim sqlText As String = "SELECT distinct calcul.CODE_CALCUL from CALCUL, PRODUIT_CALCUL where code_produit = "
                    sqlText = sqlText & _produitEnCours.Code_produit & " and calcul.code_user = " & Declarations.CODE_TECHNICIEN_BASE
                    sqlText = sqlText & " and calcul.code_region_user = " & Declarations.CODE_REGION_BASE & " and calcul.code_calcul = produit_calcul.code_calcul "
                    sqlText = sqlText & " and calcul.code_user = produit_calcul.code_user and calcul.code_region_user = produit_calcul.code_region_user"
                    sqlText = sqlText & " and calcul.archive = 0"
                    Dim listeCalcul = Declarations.myBaseConnector.GetAllLignes(sqlText)
                    For Each ligne In listeCalcul
                        sqlText = "UPDATE PRODUIT_CALCUL_INFO set nom_produit = '"
                        ' Single quotes in the name are doubled for the SQL literal, so l'orge is
                        ' sent as l''orge. Item(0) of each returned row is the calculation code
                        ' used in the WHERE clause.
                        sqlText = sqlText & Replace(_produitEnCours.Nom, "'", "''") & "',statut = 2 where code_produit = " & _produitEnCours.Code_produit
                        sqlText = sqlText & " and code_user = " & Declarations.CODE_TECHNICIEN_BASE & " and code_region_user = " & Declarations.CODE_REGION_BASE
                        sqlText = sqlText & " and code_calcul = " & ligne.Item(0)
                        Declarations.myBaseConnector.LanceRequete(sqlText)
                    Next
                End If

                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                ' On failure, pending updates are discarded and False is returned. The snapshot
                ' already took the working values before the submit.
                GestionBase.DiscardUpdates()
            End Try
        End If
        Return False

    End Function

    ''' <summary>
    ''' Supprimer des produits
    ''' </summary>
    ''' <param name="listeProduits"> la liste des produits à supprimer</param>
    Public Overrides Function SupprimerProduit(listeProduits As IList, ByRef listeCodes As List(Of Integer), ByRef listeVerrous As String, Optional test As Boolean = False, Optional archivage As Boolean = False) As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Dim msgUtilisePourComposes As String = ""
        Dim msgUtiliseDansElevage As String = ""
        Dim msgUtiliseDansCopieDeAutre As String = ""
        Dim msgUtiliseDansCalcul As String = ""
        Dim listeCodesEssai As New List(Of Integer)

        Try
            ' Each product is handled in turn. Regional ones are only listed, never deleted. For
            ' the others, a use found by EstProduitUtiliseVerrou, then a use as a component, then
            ' a PRODUIT_EXPLOITATION row each stop the deletion, in that order.
            For Each produit As Produit In listeProduits
                ' _produitEnCours is replaced by a fresh copy of each product because the
                ' Supprimer helpers below read their keys from it. After the loop it holds a copy
                ' of the last product.
                _produitEnCours = New Produit
                _produitEnCours.CopyFrom(produit)
                Dim codeProd As Integer = _produitEnCours.Code_produit
                Dim codeUserProduit As Integer = _produitEnCours.Code_user
                Dim codeRegionProduit As Integer = _produitEnCours.Code_region_user
                If produit.Regional Then
                    msgUtiliseDansCopieDeAutre = msgUtiliseDansCopieDeAutre & produit.Nom & ControlChars.CrLf
                Else
                    If EstProduitUtiliseVerrou(codeProd, codeUserProduit, codeRegionProduit) Then
                        msgUtiliseDansCalcul = msgUtiliseDansCalcul & produit.Nom & ControlChars.CrLf
                        ' Products blocked by EstProduitUtiliseVerrou are gathered in
                        ' listeCodesEssai, to be returned through the ByRef listeCodes. With
                        ' archivage they are archived as manual archives, since auto is False,
                        ' instead of being deleted.
                        listeCodesEssai.Add(produit.Code_produit)
                        If archivage Then
                            ArchiverProduitSQL(produit, False)
                        End If
                        Continue For
                    End If
                    If EstProduitUtiliseComposition(codeProd, codeUserProduit, codeRegionProduit) Then
                        msgUtilisePourComposes = msgUtilisePourComposes & produit.Nom & ControlChars.CrLf
                        If archivage Then
                            ArchiverProduitSQL(produit, False)
                        End If
                        Continue For
                    End If
                    If EstProduitUtiliseExploitation(codeProd, codeUserProduit, codeRegionProduit) Then
                        msgUtiliseDansElevage = msgUtiliseDansElevage & produit.Nom & ControlChars.CrLf
                        If archivage Then
                            ArchiverProduitSQL(produit, False)
                        End If
                        Continue For
                    Else
                        ' Deletion is a soft delete. The helpers mark composition, price-type,
                        ' nutrient and mineral rows as deleted, and the PRODUIT row gets the
                        ' Supprime status only when all four return True; AndAlso stops at the
                        ' first one that fails.
                        If SupprimerCompositionProduit() AndAlso SupprimerTypePrix() AndAlso SupprimerNutriments() AndAlso SupprimerParametresMineraux() Then
                            'Retirer le produit
                            Declarations.myBaseConnector.LanceRequete("UPDATE PRODUIT set Statut = " & StatutEnregistrement.Supprime & " where Code_produit = " & codeProd & " and Code_user = " & codeUserProduit & " and Code_region_user = " & codeRegionProduit)
                        End If
                    End If
                End If
            Next
            ' The database is closed and reopened after the loop. The Catch does the same, so both
            ' exits leave it reopened.
            GestionBase.CloseBaseSandifeed()
            GestionBase.OpenBaseSandifeed(False)
            ' A message box is built only for component, copy-of-other and PRODUIT_EXPLOITATION
            ' uses, and it is not shown in test or archive mode. Products blocked by
            ' EstProduitUtiliseVerrou reach the caller only through listeCodes and listeVerrous.
            If msgUtiliseDansElevage <> "" Or msgUtilisePourComposes <> "" Or msgUtiliseDansCopieDeAutre <> "" Then
                Dim message As String = ""
                If msgUtilisePourComposes <> "" Then
                    message = message & Traduire("Impossible de supprimer ces produits : ") & ControlChars.CrLf & msgUtilisePourComposes & ControlChars.CrLf & Traduire("un produit composé au moins en fait partie !")
                End If
                If msgUtiliseDansCopieDeAutre <> "" Then
                    If message <> "" Then message = message & ControlChars.Cr
                    message = message & Traduire("Impossible de supprimer ces produits : ") & ControlChars.CrLf & msgUtiliseDansCopieDeAutre & ControlChars.CrLf & Traduire("car vos produits éleveur sont issus des produits client !")
                End If
                If msgUtiliseDansElevage <> "" Then
                    If message <> "" Then message = message & ControlChars.Cr
                    message = message & Traduire("Impossible de supprimer ces produits : ") & ControlChars.CrLf & msgUtiliseDansElevage & ControlChars.CrLf & Traduire("un élevage au moins en fait partie !")
                End If
                If test = False And archivage = False Then
                    Windows.MessageBox.Show(message, Declarations.NOM_APPLI_AFFICHAGE)
                End If

                If msgUtiliseDansCalcul <> "" Then
                    listeCodes = listeCodesEssai
                    listeVerrous = msgUtiliseDansCalcul
                End If
                ' Any blocked product makes the result False, even when other products in the same
                ' list were deleted.
                Return False
            Else
                If msgUtiliseDansCalcul <> "" Then
                    listeCodes = listeCodesEssai
                    listeVerrous = msgUtiliseDansCalcul
                    Return False
                Else
                    ' The success message appears only when nothing was blocked and test is False;
                    ' archivage does not suppress it.
                    If test = False Then MsgBox(Traduire("Suppression effectuée !"))
                End If
            End If
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
            GestionBase.CloseBaseSandifeed()
            GestionBase.OpenBaseSandifeed(False)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' supprimer les parametres minéraux
    ''' </summary>
    Private Function SupprimerParametresMineraux() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Try
            ' Objectives are marked first. If that fails, the forage types are left untouched and
            ' False is returned.
            If ParametresMineralRepository.SupprimerObjectifsProduitStatut(_produitEnCours.Code_produit, _produitEnCours.Code_user, _produitEnCours.Code_region_user) = False Then
                Return False
            End If

            Return ParametresMineralRepository.SupprimerTypesFourrageProduitStatut(_produitEnCours.Code_produit, _produitEnCours.Code_user, _produitEnCours.Code_region_user)

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try

    End Function

    Public Shared Function EstProduitUtilise(codeProd As Integer, codeUserProduit As Integer, codeRegionProduit As Integer) As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        ' The three usage checks run in order and stop at the first hit, so the later queries are
        ' skipped once a use is found.
        If EstProduitUtiliseVerrou(codeProd, codeUserProduit, codeRegionProduit) Then
            Return True
        End If
        If EstProduitUtiliseComposition(codeProd, codeUserProduit, codeRegionProduit) Then
            Return True
        End If
        If EstProduitUtiliseExploitation(codeProd, codeUserProduit, codeRegionProduit) Then
            Return True
        End If
        Return False
    End Function

    Private Shared Function EstProduitUtiliseVerrou(codeProd As Integer, codeUserProduit As Integer, codeRegionProduit As Integer) As Boolean
        Dim sqlText As String
        ' A product counts as in use when at least one row carrying its code, user and region
        ' exists in any of these four tables. The loop returns at the first table that has a row.
        Dim listeTables = {"PRODUIT_CALCUL", "PRODUIT_CALCUL_INFO", "QUANTITE_PRODUIT_ITK", "TRANSITION_ITK"}
        For Each table In listeTables
            sqlText = "SELECT * from " & table & " where Code_produit = " & codeProd
            sqlText = sqlText & " and Code_user = " & codeUserProduit & " and Code_region_user = " & codeRegionProduit
            If Declarations.myBaseConnector.IsLigneExists(sqlText) Then
                Return True
            End If
        Next
        Return False
    End Function

    Private Shared Function EstProduitUtiliseComposition(codeProd As Integer, codeUserProduit As Integer, codeRegionProduit As Integer) As Boolean
        Dim sqlText As String
        ' Only rows where this product is Code_produit_composant are looked at.
        sqlText = "SELECT * from COMPOSITION_PRODUIT where Code_produit_composant = " & codeProd
        sqlText = sqlText & " and Code_user = " & codeUserProduit & " and Code_region_user = " & codeRegionProduit
        ' IsLigneExists reports whether the query returned at least one row, so one component row
        ' is enough to block deletion.
        If Declarations.myBaseConnector.IsLigneExists(sqlText) Then
            Return True
        End If
        Return False
    End Function

    Private Shared Function EstProduitUtiliseExploitation(codeProd As Integer, codeUserProduit As Integer, codeRegionProduit As Integer) As Boolean
        Dim sqlText As String
        ' The same existence test as the composition check, against PRODUIT_EXPLOITATION and on
        ' all three keys.
        sqlText = "SELECT * from PRODUIT_EXPLOITATION where Code_produit = " & codeProd
        sqlText = sqlText & " and Code_user = " & codeUserProduit & " and Code_region_user = " & codeRegionProduit
        If Declarations.myBaseConnector.IsLigneExists(sqlText) Then
            Return True
        End If
        Return False
    End Function

    Public Shared Function MarqueProduitASupprimer(codeProduit As Integer, codeUser As Integer, codeRegionUser As Integer) As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Try
            ' Composition rows are marked in both roles, as component or as composed product.
            ' SupprimerCompositionProduit, by contrast, covers only the composed side.
            Declarations.myBaseConnector.LanceRequete("UPDATE COMPOSITION_PRODUIT set STATUT = " & StatutEnregistrement.Supprime & " where (Code_produit_composant = " & codeProduit & " or Code_produit_compose = " & codeProduit & ") and Code_user = " & codeUser & " and Code_region_user = " & codeRegionUser)
            ' PRODUIT is last in the list, so the related tables are marked before the product row
            ' itself. Each update uses the same three keys.
            Dim listeTables = {"TYPE_PRIX_PRODUIT", "NUTRIMENT_PRODUIT", "PRODUIT_TYPE_FOURRAGE", "PRODUIT_OBJECTIF_MINERAL", "PRODUIT"}
            For Each table In listeTables
                Dim Champ As String = "Code_produit"
                Declarations.myBaseConnector.LanceRequete("UPDATE " & table & " set STATUT = " & StatutEnregistrement.Supprime & " where Code_produit = " & codeProduit & " and Code_user = " & codeUser & " and Code_region_user = " & codeRegionUser)
            Next
            Return True
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    Public Shared Function SupprimerProduitSQL(codeProduit As Integer, codeUser As Integer, codeRegionUser As Integer) As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Try
            ' Same tables and order as MarqueProduitASupprimer, but the rows are physically
            ' deleted instead of being given the Supprime status.
            Declarations.myBaseConnector.LanceRequete("DELETE from COMPOSITION_PRODUIT where (Code_produit_composant = " & codeProduit & " or Code_produit_compose = " & codeProduit & ") and Code_user = " & codeUser & " and Code_region_user = " & codeRegionUser)
            Dim listeTables = {"TYPE_PRIX_PRODUIT", "NUTRIMENT_PRODUIT", "PRODUIT_TYPE_FOURRAGE", "PRODUIT_OBJECTIF_MINERAL", "PRODUIT"}
            For Each table In listeTables
                Dim Champ As String = "Code_produit"
                Declarations.myBaseConnector.LanceRequete("DELETE from " & table & " where Code_produit = " & codeProduit & " and Code_user = " & codeUser & " and Code_region_user = " & codeRegionUser)
            Next
            Return True
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Archives by renaming and marking Obsolete. With auto, the row is also detached from its
    ''' origin and Regional is cleared. A manual archive keeps those and sets Archivage_manuel.
    ''' Returns False when the row could not be archived.
    ''' </summary>
    Public Shared Function ArchiverProduitSQL(produitAArchiver As Produit, auto As Boolean) As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Try
            produitAArchiver.Date_archivage = DateTime.Now
            ' The name is cut to 39 characters, then "~" and today's short date in the current
            ' culture are appended. So ORGE becomes ORGE~ followed by the date.
            produitAArchiver.Nom = Left(produitAArchiver.Nom, 39) & "~" & DateTime.Now.ToShortDateString

            Dim trouve As Boolean = False
            Dim i As Integer = 1
            While Not trouve
                ' The name is checked against every PRODUIT row, with no user or region filter,
                ' until no row carries it.
                Dim sqlText2 As String = "Select * from PRODUIT where nom = '" & Replace(produitAArchiver.Nom, "'", "''") & "'"
                Dim Existe As Boolean = Declarations.myBaseConnector.IsLigneExists(sqlText2)
                If Existe Then
                    ' On a clash, a counter is placed before a new "~" and date. Left is applied
                    ' to the already-suffixed name: a 60-character name keeps its first 38
                    ' characters and then gets 1~ and the date, while a short name keeps its whole
                    ' current text first.
                    produitAArchiver.Nom = Left(produitAArchiver.Nom, 39 - i.ToString.Length) & i & "~" & DateTime.Now.ToShortDateString
                    i = i + 1
                Else
                    trouve = True
                End If
            End While

            ' The in-memory object is always detached from its origin and marked obsolete, even
            ' for a manual archive. The SQL below clears those columns in the database only when
            ' auto is True.
            produitAArchiver.Obsolete = True
            produitAArchiver.Origine = "T"
            produitAArchiver.Code_entite_orig = Nothing
            produitAArchiver.Code_produit_orig = Nothing
            ' The archive date is written as yyyy/MM/dd. Obsolete = 1 and Statut = 2 are set in
            ' both modes, and Archivage_manuel records which mode was used.
            Dim sqlText As String = "UPDATE PRODUIT set Date_archivage = '" & Format(DateTime.Now, "yyyy/MM/dd") & "', " & "Nom = '" & Replace(produitAArchiver.Nom, "'", "''")
            sqlText = sqlText & "', Obsolete = 1, Statut = 2"
            If auto Then
                sqlText = sqlText & ", Archivage_manuel = 0, Origine = 'T', Code_entite_orig = Null, Code_produit_orig = Null, Regional = 0 "
            Else
                sqlText = sqlText & ", Archivage_manuel = 1"
            End If
            sqlText = sqlText & " where Code_produit = " & produitAArchiver.Code_produit & " and Code_region_user = " & produitAArchiver.Code_region_user
            sqlText = sqlText & " and Code_user = " & produitAArchiver.Code_user

            Declarations.myBaseConnector.LanceRequete(sqlText)
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    Public Shared Sub DesarchiverProduitSQL(nomProduitADesarchiver As String, codeProduit As Integer, codeUser As Integer, codeRegionUser As Integer)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Try
            ' InStrRev finds the last "~". A name without one leaves the product untouched and
            ' nothing is written.
            Dim j As Integer = InStrRev(nomProduitADesarchiver, "~")
            If j = 0 Then
                Return
            Else
                ' The text before that "~" becomes the restored name, so ORGE~ followed by a date
                ' gives back ORGE.
                Dim newNom As String = Left(nomProduitADesarchiver, j - 1)
                Dim newOldNom As String = Left(nomProduitADesarchiver, j - 1)
                Dim trouve As Boolean = False
                Dim i As Integer = 1
                While Not trouve
                    Dim sqlText2 As String = "Select * from PRODUIT where nom = '" & Replace(newOldNom, "'", "''") & "'"
                    Dim Existe As Boolean = Declarations.myBaseConnector.IsLigneExists(sqlText2)
                    If Existe Then
                        ' Each clash appends the next counter to the current candidate, cut so the
                        ' result stays within 50 characters. ORGE becomes ORGE1 on the first
                        ' clash.
                        newOldNom = Left(newOldNom, 50 - i.ToString.Length) & i
                        i = i + 1
                    Else
                        trouve = True
                    End If
                End While
                If newOldNom <> "" Then
                    ' Clears Date_archivage and resets Obsolete to 0. Archivage_manuel and the
                    ' origin columns are left as they are.
                    Dim sqlText As String = "UPDATE PRODUIT set Date_archivage = Null, " & "Nom = '" & Replace(newOldNom, "'", "''")
                    sqlText = sqlText & "', Obsolete = 0, Statut = 2"
                    sqlText = sqlText & " where Code_produit = " & codeProduit & " and Code_region_user = " & codeRegionUser
                    sqlText = sqlText & " and Code_user = " & codeUser
                    Declarations.myBaseConnector.LanceRequete(sqlText)
                End If
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

    Public Shared Sub RennomerProduitSQL(produitARennomer As Produit, Optional suppression As Boolean = False)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Try
            ' Without suppression, the new name is the current name minus its last character, so
            ' ORGE1 becomes ORGE. With suppression, it is the first 46 characters followed by
            ' "supp".
            Dim newNom As String = Left(produitARennomer.Nom, CInt(produitARennomer.Nom.Count) - 1)
            If suppression Then
                newNom = Left(produitARennomer.Nom, 46) & "supp"
            End If

            Dim trouve As Boolean = False
            Dim i As Integer = 1
            While Not trouve
                Dim sqlText As String = "Select * from PRODUIT where nom = '" & Replace(newNom, "'", "''") & "'"
                Dim donnee As New Object
                Dim Existe As Boolean = Declarations.myBaseConnector.IsLigneExists(sqlText)
                ' In the plain rename, an existing row with the shortened name ends the method
                ' without any update. Only the suppression case looks for a free name.
                If Existe And Not suppression Then
                    Return
                ElseIf Existe Then
                    ' Each candidate is rebuilt from the original name and cut to 50 minus the
                    ' counter's digits. For a 60-character name, i = 1 gives its first 46
                    ' characters, then "sup", then 1.
                    newNom = Left(Left(produitARennomer.Nom, 46) & "supp", 50 - i.ToString.Length) & i
                    i = i + 1
                Else
                    trouve = True
                End If
            End While
            If newNom <> "" Then
                Dim sqlText As String = "UPDATE PRODUIT set Nom = '" & Replace(newNom, "'", "''") & "',statut = 2"
                sqlText = sqlText & " where Code_produit = " & produitARennomer.Code_produit & " and Code_region_user = " & produitARennomer.Code_region_user
                sqlText = sqlText & " and Code_user = " & produitARennomer.Code_user
                Declarations.myBaseConnector.LanceRequete(sqlText)
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

    ''' <summary>
    ''' sauvegarder les informations de prix avant modification
    ''' </summary>
    ''' <param name="produitCalcul">if set to <c>true</c> [produit calcul].</param>
    ''' <param name="produitRationEnCours">The produit ration en cours.</param>
    ''' <param name="enregistrement">if set to <c>true</c> [enregistrement].</param>
    Public Overrides Sub SauvegarderPrix(produitCalcul As Boolean, Optional ByVal produitRationEnCours As ProduitCalcul = Nothing, Optional ByVal enregistrement As Boolean = False)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        ' Two paths. With a ration line and produitCalcul, the price goes to that line and, when
        ' enregistrement is set, to matching lines in the current, alternative and finishing
        ' rations. Otherwise the product's own Prix_kg is derived from the displayed price.
        If Not IsNothing(produitRationEnCours) And produitCalcul = True Then
            SauvegarderPrixRation(produitRationEnCours)
            If enregistrement Then
                ' RationEnCours must be set here. Missing alternative or finishing rations appear
                ' as Nothing entries, which the check below skips.
                Dim listeRations() As Ration = {RationEnCours, RationEnCours.RationAlternative, RationEnCours.RationFinEngraissement}
                For Each ration As Ration In listeRations
                    If Not IsNothing(ration) Then
                        For Each etape In ration.ListeEtapesCalcul
                            For Each ligne In etape.Donnees.ListeProduitCalcul
                                ' Step lines for this product go through SauvegarderPrixRation and
                                ' then take the edited line's Prix_kg and Prix_ms. Lines in the
                                ' niveau lists further down only have the two values copied, with
                                ' no save call.
                                If ligne.Code_produit = _produitEnCours.Code_produit Then
                                    SauvegarderPrixRation(ligne)
                                    ligne.ProduitCalculInfoX.Prix_kg = produitRationEnCours.ProduitCalculInfoX.Prix_kg
                                    ligne.ProduitCalculInfoX.Prix_ms = produitRationEnCours.ProduitCalculInfoX.Prix_ms
                                End If

                            Next
                            For Each ligne In etape.Donnees.ListeProduitCumulee
                                If ligne.Code_produit = _produitEnCours.Code_produit Then
                                    SauvegarderPrixRation(ligne)
                                    ligne.ProduitCalculInfoX.Prix_kg = produitRationEnCours.ProduitCalculInfoX.Prix_kg
                                    ligne.ProduitCalculInfoX.Prix_ms = produitRationEnCours.ProduitCalculInfoX.Prix_ms
                                End If
                            Next
                            ' Both niveau lists of a step are scanned. Either list may be Nothing
                            ' and is then skipped.
                            Dim listeNiveaux() = {etape.ListeNiveauCI, etape.ListeNiveauCINbJours}
                            For Each listeNiveau In listeNiveaux
                                If Not IsNothing(listeNiveau) Then
                                    For Each niveauCI In listeNiveau
                                        For Each ligne In niveauCI.Donnees.ListeProduitCalcul
                                            If ligne.Code_produit = _produitEnCours.Code_produit Then
                                                ligne.ProduitCalculInfoX.Prix_kg = produitRationEnCours.ProduitCalculInfoX.Prix_kg
                                                ligne.ProduitCalculInfoX.Prix_ms = produitRationEnCours.ProduitCalculInfoX.Prix_ms
                                            End If

                                        Next
                                        For Each ligne In niveauCI.Donnees.ListeProduitCumulee
                                            If ligne.Code_produit = _produitEnCours.Code_produit Then
                                                ligne.ProduitCalculInfoX.Prix_kg = produitRationEnCours.ProduitCalculInfoX.Prix_kg
                                                ligne.ProduitCalculInfoX.Prix_ms = produitRationEnCours.ProduitCalculInfoX.Prix_ms
                                            End If
                                        Next
                                    Next
                                End If
                            Next
                        Next
                    End If
                Next
            End If

        Else
            ' A missing Prix_ms is treated as True. In that mode the displayed price is stored
            ' unchanged, so a display of 0.25 gives Prix_kg 0.25.
            If IsNothing(_produitEnCours.Prix_ms) Then _produitEnCours.Prix_ms = True
            If _produitEnCours.Prix_ms Then
                _produitEnCours.Prix_kg = Val(_produitEnCours.Prix_affichage)
            Else
                ' Otherwise the display is converted with the MS value: Prix_kg = display / MS *
                ' 100. A display of 0.10 with MS 40 gives 0.10 / 40 * 100 = 0.25.
                Dim matiereSeche As Single = 0
                If Not IsNothing(RationEnCours) Then
                    If Not IsNothing(_nutrimentsRationEnCours) Then
                        For Each nutriment In _nutrimentsRationEnCours
                            If nutriment.Code_nutriment = CodesNutriments.MS Then
                                matiereSeche = Val(nutriment.Valeur)
                                Exit For
                            End If
                        Next
                    End If
                Else
                    If Not IsNothing(_nutrimentsEnCours) Then
                        For Each nutriment In _nutrimentsEnCours
                            If nutriment.Code_nutriment = CodesNutriments.MS Then
                                matiereSeche = Val(nutriment.Valeur)
                                Exit For
                            End If
                        Next
                    End If
                End If

                ' When no MS value is found, or it is 0, the method returns before dividing and
                ' Prix_kg keeps its previous value.
                If matiereSeche = 0 Then Return
                _produitEnCours.Prix_kg = Val(_produitEnCours.Prix_affichage) / matiereSeche * 100
            End If
        End If
    End Sub

    Private Sub SauvegarderPrixRation(produitRation As ProduitCalcul)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        If IsNothing(produitRation) Then Exit Sub
        ' A ration line with no price mode yet inherits the working product's mode and Prix_kg
        ' before the shared rule below applies.
        If IsNothing(produitRation.ProduitCalculInfoX.Prix_ms) And Not IsNothing(ProduitEnCours.Prix_ms) Then
            produitRation.ProduitCalculInfoX.Prix_ms = ProduitEnCours.Prix_ms
            produitRation.ProduitCalculInfoX.Prix_kg = ProduitEnCours.Prix_kg
        End If

        If IsNothing(produitRation.ProduitCalculInfoX.Prix_ms) Then produitRation.ProduitCalculInfoX.Prix_ms = True
        ' The same conversion as SauvegarderPrix, written onto the ration line: when Prix_ms is
        ' False, a display of 0.10 with MS 40 gives Prix_kg 0.25. An MS of 0 leaves the line's
        ' Prix_kg unchanged.
        If produitRation.ProduitCalculInfoX.Prix_ms Then
            produitRation.ProduitCalculInfoX.Prix_kg = Val(_produitEnCours.Prix_affichage)
        Else
            Dim matiereSeche As Single = 0
            If Not IsNothing(RationEnCours) Then
                If Not IsNothing(_nutrimentsRationEnCours) Then
                    For Each nutriment In _nutrimentsRationEnCours
                        If nutriment.Code_nutriment = CodesNutriments.MS Then
                            matiereSeche = Val(nutriment.Valeur)
                            Exit For
                        End If
                    Next
                End If
            Else
                If Not IsNothing(_nutrimentsEnCours) Then
                    For Each nutriment In _nutrimentsEnCours
                        If nutriment.Code_nutriment = CodesNutriments.MS Then
                            matiereSeche = Val(nutriment.Valeur)
                            Exit For
                        End If
                    Next
                End If
            End If

            If Not matiereSeche = 0 Then produitRation.ProduitCalculInfoX.Prix_kg = Val(_produitEnCours.Prix_affichage) / matiereSeche * 100
        End If
        ' After the line is priced, the working product's Prix_ms and Prix_kg are reset from the
        ' snapshot, so the edit stays on the ration line. Prix_ms becomes True exactly when Val of
        ' the snapshot's value is non-zero.
        _produitEnCours.Prix_ms = Not Val(_produitSource.Prix_ms) = 0
        _produitEnCours.Prix_kg = Val(_produitSource.Prix_kg)

    End Sub

    ''' <summary>
    ''' charger les caractéristiques des nutriments
    ''' </summary>
    ''' <param name="visu">if set to <c>true</c> [visu].</param>
    ''' <param name="ajout">if set to <c>true</c> [ajout].</param>
    ''' <returns> le produit .</returns>
    Public Overrides Function ChargerListeNutriments(Optional visu As Boolean = False, Optional ajout As Boolean = False) As Object
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Try
            ' Every branch walks this list of all nutrients in display order, so the returned list
            ' has one entry per nutrient, in that order.
            Dim listeNutriments As List(Of Nutriment) = NutrimentRepository.GetListeElementsOrdreAffichage(False)
            ' For a new product, every nutrient is added empty through AjouteNutriment, which
            ' appends to the list chosen by whether a ration is set. The working and snapshot
            ' lists are created first so that there is a target.
            If ajout Then
                _nutrimentsEnCours = New List(Of NutrimentProduit)
                _nutrimentsSource = New List(Of NutrimentProduit)
                For Each nutriment In listeNutriments
                    AjouteNutriment(nutriment)
                Next

                For Each nutriment In _nutrimentsEnCours
                    ' Entries can be edited unless visu is set. Nutrient codes 133 to 136 are
                    ' always made read-only.
                    nutriment.Etat.EstActive = Not visu
                    If {133, 134, 135, 136}.Contains(nutriment.Code_nutriment) Then nutriment.Etat.EstActive = False
                Next
                ' The snapshot gets new copies only after the states are set, so the two lists
                ' start out equal.
                For Each elt In _nutrimentsEnCours
                    Dim newElt = New NutrimentProduit
                    newElt.CopyFrom(elt)
                    _nutrimentsSource.Add(newElt)
                Next
                Return _nutrimentsEnCours
            End If

            If Not IsNothing(RationEnCours) Then

                ' This product's entries already in the ration are reused as the working items
                ' themselves, not copies, so edits change the ration's own list directly.
                ' Nutrients with no ration entry get an empty item from AjouteNutriment.
                Dim listeNutrimentsCalcul As List(Of NutrimentsRationEnCours) = (From nutr In RationEnCours.ListeNutrimentsEnCours Where nutr.Code_produit = _produitEnCours.Code_produit _
                                                                            And nutr.Code_user = _produitEnCours.Code_user And nutr.Code_region_user = _produitEnCours.Code_region_user).ToList
                _nutrimentsRationSource = New List(Of NutrimentsRationEnCours)()
                _nutrimentsRationEnCours = New List(Of NutrimentsRationEnCours)()
                For Each nutriment In listeNutriments
                    Dim Nut As NutrimentsRationEnCours
                    Dim nutrCode = nutriment.Code_nutriment
                    Nut = (From np In listeNutrimentsCalcul Where np.Code_nutriment = nutrCode).SingleOrDefault

                    If Not IsNothing(Nut) Then
                        _nutrimentsRationEnCours.Add(Nut)
                        Continue For
                    End If
                    AjouteNutriment(nutriment)
                Next
                ' Snapshot copies take EstActive before the override for codes 133 to 136, which
                ' is applied to the working items only.
                For Each nutr In _nutrimentsRationEnCours
                    Dim newNutr As New NutrimentsRationEnCours
                    newNutr.CopyFrom(nutr)
                    newNutr.Etat.EstActive = Not visu
                    nutr.Etat.EstActive = Not visu
                    If {133, 134, 135, 136}.Contains(nutr.Code_nutriment) Then nutr.Etat.EstActive = False
                    _nutrimentsRationSource.Add(newNutr)
                Next
                ' In ration mode the product-level snapshot holds only the product's stored rows,
                ' with no empty entries, and _nutrimentsEnCours is not touched.
                Dim listeNutrimentsProduit As List(Of NutrimentProduit) = NutrimentProduitRepository.GetListeElementsProduit(_produitEnCours.Code_produit, _produitEnCours.Code_user, _produitEnCours.Code_region_user)
                _nutrimentsSource = New List(Of NutrimentProduit)
                For Each nutriment In listeNutriments
                    Dim Nut As NutrimentProduit
                    Dim nutrCode = nutriment.Code_nutriment
                    Nut = (From np In listeNutrimentsProduit Where np.Code_nutriment = nutrCode).SingleOrDefault
                    If Not IsNothing(Nut) Then
                        Dim newElt = New NutrimentProduit
                        ' A stored row with no loaded NutrimentX has it fetched by code before
                        ' copying, so the copy carries the nutrient definition.
                        If IsNothing(Nut.NutrimentX) Then Nut.NutrimentX = NutrimentRepository.GetElementByCode(Nut.Code_nutriment)

                        newElt.CopyFrom(Nut)
                        _nutrimentsSource.Add(newElt)
                        Continue For
                    End If

                Next

                Return _nutrimentsRationEnCours

            Else
                ' Product mode: each nutrient takes a copy of its stored row when there is one,
                ' otherwise an empty entry, so the working list never shares objects with the
                ' repository result.
                Dim listeNutrimentsSource As List(Of NutrimentProduit) = NutrimentProduitRepository.GetListeElementsProduit(_produitEnCours.Code_produit, _produitEnCours.Code_user, _produitEnCours.Code_region_user)
                _nutrimentsSource = New List(Of NutrimentProduit)
                _nutrimentsEnCours = New List(Of NutrimentProduit)
                For Each nutriment In listeNutriments
                    Dim Nut As NutrimentProduit
                    Dim nutrCode = nutriment.Code_nutriment
                    Nut = (From np In listeNutrimentsSource Where np.Code_nutriment = nutrCode).SingleOrDefault
                    If Not IsNothing(Nut) Then
                        Dim newElt = New NutrimentProduit
                        If IsNothing(Nut.NutrimentX) Then Nut.NutrimentX = NutrimentRepository.GetElementByCode(Nut.Code_nutriment)

                        newElt.CopyFrom(Nut)
                        _nutrimentsEnCours.Add(newElt)
                        Continue For
                    End If
                    AjouteNutriment(nutriment)
                Next
                For Each elt In _nutrimentsEnCours
                    Dim newElt = New NutrimentProduit
                    newElt.CopyFrom(elt)
                    _nutrimentsSource.Add(newElt)
                Next
                For Each nutr In _nutrimentsEnCours
                    nutr.Etat.EstActive = Not visu
                    If {133, 134, 135, 136}.Contains(nutr.Code_nutriment) Then nutr.Etat.EstActive = False
                Next
                Return _nutrimentsEnCours
            End If

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' cacher les nutriments qui ne sont pas renseignés par la catégorie
    ''' </summary>
    ''' <param name="listeNutriments">La liste (de nutriments) avant cacher</param>
    ''' <param name="nutrimentsEnCours">La liste (de nutriments) dans le produit en cours</param>
    ''' <param name="produitEnCours">Le produit en cours</param>
    ''' <returns>Liste de nutriments.</returns>
    Public Overrides Function CacherNutriments(listeNutriments As IList, Optional nutrimentsEnCours As IList = Nothing, Optional produitEnCours As Object = Nothing) As Object
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        If IsNothing(_produitEnCours) Then Return Nothing
        Dim codeCat As Integer = _produitEnCours.Code_categorie
        Dim listeNutrCodes As List(Of Integer)

        'Si la catégorie est incomplète, régénérer la liste des nutriments
        If IsNothing(_produitEnCours.CategorieX) OrElse _produitEnCours.CategorieX.Code_categorie = 0 Then
            Dim AllNutriments = NutrimentModel.GetListeElements()
            listeNutrCodes = (From source In AllNutriments Select source.Code_nutriment).ToList
        Else
            Dim listeNutrimentsCat = NutrimentCategorieRepository.GetListeElementsByCategorie(codeCat)
            listeNutrCodes = (From source In listeNutrimentsCat Select source.Code_nutriment).ToList
        End If

        If IsNothing(listeNutriments) Then Return Nothing
        ' The working list matching the mode is replaced. Visibility is set on the passed items
        ' first, and then copies of them fill the new list.
        If Not IsNothing(RationEnCours) Then
            _nutrimentsRationEnCours = New List(Of NutrimentsRationEnCours)
        Else
            _nutrimentsEnCours = New List(Of NutrimentProduit)
        End If
        For Each nutriment In listeNutriments
            If listeNutrCodes.Contains(nutriment.Code_nutriment) Then
                nutriment.Etat.Visible = Visibility.Visible
            Else
                nutriment.Etat.Visible = Visibility.Collapsed
            End If
            If Not IsNothing(RationEnCours) Then
                Dim newElt = New NutrimentsRationEnCours
                newElt.CopyFrom(nutriment)
                _nutrimentsRationEnCours.Add(newElt)
            Else
                Dim newElt = New NutrimentProduit
                newElt.CopyFrom(nutriment)
                _nutrimentsEnCours.Add(newElt)
            End If
        Next
        If Not IsNothing(RationEnCours) Then Return _nutrimentsRationEnCours
        Return _nutrimentsEnCours
    End Function

    ''' <summary>
    ''' charger les caractéristiques des nutriments dans un produit en cours
    ''' </summary>
    ''' <param name="produit">le produit en cours.</param>
    ''' <param name="typeProduit">le type du produit.</param>
    ''' <returns>Liste de nutriments.</returns>
    Public Overrides Function ChargerListeNutrimentsProduitCopie(produit As Object, typeProduit As Declarations.Location) As Object
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        If Not IsNothing(RationEnCours) Then
            _nutrimentsRationEnCours = New List(Of NutrimentsRationEnCours)
        Else
            _nutrimentsEnCours = New List(Of NutrimentProduit)
        End If

        Dim listeNutrimentsProduit As IList
        ' Source rows come from the table that matches typeProduit. The national query filters on
        ' CODE_PAYS_BASE rather than on a country held by the product.
        Select Case typeProduit
            Case Declarations.Location.ELEVEUR
                listeNutrimentsProduit = NutrimentProduitRepository.GetListeElementsProduit(CType(produit, Produit).Code_produit, CType(produit, Produit).Code_user, CType(produit, Produit).Code_region_user)
            Case Declarations.Location.MONDIAL
                listeNutrimentsProduit = (From nutr In db.NutrimentProduitMondial Where nutr.Code_produit_mondial = CType(produit, ProduitMondial).Code_produit_mondial Select nutr).ToList
            Case Declarations.Location.NATIONAL
                listeNutrimentsProduit = (From nutr In db.NutrimentProduitNational Where nutr.Code_produit_national = CType(produit, ProduitNational).Code_produit_national _
                                          And nutr.Code_pays = CODE_PAYS_BASE Select nutr).ToList
            Case Declarations.Location.REGIONAL
                listeNutrimentsProduit = (From nutr In db.NutrimentProduitRegional Where nutr.Code_produit_regional = CType(produit, ProduitRegional).Code_produit_regional _
                                         And nutr.Code_region = CType(produit, ProduitRegional).Code_region Select nutr).ToList
            Case Else : listeNutrimentsProduit = Nothing
        End Select

        Dim ListeNutriments As List(Of Nutriment) = NutrimentRepository.GetListeElementsOrdreAffichage(False)
        For Each nutriment In ListeNutriments      'On renseigne tous les nutriments avec une valeur nulle
            Dim nutrimentCode As Integer = nutriment.Code_nutriment
            Dim nutr As Object = Nothing
            For Each np In listeNutrimentsProduit
                ' The first source row with the nutrient's code is used.
                If np.Code_nutriment = nutrimentCode Then nutr = np : Exit For
            Next
            Dim newNutr As Object
            If Not IsNothing(RationEnCours) Then
                newNutr = New NutrimentsRationEnCours
            Else
                newNutr = New NutrimentProduit
            End If
            ' In this single-line If, the colon joins two statements, so both Valeur and Ms are
            ' copied when a row was found. Otherwise only Valeur is set to Nothing.
            If Not IsNothing(nutr) Then newNutr.Valeur = nutr.Valeur : newNutr.Ms = nutr.Ms Else newNutr.Valeur = Nothing
            newNutr.Code_nutriment = nutrimentCode
            ' Every copied entry is re-keyed to the base user and region and to the working
            ' product's code, so the result belongs to the product being edited, not to the
            ' source.
            newNutr.Code_user = Declarations.CODE_TECHNICIEN_BASE
            newNutr.Code_region_user = Declarations.CODE_REGION_BASE
            newNutr.NutrimentX = NutrimentRepository.GetElementByCode(nutrimentCode)
            newNutr.Code_produit = _produitEnCours.Code_produit
            newNutr.Etat.EstActive = True
            If {133, 134, 135, 136}.Contains(newNutr.Code_nutriment) Then newNutr.Etat.EstActive = False
            ' Gere_par records the level the values came from: T, R, N or M for eleveur, regional,
            ' national or mondial.
            Select Case typeProduit
                Case Declarations.Location.ELEVEUR : newNutr.Gere_par = "T"
                Case Declarations.Location.REGIONAL : newNutr.Gere_par = "R"
                Case Declarations.Location.NATIONAL : newNutr.Gere_par = "N"
                Case Declarations.Location.MONDIAL : newNutr.Gere_par = "M"
            End Select

            If Not IsNothing(RationEnCours) Then
                _nutrimentsRationEnCours.Add(newNutr)
            Else
                _nutrimentsEnCours.Add(newNutr)
            End If

        Next

        If Not IsNothing(RationEnCours) Then Return _nutrimentsRationEnCours
        Return _nutrimentsEnCours

    End Function

    ''' <summary>
    ''' sauvegarder les nutriments du produit
    ''' </summary>
    ''' <returns>bool.</returns>
    Private Function SauvegarderNutriments() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Dim listeNutriments As Object

        Try
            ' The product list is used when it exists. The ration list is used only when the
            ' product list is Nothing.
            If IsNothing(_nutrimentsEnCours) Then
                listeNutriments = _nutrimentsRationEnCours
            Else
                listeNutriments = _nutrimentsEnCours
            End If
            ' The repository receives the edited list, the working product and the snapshot list
            ' together.
            NutrimentProduitRepository.SauvegarderNutriments(listeNutriments, _produitEnCours, _nutrimentsSource)
            ' After the save, the snapshot is rebuilt from new copies of the working items, so
            ' NutrimentsModifies reports no change until the next edit.
            If Not IsNothing(_nutrimentsSource) And Not IsNothing(_nutrimentsEnCours) Then
                _nutrimentsSource.Clear()
                For Each elt In _nutrimentsEnCours
                    Dim newElt = New NutrimentProduit
                    newElt.CopyFrom(elt)
                    _nutrimentsSource.Add(newElt)
                Next
            End If
            Return True

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' sauvegarder les informations de prix de la ration
    ''' </summary>
    Public Sub SauvegarderPrixRation(produitRation As Object)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Try
            ' RationEnCours must be set. A Code_calcul of 0 skips the update entirely.
            If Not RationEnCours.Code_calcul = 0 Then
                Dim listeCalculCod As New List(Of Integer)
                listeCalculCod.Add(RationEnCours.Code_calcul)
                ' The previous and finishing calculations are included when their codes are
                ' non-zero. Codes 10, 9 and 0 therefore update this product's rows in calculations
                ' 10 and 9.
                If Val(RationEnCours.Code_calcul_prec) <> 0 Then listeCalculCod.Add(RationEnCours.Code_calcul_prec)
                If Val(RationEnCours.Code_calcul_fin) <> 0 Then listeCalculCod.Add(RationEnCours.Code_calcul_fin)
                Dim listeProduitsTransition = (From pr In Declarations.db.ProduitCalculInfo
                                Where pr.Code_produit = _produitEnCours.Code_produit And pr.Code_user = CODE_TECHNICIEN_BASE And pr.Code_region_user = CODE_REGION_BASE _
                                And listeCalculCod.Contains(pr.Code_calcul)
                                Select pr).ToList
                For Each ligne In listeProduitsTransition
                    ' Prix_kg and Prix_ms are read by late binding from whatever is passed, which
                    ' from ModifierProduit is the working product itself.
                    ligne.Prix_kg = produitRation.Prix_kg
                    ligne.Prix_ms = produitRation.Prix_ms
                    ligne.Statut = StatutEnregistrement.AModifier
                Next
                Declarations.db.SubmitChanges()
            End If

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionBase.DiscardUpdates()
        End Try
    End Sub

    Public Sub SauvegarderIngestibilite()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Try
            ' Unlike the price update, only the current calculation's rows are changed, and
            ' nothing happens without a ration or a saved calculation.
            If IsNothing(RationEnCours) OrElse RationEnCours.Code_calcul = 0 Then Return
            If IsNothing(_produitEnCours) Then Return
            Dim listeProduitsTransition = (From pr In Declarations.db.ProduitCalculInfo
                                Where pr.Code_produit = _produitEnCours.Code_produit And pr.Code_user = CODE_TECHNICIEN_BASE And pr.Code_region_user = CODE_REGION_BASE And pr.Code_calcul = RationEnCours.Code_calcul
                                Select pr).ToList
            For Each ligne In listeProduitsTransition
                ligne.Code_ingestibilite = _produitEnCours.Code_ingestibilite
                ' The row's product name takes Nom_ration, not Nom.
                ligne.Nom_produit = _produitEnCours.Nom_ration
                ligne.Statut = StatutEnregistrement.AModifier
            Next
            Declarations.db.SubmitChanges()

        Catch ex As Exception
            ' On failure, pending inserts, deletes and updates are all discarded and the database
            ' is reopened. No message is shown to the user.
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
            GestionBase.DiscardUpdates()
            GestionBase.OpenBaseSandifeed()
        End Try
    End Sub

    ''' <summary>
    ''' sauvegarder les paramètres minéraux du produit
    ''' </summary>
    Public Sub SauvegarderParametresMineraux()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Try
            ' For a product that is not a mineral type, both lists are emptied before saving, so
            ' any stored objectives and forage types for it are cleared.
            If Not CType(ProduitEnCours, Produit).EstUnTypeMineral Then
                CType(ProduitEnCours, ProduitCommun).ListeObjectifs = New List(Of ObjectifMineral)
                CType(ProduitEnCours, ProduitCommun).ListeTypesFourrages = New List(Of TypeFourrage)

            End If
            ParametresMineralRepository.SauvegarderObjectifsProduit(CType(ProduitEnCours, ProduitCommun).ListeObjectifs, ProduitEnCours.Code_produit, ProduitEnCours.Code_user, ProduitEnCours.Code_region_user)
            ParametresMineralRepository.SauvegarderTypesFourragesProduit(CType(ProduitEnCours, ProduitCommun).ListeTypesFourrages, ProduitEnCours.Code_produit, ProduitEnCours.Code_user, ProduitEnCours.Code_region_user)
            ' The snapshot gets clones made by CloneObjet, so ParametresMineralModifies finds no
            ' difference right after a save.
            If Not IsNothing(CType(ProduitEnCours, ProduitCommun).ListeTypesFourrages) Then
                CType(ProduitSource, ProduitCommun).ListeTypesFourrages = New List(Of TypeFourrage)
                For Each typeFourrage In CType(ProduitEnCours, ProduitCommun).ListeTypesFourrages
                    Dim newElt = CType(FunctionsApplication.CloneObjet(typeFourrage), TypeFourrage)
                    CType(ProduitSource, ProduitCommun).ListeTypesFourrages.Add(newElt)
                Next
            End If
            If Not IsNothing(CType(ProduitEnCours, ProduitCommun).ListeObjectifs) Then
                CType(ProduitSource, ProduitCommun).ListeObjectifs = New List(Of ObjectifMineral)
                For Each objectif In CType(ProduitEnCours, ProduitCommun).ListeObjectifs
                    Dim newElt = CType(FunctionsApplication.CloneObjet(objectif), ObjectifMineral)
                    CType(ProduitSource, ProduitCommun).ListeObjectifs.Add(newElt)
                Next
            End If


        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    Public Sub SauvegarderNutrimentsCalcul()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim nutrimentMS As Single = 0
            If IsNothing(_nutrimentsRationEnCours) Then Exit Sub
            If IsNothing(RationEnCours) Then Exit Sub

            ' Each working entry that is visible and has a value is written into the ration list:
            ' an existing entry is updated, otherwise a copy is added. Hidden or empty entries are
            ' removed from the ration list.
            For Each nutrimentEnCours In _nutrimentsRationEnCours

                Dim codeNutriment As Integer = nutrimentEnCours.Code_nutriment
                If nutrimentEnCours.Etat.Visible = Visibility.Visible And Not IsNothing(nutrimentEnCours.Valeur) Then
                    Dim nutrimentRation As NutrimentsRationEnCours = (From nutr In RationEnCours.ListeNutrimentsEnCours _
                                            Where nutr.Code_nutriment = codeNutriment And nutr.Code_produit = _produitEnCours.Code_produit _
                                            And nutr.Code_user = CODE_TECHNICIEN_BASE And nutr.Code_region_user = CODE_REGION_BASE).SingleOrDefault
                    ' The working entry takes the ration's Code_calcul before any copy is made, so
                    ' added entries carry it.
                    nutrimentEnCours.Code_calcul = RationEnCours.Code_calcul
                    If Not IsNothing(nutrimentRation) Then
                        ' When the working entry is the ration's own object, as
                        ' ChargerListeNutriments sets up, these assignments simply write the
                        ' values back onto it.
                        nutrimentRation.Ms = nutrimentEnCours.Ms
                        nutrimentRation.Valeur = nutrimentEnCours.Valeur
                    Else
                        nutrimentRation = New NutrimentsRationEnCours
                        nutrimentRation.CopyFrom(nutrimentEnCours)
                        RationEnCours.ListeNutrimentsEnCours.Add(nutrimentRation)
                    End If
                    ' Keeps this product's MS value for the conversion loop below. It stays 0 when
                    ' MS is hidden or empty.
                    If nutrimentRation.Code_nutriment = CodesNutriments.MS Then nutrimentMS = nutrimentRation.Valeur
                Else
                    Dim nutriment As NutrimentsRationEnCours = (From nutr In RationEnCours.ListeNutrimentsEnCours _
                                            Where nutr.Code_nutriment = codeNutriment And nutr.Code_produit = _produitEnCours.Code_produit _
                                            And nutr.Code_user = CODE_TECHNICIEN_BASE And nutr.Code_region_user = CODE_REGION_BASE).SingleOrDefault
                    If Not IsNothing(nutriment) Then
                        RationEnCours.ListeNutrimentsEnCours.Remove(nutriment)
                    End If
                End If

            Next
            For Each elt In RationEnCours.ListeNutrimentsEnCours
                ' An entry of this product with an MB value but no MS value gets one: MB 3.5 with
                ' MS 35 gives 3.5 * 100 / 35 = 10.
                If elt.Code_produit = _produitEnCours.Code_produit And Val(elt.ValeurMS) = 0 And Not Val(elt.ValeurMB) = 0 And Not elt.Ms Then
                    ' When no MS value was found, ValeurMS becomes 0 instead of being divided.
                    elt.ValeurMS = If(nutrimentMS <> 0, Val(elt.ValeurMB) * 100 / nutrimentMS, 0)
                    elt.ValeurMSProduit = nutrimentMS
                End If
            Next
            ' With a parent ration, this product's entries missing from the parent are added there
            ' as clones. Entries the parent already has are not updated.
            If Not IsNothing(RationEnCours.RationParent) Then
                For Each elt In RationEnCours.ListeNutrimentsEnCours
                    If elt.Code_produit = _produitEnCours.Code_produit Then
                        Dim nut As NutrimentsRationEnCours = (From np In RationEnCours.RationParent.ListeNutrimentsEnCours _
                                                Where np.Code_nutriment = elt.Code_nutriment And np.Code_produit = _produitEnCours.Code_produit _
                                            And np.Code_user = CODE_TECHNICIEN_BASE And np.Code_region_user = CODE_REGION_BASE).SingleOrDefault
                        If IsNothing(nut) Then
                            RationEnCours.RationParent.ListeNutrimentsEnCours.Add(CType(FunctionsApplication.CloneObjet(elt), NutrimentsRationEnCours))
                        End If
                    End If
                Next
            End If

            ' The ration snapshot is rebuilt from copies of the working entries, so
            ' NutrimentsModifies starts clean after this save.
            If IsNothing(_nutrimentsRationSource) Then _nutrimentsRationSource = New List(Of NutrimentsRationEnCours)
            _nutrimentsRationSource.Clear()
            For Each elt In _nutrimentsRationEnCours
                Dim newElt = New NutrimentsRationEnCours
                newElt.CopyFrom(elt)
                _nutrimentsRationSource.Add(newElt)
            Next

        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
            GestionBase.DiscardUpdates()
            GestionBase.OpenBaseSandifeed()
        End Try
    End Sub

    ''' <summary>
    ''' supprimer les compositions
    ''' </summary>
    Private Function SupprimerCompositionProduit() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Try
            Dim codeProduit As Integer = _produitEnCours.Code_produit
            Dim codeUser As Integer = _produitEnCours.Code_user
            Dim codeRegionUser As Integer = _produitEnCours.Code_region_user
            ' Only rows where this product is the composed product are marked. Its use as a
            ' component is what blocks deletion in SupprimerProduit.
            Declarations.myBaseConnector.LanceRequete("UPDATE COMPOSITION_PRODUIT set Statut = " & StatutEnregistrement.Supprime & " where Code_produit_compose = " & codeProduit & " and Code_user = " & codeUser & " and Code_region_user = " & codeRegionUser)
            Return True

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' supprimer les type de prix
    ''' </summary>
    Private Function SupprimerTypePrix() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Try
            Dim codeProduit As Integer = _produitEnCours.Code_produit
            Dim codeUser As Integer = _produitEnCours.Code_user
            Dim codeRegionUser As Integer = _produitEnCours.Code_region_user
            ' Marks this product's price-type rows with the Supprime status, keyed on the working
            ' copy's three codes.
            Declarations.myBaseConnector.LanceRequete("UPDATE TYPE_PRIX_PRODUIT set Statut = " & StatutEnregistrement.Supprime & " where Code_produit = " & codeProduit & " and Code_user = " & codeUser & " and Code_region_user = " & codeRegionUser)
            Return True

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' supprimer les nutriments
    ''' </summary>
    Private Function SupprimerNutriments() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Try
            Dim codeProduit As Integer = _produitEnCours.Code_produit
            Dim codeUser As Integer = _produitEnCours.Code_user
            Dim codeRegionUser As Integer = _produitEnCours.Code_region_user
            ' Stored values are only marked Supprime, while the calculation copies below are
            ' physically removed.
            Declarations.myBaseConnector.LanceRequete("UPDATE NUTRIMENT_PRODUIT set Statut = " & StatutEnregistrement.Supprime & " where Code_produit = " & codeProduit & " and Code_user = " & codeUser & " and Code_region_user = " & codeRegionUser)
            ' de même pour les tables de calcul
            Declarations.myBaseConnector.LanceRequete("DELETE FROM NUTRIMENT_PRODUIT_CALCUL where Code_produit = " & codeProduit & " and Code_user = " & codeUser & " and Code_region_user = " & codeRegionUser)
            Return True

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' charger les informations sur un nouvrau produit
    ''' </summary>
    ''' <returns> le produit .</returns>
    Public Overrides Function CreateNewProduit() As Object
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        ' Both objects start blank. The nutrient lists are left as they were until
        ' ChargerListeNutriments rebuilds them with ajout.
        _produitEnCours = New Produit
        _produitSource = New Produit
        Return _produitEnCours
    End Function

    ''' <summary>
    ''' charger les informations sur un produit ouvert
    ''' </summary>
    ''' <param name="produitChoisi">le produit choisi</param>
    ''' <returns> le produit .</returns>
    Public Overrides Function OpenProduit(produitChoisi As Object) As Object
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        _produitEnCours = New Produit()
        ' The caller's object becomes the snapshot and a new working copy is filled from it, so
        ' edits reach the caller's object only when a save copies them back.
        _produitSource = CType(produitChoisi, Produit)
        _produitEnCours.CopyFrom(_produitSource)

        EcritLog(_produitEnCours.Nom)
        Return _produitEnCours
    End Function

    ''' <summary>
    ''' charger les informations de prix d'un produit en cours
    ''' </summary>
    ''' <param name="produitRationSource"> le produit utilisé pour le calcul.</param>
    Public Overrides Sub ChargerPrix(produitRationSource As ProduitCalcul)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        ' A ration line with a Prix_kg supplies the shown price and sets _prixProduitCalcul, so
        ' ModificationApportee then compares the product without its price. Otherwise the
        ' product's own price is shown.
        If Not IsNothing(produitRationSource) AndAlso Not IsNothing(produitRationSource.ProduitCalculInfoX.Prix_kg) Then
            _prixProduitCalcul = True
            _produitEnCours.Prix_affichage = 0
            If IsNothing(produitRationSource.ProduitCalculInfoX.Prix_ms) Then produitRationSource.ProduitCalculInfoX.Prix_ms = True
            _produitEnCours.Prix_ms = produitRationSource.ProduitCalculInfoX.Prix_ms
            ' Prix_ms True shows Prix_kg as it is. Otherwise the display is Prix_kg * MS / 100, so
            ' 0.25 with MS 40 shows 0.10, which reverses the conversion in SauvegarderPrix.
            If produitRationSource.ProduitCalculInfoX.Prix_ms Then
                _produitEnCours.Prix_affichage = Val(produitRationSource.ProduitCalculInfoX.Prix_kg)
            Else
                Dim matiereSeche As Single = 0
                If Not IsNothing(RationEnCours) AndAlso Not IsNothing(_nutrimentsRationEnCours) Then
                    For Each nutriment In _nutrimentsRationEnCours
                        If nutriment.Code_nutriment = CodesNutriments.MS Then
                            matiereSeche = Val(nutriment.Valeur)
                            Exit For
                        End If
                    Next
                ElseIf Not IsNothing(_nutrimentsEnCours) Then
                    For Each nutriment As NutrimentProduit In _nutrimentsEnCours
                        If nutriment.Code_nutriment = CodesNutriments.MS Then
                            matiereSeche = Val(nutriment.Valeur)
                            Exit For
                        End If
                    Next
                End If
                ' A zero price or zero MS leaves the display at 0.
                If Not Val(produitRationSource.ProduitCalculInfoX.Prix_kg) = 0 And Not Val(matiereSeche) = 0 Then _produitEnCours.Prix_affichage = Val(produitRationSource.ProduitCalculInfoX.Prix_kg) * matiereSeche / 100
            End If
        Else
            _prixProduitCalcul = False
            _produitEnCours.Prix_affichage = 0
            If IsNothing(_produitEnCours.Prix_ms) Then _produitEnCours.Prix_ms = True
            ' The defaulted Prix_ms is also written to the snapshot, so defaulting it does not
            ' count as a user change.
            _produitSource.Prix_ms = _produitEnCours.Prix_ms
            If _produitEnCours.Prix_ms Then
                _produitEnCours.Prix_affichage = Val(_produitEnCours.Prix_kg)
            Else
                Dim matiereSeche As Single = 0
                If Not IsNothing(RationEnCours) AndAlso Not IsNothing(_nutrimentsRationEnCours) Then
                    For Each nutriment In _nutrimentsRationEnCours
                        If nutriment.Code_nutriment = CodesNutriments.MS Then
                            matiereSeche = Val(nutriment.Valeur)
                            Exit For
                        End If
                    Next
                ElseIf Not IsNothing(_nutrimentsEnCours) Then
                    For Each nutriment As NutrimentProduit In _nutrimentsEnCours
                        If nutriment.Code_nutriment = CodesNutriments.MS Then
                            matiereSeche = Val(nutriment.Valeur)
                            Exit For
                        End If
                    Next
                End If
                If Not Val(_produitEnCours.Prix_kg) = 0 And Not Val(matiereSeche) = 0 Then _produitEnCours.Prix_affichage = Val(_produitEnCours.Prix_kg) * matiereSeche / 100
            End If
            ' Val turns Nothing into 0 on both copies, and the snapshot's display is matched, so
            ' the form opens with no price difference.
            _produitEnCours.Prix_kg = Val(_produitEnCours.Prix_kg)
            _produitSource.Prix_kg = Val(_produitEnCours.Prix_kg)
            _produitSource.Prix_affichage = Val(_produitEnCours.Prix_affichage)
        End If
    End Sub

    ''' <summary>
    ''' charger les informations sur un produit ouvert
    ''' </summary>
    ''' <returns>Returns a <see cref="System.Boolean" /> if nutriments changed; otherwise, <see cref="System.Boolean" /></returns>
    Public Overrides Function NutrimentsModifies() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        ' Compares the list pair that belongs to the current mode. A Nothing snapshot means no
        ' change is reported.
        If Not IsNothing(RationEnCours) Then
            If Not IsNothing(_nutrimentsRationSource) Then
                If Not EstListesEgales(Of NutrimentsRationEnCours)(_nutrimentsRationEnCours, _nutrimentsRationSource) Then
                    Return True
                End If
            End If
        Else
            If Not IsNothing(_nutrimentsSource) Then
                If Not EstListesEgales(Of NutrimentProduit)(_nutrimentsEnCours, _nutrimentsSource) Then
                    Return True
                End If
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' charger les informations sur un produit ouvert
    ''' </summary>
    ''' <returns>Returns a <see cref="System.Boolean" /> if nutriments changed; otherwise, <see cref="System.Boolean" /></returns>
    Public Function ParametresMineralModifies() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        ' Only mineral-type products are compared. A working list with no snapshot list counts as
        ' a change, while both being Nothing counts as unchanged.
        If _produitEnCours.EstUnTypeMineral Then
            If Not IsNothing(_produitEnCours.ListeObjectifs) AndAlso Not IsNothing(_produitSource.ListeObjectifs) Then
                If Not EstListesEgales(Of ObjectifMineral)(_produitEnCours.ListeObjectifs, _produitSource.ListeObjectifs) Then
                    Return True
                End If
            Else
                If Not IsNothing(_produitEnCours.ListeObjectifs) Then
                    Return True
                End If
            End If
            If Not IsNothing(_produitEnCours.ListeTypesFourrages) AndAlso Not IsNothing(_produitSource.ListeTypesFourrages) Then
                If Not EstListesEgales(Of TypeFourrage)(_produitEnCours.ListeTypesFourrages, _produitSource.ListeTypesFourrages) Then
                    Return True
                End If
            Else
                If Not IsNothing(_produitEnCours.ListeTypesFourrages) Then
                    Return True
                End If
            End If


        End If
        Return False
    End Function


    ''' <summary>
    ''' vérifier si le produit a été modifié
    ''' </summary>
    ''' <returns>bool.</returns>
    Overrides Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        If NutrimentsModifies() Then Return True
        If ParametresMineralModifies() Then Return True
        ' When the price came from a ration line, EstClassProduitSansPrixEgal is used instead of
        ' EstClassEgal for the product comparison.
        If _prixProduitCalcul = False Then
            Return Not EstClassEgal(_produitEnCours, _produitSource)
        Else
            Return Not EstClassProduitSansPrixEgal(_produitEnCours, _produitSource)
        End If
    End Function

    ''' <summary>
    ''' Ajoute un nutriment non renseigné
    ''' </summary>
    ''' <param name="nutriment">le nutriment à ajouter</param>
    ''' <returns>liste.</returns>
    Overrides Function AjouteNutriment(nutriment As Nutriment) As Object
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Try
            Dim objetEnCours As Object
            If Not IsNothing(RationEnCours) Then
                ' The new empty entry carries the working product's code, user and region. The
                ' target list must already exist.
                objetEnCours = New NutrimentsRationEnCours() With {.Code_produit = _produitEnCours.Code_produit, .Code_user = _produitEnCours.Code_user, .Code_region_user = _produitEnCours.Code_region_user}
            Else
                objetEnCours = New NutrimentProduit With {.Code_produit = _produitEnCours.Code_produit, .Code_user = _produitEnCours.Code_user, .Code_region_user = _produitEnCours.Code_region_user}
            End If
            objetEnCours.Code_nutriment = nutriment.Code_nutriment
            objetEnCours.NutrimentX = NutrimentRepository.GetElementByCode(nutriment.Code_nutriment)
            ' MS False and Valeur Nothing mark the entry as not filled in.
            objetEnCours.MS = False
            objetEnCours.Valeur = Nothing
            If Not IsNothing(RationEnCours) Then
                _nutrimentsRationEnCours.Add(objetEnCours)
                Return _nutrimentsRationEnCours
            Else
                _nutrimentsEnCours.Add(objetEnCours)
                Return _nutrimentsEnCours
            End If

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' vérifier si les nutriments d'une ration sont modifiés
    ''' </summary>
    ''' <param name="produitRationSource">le produit source</param>
    ''' <param name="produitRation">le produit cible</param>
    Function NutrimentsRationASauvegarder(Optional produitRationSource As ProduitCalcul = Nothing, Optional produitRation As ProduitCalcul = Nothing) As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        ' Without a ration nothing is saved here. A nutrient change found by NutrimentsModifies is
        ' enough to return True.
        If IsNothing(RationEnCours) Then Return False
        If NutrimentsModifies() Then Return True
        If Not IsNothing(produitRation) Then
            ' When produitRation is given, produitRationSource is read without a check, so both
            ' must be passed. Val makes Nothing and 0 compare equal.
            If Not (Val(produitRation.ProduitCalculInfoX.Prix_kg) = Val(produitRationSource.ProduitCalculInfoX.Prix_kg)) Then
                Return True
            End If
            If Not (IsEquals(produitRation.ProduitCalculInfoX.Prix_ms, produitRationSource.ProduitCalculInfoX.Prix_ms)) Then
                Return True
            End If
            If Not (Val(produitRation.ProduitCalculInfoX.Code_ingestibilite) = Val(produitRationSource.ProduitCalculInfoX.Code_ingestibilite)) Then
                Return True
            End If

        End If
        '''''''''Tester ingestibilité modifiée''''''''
        If _produitEnCours.Code_ingestibilite <> _produitSource.Code_ingestibilite Then Return True
        ' A change to the ration name or to the product name also calls for a save.
        If _produitEnCours.Nom_ration <> _produitSource.Nom_ration Then Return True
        If _produitEnCours.Nom <> _produitSource.Nom Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Assigner la Rationencours
    ''' </summary>
    ''' <param name="value">la ration actuel en cours</param>
    Sub SetRationEnCours(value As Ration)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        ' Setting or clearing the ration switches every nutrient and price method between the
        ' ration lists and the product lists, so it should be set before ChargerListeNutriments.
        RationEnCours = value
    End Sub

#End Region

#Region "Proprietes"
    ''' <summary>
    ''' Get code du produit
    ''' </summary>
    Public Overrides ReadOnly Property CodeProduit As Integer
        Get
            Return ProduitEnCours.Code_produit
        End Get
    End Property

#End Region

#Region "Méthodes produits transférés"

    ''' <summary>
    ''' charger les informations sur un produit ouvert
    ''' </summary>
    ''' <param name="listeProduitsTransferes">la liste des produits transférés</param>
    ''' <returns>liste (de produits).</returns>
    Public Overrides Function ChargerListeProduits(Optional listeProduitsTransferes As IList = Nothing, Optional codeRegion As Integer = 0, Optional toutesLesMarques As Boolean = False) As Object
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Try
            ' Lists non-obsolete products. Each one is coloured 1 and flagged transferred when an
            ' item with the same product, user and region codes is in listeProduitsTransferes.
            Dim listeProduits As List(Of Produit) = ProduitRepository.GetListeElements(False, toutesLesMarques)
            For Each produit In listeProduits
                produit.Couleur = 1
                If Not IsNothing(listeProduitsTransferes) Then
                    ' The transferred list is cast to Object so its members are read by late
                    ' binding, whatever element type it holds.
                    Dim produitTransfere As Produit = (From source In listeProduitsTransferes.Cast(Of Object)() Where source.Code_produit = produit.Code_produit And source.Code_user = produit.Code_user _
                                And source.Code_region_user = produit.Code_region_user Select source).FirstOrDefault
                    If Not IsNothing(produitTransfere) Then
                        produit.EstTransfere = True
                    Else
                        produit.EstTransfere = False
                    End If
                Else
                    produit.EstTransfere = False
                End If
            Next

            Return listeProduits
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Charger la couleur de la source
    ''' </summary>
    ''' <param name="source">La collection source.</param>
    Public Overrides Function ChargerCouleurSource(source As IList, destination As IList) As IList
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        ' A source product gets colour 1 when any ProduitRegional in the destination has exactly
        ' the same Nom, otherwise 2. Destination items of other types are ignored.
        For Each produitSource As Produit In source
            Dim produitTrouve As Boolean = False
            If Not IsNothing(destination) Then
                For Each itemDestination In destination
                    If TypeOf (itemDestination) Is ProduitRegional Then
                        If CType(itemDestination, ProduitRegional).Nom = produitSource.Nom Then
                            produitTrouve = True
                        End If

                    End If
                Next
            End If
            If produitTrouve Then
                produitSource.Couleur = 1
            Else
                produitSource.Couleur = 2
            End If
        Next

        Return source

    End Function

    ''' <summary>
    ''' Charger la couleur de la destination
    ''' </summary>
    ''' <param name="destination">La collection destination.</param>
    Public Overrides Function ChargerCouleurDestination(destination As IList, locationSource As Declarations.Location) As IList
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        For Each itemDestination As Produit In destination
            If Not IsNothing(locationSource) Then
                ' For a regional or national source, products whose origin is neither R nor N get
                ' colour 2. Every other case gets colour 1.
                If locationSource = Declarations.Location.REGIONAL Or locationSource = Declarations.Location.NATIONAL Then
                    If itemDestination.Origine <> "R" And itemDestination.Origine <> "N" Then
                        itemDestination.Couleur = 2
                    Else
                        itemDestination.Couleur = 1

                    End If
                Else
                    itemDestination.Couleur = 1
                End If

            End If
        Next

        Return destination

    End Function

    ''' <summary>
    ''' Charger les nutriments d'un produit
    ''' </summary>
    ''' <param name="produit">Le produit.</param>
    ''' <returns>Liste de nutriments-produit</returns>
    Public Overrides Function ChargerNutrimentsProduit(produit As Object, Optional association As String = "", Optional listeNutrimentsSource As IList = Nothing, _
                                                       Optional onForce As Boolean = False) As Object
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)


        ' The transfer list is built once and cached on the product. onForce rebuilds it from the
        ' database.
        If IsNothing(CType(produit, Produit).ListeNutrimentsTransfert) Or onForce Then
            Dim listeNutriments = (From source In db.NutrimentProduit Where source.Code_user = CType(produit, Produit).Code_user _
                                    And source.Code_region_user = CType(produit, Produit).Code_region_user And source.Code_produit = CType(produit, Produit).Code_produit Select source).ToList()
            Dim listeAllNutriments As List(Of Nutriment) = NutrimentRepository.GetListeElementsOrdreAffichage
            CType(produit, Produit).ListeNutrimentsTransfert = New List(Of Nutriment)
            For Each nutriment In listeAllNutriments
                Dim nutrimentCode As Integer = nutriment.Code_nutriment
                Dim nutr As NutrimentProduit = (From source In listeNutriments Where source.Code_nutriment = nutrimentCode Select source).SingleOrDefault
                If Not IsNothing(nutr) Then
                    nutriment.Valeur = nutr.Valeur
                    nutriment.Ms = nutr.Ms
                    nutriment.Gere_par = nutr.Gere_par
                Else
                    nutriment.Gere_par = Nothing
                    nutriment.Valeur = Nothing
                End If
                nutriment.Couleur = 1
                nutriment.CouleurValeur = 1
                ' ValeurSource and MsSource keep the loaded values so that CopierValeursNutriments
                ' can restore them later.
                nutriment.ValeurSource = nutriment.Valeur
                nutriment.MsSource = nutriment.Ms
                ' The filled nutrient is cloned before being stored, so each product's list holds
                ' its own objects.
                nutriment = CType(CloneObjet(nutriment), Nutriment)
                CType(produit, Produit).ListeNutrimentsTransfert.Add(nutriment)
            Next
        End If
        ' An association code overwrites Gere_par on every entry. With listeNutrimentsSource,
        ' values come from the source entry with the same nutrient code, and Valeur is Nothing
        ' when there is none.
        If association <> "" Then
            If Not IsNothing(CType(produit, Produit).ListeNutrimentsTransfert) Then
                For Each nutriment As Nutriment In CType(produit, Produit).ListeNutrimentsTransfert
                    nutriment.Gere_par = association
                    If Not IsNothing(listeNutrimentsSource) Then
                        Dim nutrimentCode As Integer = nutriment.Code_nutriment
                        Dim nutrimentSource As Object = (From source In listeNutrimentsSource.Cast(Of Object)() Where source.Code_nutriment = nutrimentCode).SingleOrDefault
                        If Not IsNothing(nutrimentSource) Then
                            nutriment.Valeur = nutrimentSource.Valeur
                            nutriment.Ms = nutrimentSource.ms
                        Else
                            nutriment.Valeur = Nothing
                        End If

                    End If

                Next
            End If
        End If
        Return CType(produit, Produit)

    End Function

    ''' <summary>
    ''' Copie les valeurs des nutriments.
    ''' </summary>
    ''' <param name="source">Le produit source.</param>
    ''' <param name="destination">Le produit de destination.</param>
    ''' <returns>le produit</returns>
    Public Overrides Function CopierValeursNutriments(source As Object, destination As Object) As IList
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Dim produitSource As Produit = CType(source, Produit)
        ' Only regional destinations are handled; for any other destination the source list is
        ' returned unchanged.
        If TypeOf (destination) Is ProduitRegional Then
            Dim produitRegional As ProduitRegional = CType(destination, ProduitRegional)
            For Each nutriment As Nutriment In produitSource.ListeNutrimentsTransfert
                nutriment.CouleurValeur = 1
                ' Each entry is reset to its loaded values. When the destination has the same
                ' nutrient, its value and MS are recorded and Gere_par becomes R.
                nutriment.Valeur = nutriment.ValeurSource
                nutriment.Ms = nutriment.MsSource

                If Not IsNothing(produitRegional.ListeNutrimentsTransfert) Then
                    Dim Code_nutriment As Integer = nutriment.Code_nutriment
                    Dim countTemp As Nutriment = (From prod In produitRegional.ListeNutrimentsTransfert Where prod.Code_nutriment = Code_nutriment).SingleOrDefault
                    If Not IsNothing(countTemp) Then
                        nutriment.ValeurDestination = countTemp.Valeur
                        nutriment.MsDestination = countTemp.Ms
                        nutriment.Gere_par = "R"

                    End If
                End If
                nutriment.CouleurDestination = 1
            Next
        End If

        Return produitSource.ListeNutrimentsTransfert

    End Function

    ''' <summary>
    ''' Charger la couleur des Produits Destination
    ''' </summary>
    ''' <param name="source">La collection source.</param>
    ''' <param name="listeDestinations">La collection destination.</param>
    ''' <param name="locationSource">le type de la source.</param>
    Public Overrides Function ChargerCouleurProduitsDestination(source As IList, ByRef listeDestinations As IList, locationSource As Declarations.Location) As IList
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        If Not IsNothing(listeDestinations) Then
            ' Base colours are set first. Colour 4 then marks destination products copied from a
            ' source item, matched on Code_produit_orig and Code_entite_orig.
            listeDestinations = ChargerCouleurDestination(listeDestinations, locationSource)

            If Not IsNothing(source) Then
                For Each itemDestination In listeDestinations
                    ' A regional source matches on the regional code and region. Any other
                    ' location treats the source items as national products and matches on the
                    ' national code and Code_pays.
                    If locationSource = Declarations.Location.REGIONAL Then
                        For Each produitSource As ProduitRegional In source
                            If TypeOf (itemDestination) Is Produit AndAlso CType(itemDestination, Produit).Origine = "R" Then
                                If CType(itemDestination, Produit).Code_produit_orig = produitSource.Code_produit_regional AndAlso CType(itemDestination, Produit).Code_entite_orig = produitSource.Code_region Then
                                    CType(itemDestination, Produit).Couleur = 4
                                End If
                            End If
                        Next
                    Else
                        For Each produitSource As ProduitNational In source
                            If TypeOf (itemDestination) Is Produit AndAlso CType(itemDestination, Produit).Origine = "N" Then
                                If CType(itemDestination, Produit).Code_produit_orig = produitSource.Code_produit_national AndAlso CType(itemDestination, Produit).Code_entite_orig = produitSource.Code_pays Then
                                    CType(itemDestination, Produit).Couleur = 4
                                End If
                            End If
                        Next
                    End If

                Next
            End If
        End If

        Return listeDestinations

    End Function

    ''' <summary>
    ''' Vérifier si le produit est utilisé
    ''' </summary>
    ''' <returns>utilisé ou pas</returns>
    Public Overrides Function ProduitUtilise() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        ' Counts calculation rows for this product whose calculation is not archived. An Archive
        ' value of Nothing counts as not archived.
        Dim listeCalculs As Integer = (From source In db.ProduitCalcul Where source.Code_produit = _produitEnCours.Code_produit And source.Code_user = _produitEnCours.Code_user And source.Code_region_user = _produitEnCours.Code_region_user _
                                            And (source.CalculX.Archive.GetValueOrDefault() = False Or source.CalculX.Archive.HasValue = False)).Count

        If listeCalculs = 0 Then
            'Aucun calcul non archivé n'utilise ce produit
            'Rappel : si produit d'un calcul archivé utilisé dans un calcul archivé alors le calcul archivé se comporte comme un calcul supprimé
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Changer le code utilisateur de la base
    ''' </summary>
    ''' <param name="technicienAvant">l'ancien code technicien</param>
    ''' <param name="regionAvant">l'ancien code région</param>
    Public Shared Sub ChangerCodeUserBase(technicienAvant As Integer, regionAvant As Integer)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        ' First pass: regional products of the old user and region that EstProduitUtilise finds
        ' unused are physically deleted with SupprimerProduitSQL.
        Dim sqlText As String = "SELECT code_produit from PRODUIT where regional = 1 and code_user = " & technicienAvant & " and code_region_user = " & regionAvant
        Dim listeLignes As IList = Declarations.myBaseConnector.GetAllLignes(sqlText)
        For Each ligne In listeLignes
            Dim codeProduit As Integer = ligne.Item(0)
            If Not EstProduitUtilise(codeProduit, technicienAvant, regionAvant) Then SupprimerProduitSQL(codeProduit, technicienAvant, regionAvant)
        Next
        sqlText = "SELECT code_produit from PRODUIT where Code_user = " & Declarations.CODE_TECHNICIEN_BASE & " and Code_region_user = " & Declarations.CODE_REGION_BASE
        ' The second pass runs only when the base user and region already own products. For each
        ' old product it fetches base products with the same name and notes whether any of them is
        ' regional.
        If Declarations.myBaseConnector.IsLigneExists(sqlText) Then
            sqlText = "SELECT code_produit, nom, regional from produit where Code_user = " & technicienAvant & " and Code_region_user = " & regionAvant
            Dim listeProduits As IList = Declarations.myBaseConnector.GetAllLignes(sqlText)
            For Each ligneProduit In listeProduits
                Dim codeProduit As Integer = ligneProduit.Item(0)
                Dim nomProduit As String = ligneProduit.Item(1)
                Dim regional As Boolean = ligneProduit.Item(2)
                sqlText = "SELECT code_produit, regional from produit where Nom = '" & Replace(nomProduit, "'", "''") & "' and Code_user = " & Declarations.CODE_TECHNICIEN_BASE & " and Code_region_user = " & Declarations.CODE_REGION_BASE
                listeLignes = Declarations.myBaseConnector.GetAllLignes(sqlText)
                Dim existeRegional As Boolean = False
                For Each ligne In listeLignes
                    If ligne.Item(1) Then existeRegional = True
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Obtenir un nom de produit non encore utilisé
    ''' </summary>
    ''' <param name="oldNom">le nom de départ</param>
    ''' <returns>le nouveau nom</returns>
    Public Shared Function NewNomProduit(oldNom As String, Optional codeUser As Integer = -1, Optional codeRegionUser As Integer = -1) As String
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        If codeUser < 0 Then codeUser = Declarations.CODE_TECHNICIEN_BASE
        If codeRegionUser < 0 Then codeRegionUser = Declarations.CODE_REGION_BASE
        Dim trouve As Boolean = False
        ' The name is trimmed and upper-cased. Uniqueness is checked only within the given user
        ' and region, which default to the base ones.
        Dim newNom As String = UCase(Trim(oldNom))
        Dim i As Integer = 1
        While Not trouve
            Dim sqlText As String = "Select * from PRODUIT where nom = '" & Replace(newNom, "'", "''") & "' and Code_user = " & codeUser & " and Code_region_user = " & codeRegionUser
            Dim Existe As Boolean = Declarations.myBaseConnector.IsLigneExists(sqlText)
            If Existe Then
                ' Each clash appends the next counter to the current candidate, cut to 50 minus
                ' the counter's digits, so ORGE becomes ORGE1 and then ORGE12.
                newNom = Left(newNom, 50 - i.ToString.Length) & i
                i = i + 1
            Else
                trouve = True
            End If
        End While
        Return newNom
    End Function

    Friend Overrides Sub GenererFichierLibra(produitCompose As Produit)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Dim evremex As New EvremexCDC
        ' The file is written only when the loader created above succeeds for the composed
        ' product. Otherwise a message is shown.
        If evremex.ChargerFromBase(produitCompose) Then
            Dim nomRep As String = REP_TEMP & "/Libra"
            If Not System.IO.Directory.Exists(nomRep) Then
                System.IO.Directory.CreateDirectory(nomRep)
            End If
            Dim nomLibra As String = nomRep & "/" & produitCompose.Nom & ".txt"
            ' An existing file name gets a counter before .txt: when Name.txt exists, Name1.txt is
            ' tried, then Name2.txt, until a free name is found.
            If System.IO.File.Exists(nomLibra) Then
                Dim existe As Boolean = False
                Dim i As Integer = 1
                While Not existe
                    nomLibra = nomRep & "/" & produitCompose.Nom & i & ".txt"
                    If Not System.IO.File.Exists(nomLibra) Then
                        existe = True
                    Else
                        i = i + 1
                    End If
                End While
            End If
            Dim nbRegionaux As Integer = 0
            Dim listeCodesProduitsRegional As New List(Of Integer)
            Dim quantiteRegionaux As Single = 0
            ' Counts the raw materials with a positive Coeff plus the selected products not
            ' already among them. quantiteRegionaux sums the quantities of all selected products.
            For Each produitRegional In evremex.ListeMP
                If produitRegional.Coeff > 0 Then
                    nbRegionaux = nbRegionaux + 1
                    listeCodesProduitsRegional.Add(produitRegional.Code_produit_regional)
                End If
            Next
            For Each produitRegional In evremex.ListeAllProduits
                If produitRegional.Etat.EstSelectionne Then
                    If Not listeCodesProduitsRegional.Contains(produitRegional.Code_produit_regional) Then
                        nbRegionaux = nbRegionaux + 1
                    End If
                    quantiteRegionaux = quantiteRegionaux + produitRegional.Quantite
                End If
            Next
            Using file As New System.IO.StreamWriter(nomLibra)
                ' Header line: product code, a tab and the name, followed by "N : " and the count.
                ' Each material line is followed by its nutrient block.
                file.WriteLine(produitCompose.Code_produit & ControlChars.Tab & produitCompose.Nom)
                file.WriteLine("N : " & nbRegionaux)
                For Each produitRegional In evremex.ListeMP
                    If produitRegional.Coeff > 0 Then
                        ' Percentage of each raw material: with Posologie 10, selected total 2 and
                        ' Coeff 0.5, this gives (10 - 2) * 0.5 / 10 * 100 = 40. A selected product
                        ' with the same code and quantity 1 then adds 100 * 1 / 10 = 10, giving
                        ' 50.
                        Dim quantite As Single = (evremex.Posologie - quantiteRegionaux) * produitRegional.Coeff / evremex.Posologie * 100
                        For Each produitRegional2 In evremex.ListeAllProduits
                            If produitRegional2.Etat.EstSelectionne AndAlso produitRegional2.Code_produit_regional = produitRegional.Code_produit_regional Then
                                quantite += 100 * (produitRegional2.Quantite / evremex.Posologie)
                            End If
                        Next
                        file.WriteLine(produitRegional.Code_produit_regional & ControlChars.Tab & produitRegional.Nom & ControlChars.Tab & CType(quantite, String))

                        ExtraireNutriments(produitRegional.ListeNutriments, file)

                    End If
                Next
                For Each produitRegional In evremex.ListeAllProduits
                    If produitRegional.Etat.EstSelectionne Then
                        If Not listeCodesProduitsRegional.Contains(produitRegional.Code_produit_regional) Then
                            ' Selected products not in the raw materials are written as their code
                            ' and 100 times their quantity. Their nutrients are loaded from the
                            ' regional repository before the block is written.
                            Dim quantite As Single = 100 * produitRegional.Quantite
                            file.WriteLine(produitRegional.Code_produit_regional & ControlChars.Tab & quantite)
                            produitRegional.ListeNutriments = BaseRepository.NutrimentProduitRegionalRepository.GetListeElementsProduitRegional(produitRegional.Code_produit_regional, produitRegional.Code_region)

                            ExtraireNutriments(produitRegional.ListeNutriments, file)
                        End If
                    End If
                Next
            End Using
            MsgBox(Traduire("Extraction terminée") & " : " & nomLibra)
        Else
            MsgBox(Traduire("Impossible de charger le produit"))
        End If

    End Sub

    Private Sub ExtraireNutriments(listeNutriments As List(Of NutrimentProduitRegional), ByVal file As System.IO.StreamWriter)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Dim nbNutriments As Integer = 0

        ' Two passes: the first attaches formulation parameters to each nutrient and counts those
        ' with a Code_formulation, so that "D : " and the count can come before the lines.
        For Each nutriment In listeNutriments
            Dim parametres As ParametresNutriment = NutrimentRepository.GetElementsFormulationByCodeNutriment(nutriment.Code_nutriment, Declarations.Location.REGIONAL)
            nutriment.NutrimentX.ParametreNutriment = parametres
            If Not IsNothing(nutriment.NutrimentX.ParametreNutriment) AndAlso Not IsNothing(nutriment.NutrimentX.ParametreNutriment.Code_formulation) Then
                nbNutriments = nbNutriments + 1
            End If
        Next
        file.WriteLine("D : " & nbNutriments)
        For Each nutriment In listeNutriments
            ' The second pass writes only the counted nutrients, as formulation code, translated
            ' name and value separated by tabs.
            If Not IsNothing(nutriment.NutrimentX.ParametreNutriment) AndAlso Not IsNothing(nutriment.NutrimentX.ParametreNutriment.Code_formulation) Then
                file.WriteLine(nutriment.NutrimentX.ParametreNutriment.Code_formulation & ControlChars.Tab & nutriment.NutrimentX.NomTraduction & ControlChars.Tab & nutriment.Valeur)
            End If
        Next

    End Sub



#End Region

End Class
