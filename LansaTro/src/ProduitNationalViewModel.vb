' Edits, saves, deletes and compares national feed products for the base country, and prepares
' colours and nutrient values for transfers between mondial, national, regional and breeder
' product lists. Each open product is held twice: a working copy bound to the screen and a source
' record the data context works with. Its nutrient list is held the same way, as a working list
' and a snapshot. CopyFrom pushes the working values into the source just before SubmitChanges,
' and comparing the two pairs tells whether anything was changed. A product must be created or
' opened before the nutrient, price or mineral methods run, because they read the working copy's
' keys. Saving follows a fixed order: product row first, then nutrient rows, then mineral
' objectives and forage types.
Imports LansaTro.Declarations
Imports LansaTro.GestionDonnees

Public Class ProduitNationalViewModel
    Inherits ProduitCommunViewModel

#Region "Attributs"

    ''' <summary>
    ''' Working copy handed to the screen; every edit lands here first and is later compared with
    ''' _produitNationalSource to detect changes.
    ''' </summary>
    Private _produitNationalEnCours As ProduitNational
    ''' <summary>
    ''' Record the data context works with: OpenProduit stores the chosen entity here,
    ''' AjouterProduit inserts it, and both save paths copy the working values into it before
    ''' SubmitChanges.
    ''' </summary>
    Private _produitNationalSource As ProduitNational
    ''' <summary>
    ''' Nutrient rows shown for the open product, one per nutrient in display order, including rows
    ''' that have no value yet.
    ''' </summary>
    Private _nutrimentsEnCours As List(Of NutrimentProduitNational)
    ''' <summary>
    ''' Snapshot of _nutrimentsEnCours taken after loading or saving; NutrimentsModifies compares
    ''' the two lists, and SauvegarderNutriments reads each nutrient's previous value from it.
    ''' </summary>
    Private _nutrimentsSource As List(Of NutrimentProduitNational)

#End Region

#Region "Proprietes"

    ''' <summary>
    ''' Returns the working copy rather than the source, so bound edits stay out of the record sent
    ''' to the database until a save calls CopyFrom.
    ''' </summary>
    Public Overrides ReadOnly Property ProduitEnCours As Object
        Get
            Return _produitNationalEnCours
        End Get
    End Property

#End Region

#Region "Fonctions"

    Public Overrides Function GetProduitEnCours() As Object
        Return _produitNationalEnCours
    End Function

    Public Overrides Function GetListeNutrimentsEnCours() As System.Collections.IList
        Return _nutrimentsEnCours
    End Function

    Public Overrides ReadOnly Property NomProduitOrig As String
        Get
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)


            ' Only origin "M" links to a ProduitMondial record through Code_produit_orig; any
            ' other origin gives an empty label.
            If _produitNationalEnCours.Origine <> "M" Then
                Return ""
            End If

            ' When no mondial product has that code, an empty string is returned rather than an
            ' error.
            Dim produitMondial As ProduitMondial = (From source As ProduitMondial In db.ProduitMondial
                                                Where source.Code_produit_mondial = _produitNationalEnCours.Code_produit_orig).SingleOrDefault

            If (IsNothing(produitMondial)) Then
                Return ""
            Else
                Return Traduire("Produit mondial : ", False, False, "") & produitMondial.Nom
            End If
        End Get
    End Property

    ''' <summary>
    ''' Four query variants come from two flags. obsolete True keeps obsolete products, otherwise
    ''' only Obsolete = 0 rows are kept. toutesLesMarques True keeps every brand, otherwise only
    ''' CODE_MARQUE_DEFAUT or brand 0. Every variant is limited to CODE_PAYS_BASE and sorted by Nom.
    ''' Errors are reported and turn into Nothing, so callers must handle a Nothing list.
    ''' </summary>
    Public Overrides Function GetListeElements(ByVal obsolete As Boolean,
                                          Optional ByVal toutesLesMarques As Boolean = False,
                                          Optional ByVal inconnu As Boolean = False,
                                          Optional ByVal mineraux As Boolean = False) As Object
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim liste As List(Of ProduitNational)
            If toutesLesMarques Then
                If obsolete Then
                    liste = (From prod In db.ProduitNational
                             Where prod.Code_pays = CODE_PAYS_BASE
                             Select prod).OrderBy(Function(prod) prod.Nom).ToList

                Else
                    liste = (From prod In db.ProduitNational
                            Where prod.Obsolete = 0 And
                            prod.Code_pays = CODE_PAYS_BASE
                            Select prod).OrderBy(Function(prod) prod.Nom).ToList
                End If
            Else
                If obsolete Then
                    liste = (From prod In db.ProduitNational
                            Where (prod.Code_pays = CODE_PAYS_BASE) And (prod.Code_marque = CODE_MARQUE_DEFAUT Or prod.Code_marque = 0)
                            Select prod).OrderBy(Function(prod) prod.Nom).ToList
                Else
                    liste = (From prod In db.ProduitNational
                             Where (prod.Obsolete = 0 And prod.Code_pays = CODE_PAYS_BASE) And (prod.Code_marque = CODE_MARQUE_DEFAUT Or prod.Code_marque = 0)
                             Select prod).OrderBy(Function(prod) prod.Nom).ToList
                End If
            End If

            Return liste
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    Public Overrides Sub ChargerListeTypesFourrages()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try
            ' Loads the forage types for the source product's keys twice, once into the source and
            ' once into the working copy, so ParametresMineralModifies starts from two lists
            ' loaded the same way.
            _produitNationalSource.ListeTypesFourrages = ParametresMineralRepository.ChargerListeTypesFourragesProduitNational(_produitNationalSource.Code_produit_national, _produitNationalSource.Code_pays)

            _produitNationalEnCours.ListeTypesFourrages = ParametresMineralRepository.ChargerListeTypesFourragesProduitNational(_produitNationalSource.Code_produit_national, _produitNationalSource.Code_pays)

        Catch ex As Exception
            ' On error the message is shown and both products keep whatever lists they had before.
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    Public Overrides Sub ChargerListeObjectifsMineraux()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' Same two-step load as the forage types: the source first, then the working copy,
            ' both keyed on the source's code and country.
            _produitNationalSource.ListeObjectifs = ParametresMineralRepository.ChargerListeObjectifsMinerauxProduitNational(_produitNationalSource.Code_produit_national, _produitNationalSource.Code_pays)

            _produitNationalEnCours.ListeObjectifs = ParametresMineralRepository.ChargerListeObjectifsMinerauxProduitNational(_produitNationalSource.Code_produit_national, _produitNationalSource.Code_pays)
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    Public Overrides Function AjouterProduit() As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Validation runs first; a failed product check or nutrient check returns False before
        ' anything is written.
        If _produitNationalEnCours.Valider(False) AndAlso ValiderNutrimentMS() Then

            ' Key, creation date, country and Statut 1 are set on the working copy so that
            ' CopyFrom carries them into the inserted record.
            _produitNationalEnCours.SetCodeProduit()
            _produitNationalEnCours.Date_creation = DateTime.Now
            _produitNationalEnCours.Code_pays = CODE_PAYS_BASE
            _produitNationalEnCours.Statut = 1

            ' The source, not the working copy, is queued for insert, so the screen keeps editing
            ' an object the data context was not given here.
            _produitNationalSource.CopyFrom(_produitNationalEnCours)


            db.ProduitNational.InsertOnSubmit(_produitNationalSource)

            Try
                ' The product row must be submitted before the nutrient and mineral rows keyed on
                ' its code are written.
                db.SubmitChanges()

                ' SauvegarderNutriments reports and discards its own errors, so only its Boolean
                ' result is checked here.
                If Not SauvegarderNutriments() Then
                    Return False
                End If
                ' Mineral parameters are saved last; their errors are reported inside the call and
                ' do not change the True result.
                SauvegarderParametresMineraux()
                Return True
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                ' Drops pending inserts and deletes, such as the queued product row when
                ' SubmitChanges throws.
                DiscardInsertsAndDeletes()
            End Try
        End If

        Return False
    End Function

    ''' <summary>
    ''' Checks the nutrient with code 1 before the generic check: it must have a value unless its
    ''' row is collapsed, and the value must lie within 0 to 100. Each failure shows a translated
    ''' message and returns False; otherwise the whole working list goes to ValiderNutriments.
    ''' </summary>
    Public Function ValiderNutrimentMS() As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim ok As Boolean = False

        ' SingleOrDefault expects at most one entry with code 1 in the working list.
        Dim nutrimentMS As NutrimentProduitNational = (From nut In _nutrimentsEnCours Where nut.Code_nutriment = 1
                                                       Select nut).SingleOrDefault
        ' A collapsed row counts as filled, so a hidden entry passes this first check even without
        ' a value.
        If Not IsNothing(nutrimentMS.Valeur) Or nutrimentMS.Etat.Visible = System.Windows.Visibility.Collapsed Then
            ok = True
        End If

        If Not (ok) Then
            MsgBox(Traduire("Attention, vous devez renseigner une valeur MS non nulle !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Return False
        End If

        ' In VB And binds tighter than Or, so this reads (category not 11 and value 0) or value
        ' below 0, or value above 100. Category 11 may keep 0: value 0 in category 11 passes,
        ' value 0 in category 5 fails, and 120 fails in any category.
        If (_produitNationalEnCours.CategorieX.Code_categorie <> 11 And nutrimentMS.Valeur = 0 Or nutrimentMS.Valeur < 0) Or nutrimentMS.Valeur > 100 Then
            MsgBox(Traduire("La valeur MS ne respecte pas les bornes", False, False, "") & " (0 - 100)", MsgBoxStyle.OkOnly, Nothing)
            Return False
        Else
            Return ValiderNutriments(_nutrimentsEnCours)
        End If
    End Function

    ''' <summary>
    ''' Saves edits to a product opened with OpenProduit. Validation uses Valider(True); then the
    ''' modification date and Statut 2 are stamped on the working copy before CopyFrom carries them
    ''' to the source.
    ''' </summary>
    Public Overrides Function ModifierProduit(ByVal produitCalcul As Boolean,
                                                            Optional ByVal produitRation As ProduitCalcul = Nothing,
                                                            Optional ByVal changerNomProduitsCalcul As Boolean = False) As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If _produitNationalEnCours.Valider(True) AndAlso ValiderNutrimentMS() Then
            _produitNationalEnCours.Date_modif = DateTime.Now
            _produitNationalEnCours.Statut = 2

            ' An empty origin is filled once: "M" when RenvoieCode finds the product name in
            ' PRODUIT_MONDIAL, otherwise "N". A non-empty origin is left as it is.
            If _produitNationalEnCours.Origine = "" Then
                If Not (GestionDonnees.RenvoieCode(_produitNationalEnCours.Nom, "PRODUIT_MONDIAL", "", "", False, True) = "") Then
                    _produitNationalEnCours.Origine = "M"
                Else
                    _produitNationalEnCours.Origine = "N"
                End If
            End If

            ' The source was stored by OpenProduit from the loaded entity, so SubmitChanges sends
            ' these copied values as an update.
            _produitNationalSource.CopyFrom(_produitNationalEnCours)

            Try
                db.SubmitChanges()

                ' Nutrient rows are rewritten only when the working list differs from the
                ' snapshot, which avoids a full delete and reinsert on every save.
                If NutrimentsModifies() Then
                    If Not SauvegarderNutriments() Then
                        Return False
                    End If
                End If

                ' Mineral parameters are saved on every successful update, whether or not they
                ' changed.
                SauvegarderParametresMineraux()
                Return True

            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                ' On failure pending updates are discarded; the working copy still holds the
                ' user's edits for another attempt.
                DiscardUpdates()
            End Try
        End If

        Return False
    End Function

    ''' <summary>
    ''' Deletes each product of listeProduits together with its nutrient rows and mineral
    ''' parameters, and cuts the link from regional and breeder products that were copied from it.
    ''' Returns False when any product could not be cleaned up or when the final submit throws.
    ''' </summary>
    Public Overrides Function SupprimerProduit(listeProduits As System.Collections.IList, Optional test As Boolean = False) As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try
            Dim toutSupprime As Boolean = True
            For Each produitNational As ProduitNational In listeProduits
                ' The private delete helpers read their keys from _produitNationalEnCours, so each
                ' product is copied there before they run; after the loop it holds a copy of the
                ' last product in the list.
                _produitNationalEnCours = New ProduitNational()
                _produitNationalEnCours.CopyFrom(produitNational)

                ' The product is queued for deletion only when both deletes succeed; otherwise it
                ' is skipped and its copies keep their link.
                If SupprimerNutriments() AndAlso SupprimerParametresMineraux() Then
                    db.ProduitNational.DeleteOnSubmit(produitNational)
                Else
                    toutSupprime = False
                    Continue For
                End If

                ' Regional products with origin "N" pointing at this code and country lose their
                ' link and are switched to origin "R".
                Dim listeProduitRegional = (From source In db.ProduitRegional
                                                Where ((source.Origine = "N" And source.Code_produit_orig = produitNational.Code_produit_national) And source.Code_entite_orig = produitNational.Code_pays)).ToList()
                For Each produitRegional In listeProduitRegional
                    produitRegional.Code_produit_orig = Nothing
                    produitRegional.Code_entite_orig = Nothing
                    produitRegional.Origine = "R"
                Next

                ' Breeder products pointing at this product likewise lose their link and are
                ' switched to origin "T".
                Dim listeProduitsEleveur = (From source In db.Produit
                                                Where ((source.Origine = "N" And source.Code_produit_orig = produitNational.Code_produit_national) And source.Code_entite_orig = produitNational.Code_pays)).ToList()
                For Each produit In listeProduitsEleveur
                    produit.Code_produit_orig = Nothing
                    produit.Code_entite_orig = Nothing
                    produit.Origine = "T"
                Next
            Next

            ' One SubmitChanges sends the queued product deletes and all unlinking updates
            ' together; nutrient and mineral rows were already submitted by the helpers.
            db.SubmitChanges()
            ' test suppresses the success message; a partial deletion shows no message but still
            ' commits the products that were cleaned up.
            If Not test AndAlso toutSupprime Then
                MsgBox(Traduire("Suppression effectuée !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            End If

            Return toutSupprime

        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes objectives first, then forage types, for the working copy's keys; a False from the
    ''' first skips the second.
    ''' </summary>
    Private Function SupprimerParametresMineraux() As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            If Not ParametresMineralRepository.SupprimerObjectifsProduitNational(_produitNationalEnCours.Code_produit_national, _produitNationalEnCours.Code_pays) Then
                Return False
            End If
            Return ParametresMineralRepository.SupprimerTypesFourrageProduitNational(_produitNationalEnCours.Code_produit_national, _produitNationalEnCours.Code_pays)
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Converts the displayed price back into Prix_kg. With Prix_ms the displayed value is stored
    ''' as is; otherwise it is divided by the value of nutrient code 1 and multiplied by 100, so
    ''' displayed 20 with value 40 gives 20 / 40 * 100 = 50. When that value is 0 Prix_kg keeps its
    ''' old value.
    ''' </summary>
    Public Overrides Sub SauvegarderPrix()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If _produitNationalEnCours.Prix_ms = True Then
            _produitNationalEnCours.Prix_kg = _produitNationalEnCours.Prix_affichage
        Else
            Dim valeurNutrimentMS As Single = 0

            For Each Element In _nutrimentsEnCours
                Dim nutriment As NutrimentProduitNational = CType(Element, NutrimentProduitNational)
                If nutriment.Code_nutriment = 1 Then
                    valeurNutrimentMS = Val(nutriment.Valeur)
                    Exit For
                End If
            Next

            If Not (valeurNutrimentMS = 0) Then _produitNationalEnCours.Prix_kg = (Val(_produitNationalEnCours.Prix_affichage) / valeurNutrimentMS) * 100
        End If
    End Sub

    ''' <summary>
    ''' Builds _nutrimentsEnCours in display order and snapshots it into _nutrimentsSource. With
    ''' ajout every nutrient gets a blank row; otherwise stored rows are copied and nutrients
    ''' without a stored row get a blank one. Rows are editable unless visu is set, and the four
    ''' NUTRIMENT_MINERAUX_ET_VITAMINES codes listed below stay read-only either way.
    ''' </summary>
    Public Overrides Function ChargerListeNutriments(Optional ByVal visu As Boolean = False, Optional ajout As Boolean = False) As Object
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim listeNutriments = NutrimentRepository.GetListeElementsOrdreAffichage(False)
            If ajout Then
                ' Fresh lists are needed here because AjouteNutriment appends to
                ' _nutrimentsEnCours.
                _nutrimentsEnCours = New List(Of NutrimentProduitNational)
                _nutrimentsSource = New List(Of NutrimentProduitNational)
                For Each nutriment In listeNutriments
                    AjouteNutriment(nutriment)
                Next
                For Each nutrimentProduitNational In _nutrimentsEnCours
                    nutrimentProduitNational.Etat.EstActive = Not visu

                    ' These four codes are read-only whatever visu says.
                    If New Integer() {NUTRIMENT_MINERAUX_ET_VITAMINES.ZNO, NUTRIMENT_MINERAUX_ET_VITAMINES.ZNOI, NUTRIMENT_MINERAUX_ET_VITAMINES.ZNOG, NUTRIMENT_MINERAUX_ET_VITAMINES.ZNOO}.Contains(nutrimentProduitNational.Code_nutriment) Then
                        nutrimentProduitNational.Etat.EstActive = False
                    End If
                Next
                ' In this branch the snapshot is taken after the editable flags are set.
                For Each nutriment In _nutrimentsEnCours
                    Dim nutrimentProduitNational As New NutrimentProduitNational
                    nutrimentProduitNational.CopyFrom(nutriment)
                    _nutrimentsSource.Add(nutrimentProduitNational)
                Next

                Return _nutrimentsEnCours
            Else

                ' Stored rows for this product's code and country are loaded once and matched in
                ' memory below.
                Dim listeNutrimentProduit = (From nutr In db.NutrimentProduitNational
                           Where nutr.Code_produit_national = _produitNationalEnCours.Code_produit_national And
                           nutr.Code_pays = _produitNationalEnCours.Code_pays
                           Select nutr).ToList


                _nutrimentsSource = New List(Of NutrimentProduitNational)
                _nutrimentsEnCours = New List(Of NutrimentProduitNational)

                For Each nutriment In listeNutriments
                    ' At most one stored row per nutrient is expected; SingleOrDefault throws on
                    ' two, which ends in the catch and a Nothing result.
                    Dim nutrimentProduit = (From nutr In listeNutrimentProduit
                                          Where nutr.Code_nutriment = nutriment.Code_nutriment
                                          Select nutr).SingleOrDefault

                    If Not (IsNothing(nutrimentProduit)) Then
                        Dim nutrimentProduitNational As New NutrimentProduitNational
                        ' The copy is a new object, so edits on screen do not change the loaded
                        ' entity.
                        nutrimentProduitNational.CopyFrom(nutrimentProduit)
                        _nutrimentsEnCours.Add(nutrimentProduitNational)
                    Else
                        AjouteNutriment(nutriment)
                    End If
                Next

                ' In this branch the snapshot is taken before the editable flags below are set.
                For Each nutriment In _nutrimentsEnCours
                    Dim nutrimentProduitNational As New NutrimentProduitNational
                    nutrimentProduitNational.CopyFrom(nutriment)
                    _nutrimentsSource.Add(nutrimentProduitNational)
                Next

                For Each nutrimentProduitNational In _nutrimentsEnCours
                    nutrimentProduitNational.Etat.EstActive = Not visu

                    If New Integer() {NUTRIMENT_MINERAUX_ET_VITAMINES.ZNO, NUTRIMENT_MINERAUX_ET_VITAMINES.ZNOI, NUTRIMENT_MINERAUX_ET_VITAMINES.ZNOG, NUTRIMENT_MINERAUX_ET_VITAMINES.ZNOO}.Contains(nutrimentProduitNational.Code_nutriment) Then
                        nutrimentProduitNational.Etat.EstActive = False

                    End If
                Next
                Return _nutrimentsEnCours
            End If

        Catch ex As Exception
            ' Errors are reported and return Nothing; the two fields may then hold partly built
            ' lists.
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Prefills a national nutrient list from another product whose rows are read according to
    ''' typeProduit. Every nutrient in display order gets a row keyed on the working product's code
    ''' and CODE_PAYS_BASE; matched rows take Valeur and Ms, unmatched ones stay empty.
    ''' _nutrimentsSource is reset to an empty list here.
    ''' </summary>
    Public Overrides Function ChargerListeNutrimentsProduitCopie(ByVal produit As Object, ByVal typeProduit As Location) As Object
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try
            _nutrimentsEnCours = New List(Of NutrimentProduitNational)
            _nutrimentsSource = New List(Of NutrimentProduitNational)

            Dim listeNutrimentProduits As IList
            Dim listeNutriments = NutrimentRepository.GetListeElementsOrdreAffichage(False)

            Select Case typeProduit
                Case Location.ELEVEUR
                    ' Breeder rows are fetched through the repository by product code, user and
                    ' user region, unlike the other sources, which are queried directly.
                    listeNutrimentProduits = NutrimentProduitRepository.GetListeElementsProduit(CType(produit, Produit).Code_produit, CType(produit, Produit).Code_user, CType(produit, Produit).Code_region_user)
                Case Location.MONDIAL
                    listeNutrimentProduits = (From nutr In db.NutrimentProduitMondial
                           Where nutr.Code_produit_mondial = CType(produit, ProduitMondial).Code_produit_mondial
                           Select nutr).ToList

                Case Location.NATIONAL
                    listeNutrimentProduits = (From nutr In db.NutrimentProduitNational
                           Where nutr.Code_produit_national = CType(produit, ProduitNational).Code_produit_national And
                              nutr.Code_pays = CODE_PAYS_BASE
                           Select nutr).ToList

                Case Location.REGIONAL
                    listeNutrimentProduits = (From nutr In db.NutrimentProduitRegional
                           Where nutr.Code_produit_regional = CType(produit, ProduitRegional).Code_produit_regional And
                               nutr.Code_region = CType(produit, ProduitRegional).Code_region
                           Select nutr).ToList()

                Case Else
                    listeNutrimentProduits = Nothing
            End Select

            For Each nutriment In listeNutriments
                Dim nutrimentProduitNational As New NutrimentProduitNational
                Dim code_nutriment = nutriment.Code_nutriment

                Dim nutrimentProduit = (From nutr In listeNutrimentProduits
                           Where nutr.Code_nutriment = code_nutriment
                           Select nutr).SingleOrDefault

                nutrimentProduitNational.Code_nutriment = nutriment.Code_nutriment
                nutrimentProduitNational.Code_pays = CODE_PAYS_BASE

                nutrimentProduitNational.NutrimentX = nutriment
                nutrimentProduitNational.Code_produit_national = _produitNationalEnCours.Code_produit_national

                ' Rows become editable only when EST_RESPONSABLE_NATION is set, and even then the
                ' four listed codes stay read-only.
                If EST_RESPONSABLE_NATION Then
                    nutrimentProduitNational.Etat.EstActive = True

                    If New Integer() {NUTRIMENT_MINERAUX_ET_VITAMINES.ZNO, NUTRIMENT_MINERAUX_ET_VITAMINES.ZNOI, NUTRIMENT_MINERAUX_ET_VITAMINES.ZNOG, NUTRIMENT_MINERAUX_ET_VITAMINES.ZNOO}.Contains(nutrimentProduitNational.Code_nutriment) Then
                        nutrimentProduitNational.Etat.EstActive = False
                    End If
                End If

                ' Gere_par records where the value came from: "M" for a mondial source, "N" for
                ' national, regional or breeder sources and for nutrients without a source value.
                If Not IsNothing(nutrimentProduit) Then
                    nutrimentProduitNational.Valeur = nutrimentProduit.Valeur
                    nutrimentProduitNational.Ms = nutrimentProduit.Ms
                    Select Case typeProduit
                        Case Location.NATIONAL, Location.REGIONAL, Location.ELEVEUR
                            nutrimentProduitNational.Gere_par = "N"
                        Case Location.MONDIAL
                            nutrimentProduitNational.Gere_par = "M"
                    End Select
                Else
                    nutrimentProduitNational.Valeur = Nothing
                    nutrimentProduitNational.Ms = False
                    nutrimentProduitNational.Gere_par = "N"
                End If
                _nutrimentsEnCours.Add(nutrimentProduitNational)
            Next

            Return (_nutrimentsEnCours)

        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Replaces the product's stored nutrient rows: it selects visible rows that have a value,
    ''' deletes every stored row for the product's code and country, inserts the selection and
    ''' rebuilds the snapshot. On error the catch reports it, discards pending inserts and deletes,
    ''' and returns False.
    ''' </summary>
    Private Function SauvegarderNutriments() As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim listeModifie = New List(Of NutrimentProduitNational)
            For Each nutrimentProduit As NutrimentProduitNational In _nutrimentsEnCours
                ' Visibility value 0 is Visible, so hidden and collapsed rows are left out of the
                ' save.
                If nutrimentProduit.Etat.Visible = 0 Then
                    If Not IsNothing(nutrimentProduit.Valeur) Then
                        ' Keys are set again here because rows built by AjouteNutriment carry the
                        ' product code present when they were built, before AjouterProduit called
                        ' SetCodeProduit.
                        nutrimentProduit.Code_produit_national = _produitNationalEnCours.Code_produit_national
                        nutrimentProduit.Code_pays = _produitNationalEnCours.Code_pays
                        ' Valeur_precedente takes the value from the snapshot, that is the value
                        ' before this edit; a nutrient missing from the snapshot gets Nothing.
                        Dim nutrimentProduitSource As NutrimentProduitNational = (From nutr As NutrimentProduitNational In _nutrimentsSource
                                            Where nutr.Code_nutriment = nutrimentProduit.Code_nutriment).SingleOrDefault
                        If Not (IsNothing(nutrimentProduitSource)) Then
                            nutrimentProduit.Valeur_precedente = nutrimentProduitSource.Valeur
                        Else
                            nutrimentProduit.Valeur_precedente = Nothing
                        End If
                        nutrimentProduit.Gere_par = nutrimentProduit.Gere_par
                        listeModifie.Add(nutrimentProduit)
                    End If
                End If
            Next

            ' All stored rows are deleted and submitted before inserting, so rows cleared in the
            ' editor disappear from the database.
            db.NutrimentProduitNational.DeleteAllOnSubmit((From np In db.NutrimentProduitNational Where np.Code_produit_national = _produitNationalEnCours.Code_produit_national And np.Code_pays = _produitNationalEnCours.Code_pays))
            db.SubmitChanges()

            For Each nutrimentProduit As NutrimentProduitNational In listeModifie
                If Not IsNothing(nutrimentProduit.Valeur) Then
                    ' Fresh instances are inserted so the rows in _nutrimentsEnCours stay
                    ' detached from the data context.
                    Dim nutrimentProduitNational As New NutrimentProduitNational
                    nutrimentProduitNational.Code_pays = Declarations.CODE_PAYS_BASE
                    ' Statut 1 is set on the edited row before CopyFrom so the inserted instance
                    ' carries it.
                    nutrimentProduit.Statut = 1
                    nutrimentProduitNational.CopyFrom(nutrimentProduit)

                    db.NutrimentProduitNational.InsertOnSubmit(nutrimentProduitNational)
                End If
            Next

            db.SubmitChanges()

            ' After a successful save the snapshot is rebuilt from the working list, so the next
            ' comparison starts from the saved state.
            _nutrimentsSource.Clear()
            For Each nutrimentProduit In _nutrimentsEnCours
                Dim nutrimentProduitNational As New NutrimentProduitNational
                nutrimentProduitNational.CopyFrom(nutrimentProduit)
                _nutrimentsSource.Add(nutrimentProduitNational)
            Next

            Return True
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    Private Function SupprimerNutriments() As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' Deletes every stored nutrient row for the working copy's code and country and
            ' submits at once, before the product delete queued later by SupprimerProduit.
            db.NutrimentProduitNational.DeleteAllOnSubmit((From ar In db.NutrimentProduitNational Where ar.Code_produit_national = _produitNationalEnCours.Code_produit_national And ar.Code_pays = _produitNationalEnCours.Code_pays))
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Starts a blank product: fresh working and source objects, both set to brand code 0 with the
    ''' matching Marque from the database, which SingleOrDefault leaves Nothing when no such brand
    ''' exists.
    ''' </summary>
    Public Overrides Function CreateNewProduit() As Object
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        _produitNationalEnCours = New ProduitNational
        _produitNationalSource = New ProduitNational

        Dim marque As Marque = (From source In db.Marque
                               Where source.Code_marque = 0).SingleOrDefault
        _produitNationalEnCours.Code_marque = 0
        _produitNationalEnCours.MarqueX = marque
        _produitNationalSource.Code_marque = 0
        _produitNationalSource.MarqueX = marque

        Return _produitNationalEnCours
    End Function

    ''' <summary>
    ''' The chosen entity becomes the source and the screen edits a new copy of it, so nothing
    ''' reaches the entity until a save calls CopyFrom.
    ''' </summary>
    Public Overrides Function OpenProduit(ByVal produitChoisi As Object) As Object
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        _produitNationalEnCours = New ProduitNational
        _produitNationalSource = CType(produitChoisi, ProduitNational)
        _produitNationalEnCours.CopyFrom(_produitNationalSource)

        Return _produitNationalEnCours
    End Function

    ''' <summary>
    ''' Computes the displayed price from Prix_kg. A missing Prix_ms defaults to True. With Prix_ms
    ''' the display equals Prix_kg; otherwise it is Prix_kg times the value of nutrient code 1
    ''' divided by 100, so 50 with value 40 gives 20. Source fields are synced at the end so loading
    ''' a price does not count as a modification.
    ''' </summary>
    Public Overrides Sub ChargerPrix()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        _produitNationalEnCours.Prix_affichage = 0

        If IsNothing(_produitNationalEnCours.Prix_ms) Then _produitNationalEnCours.Prix_ms = True
        _produitNationalSource.Prix_ms = _produitNationalEnCours.Prix_ms

        If _produitNationalEnCours.Prix_ms = True Then
            _produitNationalEnCours.Prix_affichage = Val(_produitNationalEnCours.Prix_kg)
        Else
            Dim valeurNutrimentMS As Single = 0

            'getion nutriment MS
            If Not (IsNothing(_nutrimentsEnCours)) Then
                For Each Element In _nutrimentsEnCours
                    Dim nutriment As NutrimentProduitNational = CType(Element, NutrimentProduitNational)

                    If nutriment.Code_nutriment = 1 Then
                        If Not (IsNothing(nutriment.Valeur)) Then
                            valeurNutrimentMS = Val(nutriment.Valeur)
                        End If
                        Exit For
                    End If
                Next
            End If

            ' Both numbers must be non-zero, otherwise the display stays at the 0 set above;
            ' "#.##" keeps up to two decimals, so 12.5 * 33 / 100 = 4.125 shows as 4.13.
            If Not (Val(_produitNationalEnCours.Prix_kg) = 0) And Not (Val(valeurNutrimentMS) = 0) Then _produitNationalEnCours.Prix_affichage = Format(Val(_produitNationalEnCours.Prix_kg) * valeurNutrimentMS / 100, "#.##")
        End If

        _produitNationalEnCours.Prix_kg = Val(_produitNationalEnCours.Prix_kg)
        _produitNationalSource.Prix_kg = _produitNationalEnCours.Prix_kg
        _produitNationalSource.Prix_affichage = _produitNationalEnCours.Prix_affichage
    End Sub

    ''' <summary>
    ''' Reports a change only when a snapshot exists and EstListesEgales finds the lists different;
    ''' with no snapshot it returns False.
    ''' </summary>
    Public Overrides Function NutrimentsModifies() As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Not (IsNothing(_nutrimentsSource)) Then
            If Not EstListesEgales(_nutrimentsEnCours, _nutrimentsSource) Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Checks nutrients, then mineral parameters, then the product fields, and returns True at the
    ''' first difference.
    ''' </summary>
    Public Overrides Function ModificationApportee() As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Me.NutrimentsModifies Then Return True
        If Me.ParametresMineralModifies Then Return True

        Return Not EstClassEgal(_produitNationalEnCours, _produitNationalSource)
    End Function


    ''' <summary>
    ''' Only mineral-type products are checked. For each list, a working list against a missing
    ''' source list counts as a change, and a missing working list counts as no change.
    ''' </summary>
    Function ParametresMineralModifies() As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Me._produitNationalEnCours.EstUnTypeMineral Then
            If Not (IsNothing(_produitNationalEnCours.ListeObjectifs)) AndAlso Not (IsNothing(_produitNationalSource.ListeObjectifs)) Then
                If Not EstListesEgales(_produitNationalEnCours.ListeObjectifs, _produitNationalSource.ListeObjectifs) Then
                    Return True
                End If
            Else
                If Not (IsNothing(_produitNationalEnCours.ListeObjectifs)) Then
                    Return True
                End If
            End If

            If Not (IsNothing(_produitNationalEnCours.ListeTypesFourrages)) AndAlso Not (IsNothing(_produitNationalSource.ListeTypesFourrages)) Then
                If Not EstListesEgales(_produitNationalEnCours.ListeTypesFourrages, _produitNationalSource.ListeTypesFourrages) Then
                    Return True
                End If
            Else
                If Not (IsNothing(_produitNationalEnCours.ListeTypesFourrages)) Then
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Appends a blank row (no value, Ms False) for the given nutrient, keyed on the working
    ''' product's current code, and returns the whole list. Code_pays is left unset here;
    ''' SauvegarderNutriments sets it before saving.
    ''' </summary>
    Public Overrides Function AjouteNutriment(ByVal nutriment As Nutriment) As Object
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim nutrimentProduit As New NutrimentProduitNational
            nutrimentProduit.Code_produit_national = _produitNationalEnCours.Code_produit_national
            nutrimentProduit.Code_nutriment = nutriment.Code_nutriment
            nutrimentProduit.NutrimentX = NutrimentRepository.GetElementByCode(nutriment.Code_nutriment)
            nutrimentProduit.Ms = False
            nutrimentProduit.Valeur = Nothing
            _nutrimentsEnCours.Add(nutrimentProduit)
            Return _nutrimentsEnCours
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            DiscardInsertsAndDeletes()
            Return Nothing
        End Try
    End Function

#End Region

#Region "Proprietes"

    Public Overrides ReadOnly Property CodeProduit() As Integer
        Get
            ' ProduitEnCours is typed Object, so Code_produit_national is resolved late, at run
            ' time, on the working copy.
            Return ProduitEnCours.Code_produit_national
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Lists non-obsolete base-country products sorted by Nom, limited to the default brand or
    ''' brand 0 unless toutesLesMarques is set. Each Couleur is reset to 1, and EstTransfere is set
    ''' when listeProduitsTransferes holds a product with the same code and country.
    ''' </summary>
    Public Overrides Function ChargerListeProduits(Optional ByVal listeProduitsTransferes As IList = Nothing,
                                          Optional codeRegion As Integer = Nothing, Optional ByVal toutesLesMarques As Boolean = False) As Object
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try
            Dim liste As List(Of ProduitNational)
            If toutesLesMarques Then
                liste = (From pr In db.ProduitNational
                         Where pr.Obsolete = 0 And
                                pr.Code_pays = CODE_PAYS_BASE
                         Select pr).OrderBy(Function(pr) pr.Nom).ToList
            Else
                liste = (From pr In db.ProduitNational
                         Where pr.Obsolete = 0 And
                                pr.Code_pays = CODE_PAYS_BASE And
                                (pr.Code_marque = CODE_MARQUE_DEFAUT Or pr.Code_marque = 0)
                         Select pr).OrderBy(Function(pr) pr.Nom).ToList
            End If

            For Each produit As ProduitNational In liste
                produit.Couleur = 1

                ' Without a transfer list every product is flagged as not transferred.
                If Not (IsNothing(listeProduitsTransferes)) Then
                    Dim produitTransfere As ProduitNational = (From pr In listeProduitsTransferes
                                    Where pr.Code_produit_national = produit.Code_produit_national And
                                         pr.Code_pays = produit.Code_pays
                                    Select pr).FirstOrDefault
                    If Not (IsNothing(produitTransfere)) Then
                        produit.EstTransfere = True
                    Else
                        produit.EstTransfere = False
                    End If
                Else
                    produit.EstTransfere = False
                End If
            Next

            Return liste
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Marks each national product in source with Couleur 1 when destination already holds a
    ''' counterpart and 2 otherwise. A mondial product matches by equal Nom; regional and breeder
    ''' products match when Code_produit_orig and Code_entite_orig equal this product's code and
    ''' country. A Nothing destination makes every product 2, and the same list is returned, changed
    ''' in place.
    ''' </summary>
    Public Overrides Function ChargerCouleurSource(source As IList, destination As IList) As IList
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        For Each prod As ProduitNational In source
            Dim estCorrespondant As Boolean = False

            If Not (IsNothing(destination)) Then
                For Each elem In destination
                    If TypeOf (elem) Is ProduitMondial Then
                        If CType(elem, ProduitMondial).Nom = prod.Nom Then
                            estCorrespondant = True
                            Exit For
                        End If
                    End If

                    If TypeOf (elem) Is ProduitRegional Then
                        If CType(elem, ProduitRegional).Code_produit_orig = prod.Code_produit_national And
                            CType(elem, ProduitRegional).Code_entite_orig = prod.Code_pays Then

                            estCorrespondant = True
                            Exit For
                        End If
                    End If

                    If TypeOf (elem) Is Produit Then
                        If CType(elem, Produit).Code_produit_orig = prod.Code_produit_national And
                            CType(elem, Produit).Code_entite_orig = prod.Code_pays Then
                            estCorrespondant = True
                            Exit For
                        End If
                    End If
                Next
            End If

            If estCorrespondant Then
                prod.Couleur = 1
            Else
                prod.Couleur = 2
            End If
        Next

        Return source
    End Function

    ''' <summary>
    ''' For a mondial source, national products whose origin is not "M" get Couleur 2 and the others
    ''' 1; for any other source every product gets 1.
    ''' </summary>
    Public Overrides Function ChargerCouleurDestination(destination As IList, ByVal locationSource As Location) As IList
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        For Each prod As ProduitNational In destination
            If Not (IsNothing(locationSource)) Then
                If locationSource = Location.MONDIAL Then
                    If prod.Origine <> "M" Then
                        prod.Couleur = 2
                    Else
                        prod.Couleur = 1
                    End If
                Else
                    prod.Couleur = 1
                End If
            End If

        Next

        Return destination

    End Function

    ''' <summary>
    ''' Builds the product's ListeNutrimentsTransfert: one Nutriment per nutrient in display order,
    ''' filled from stored rows, with ValeurSource and MsSource kept for later comparison. The list
    ''' is built once per product unless onForce asks for a rebuild.
    ''' </summary>
    Public Overrides Function ChargerNutrimentsProduit(produit As Object, Optional association As String = "", Optional listeNutrimentsSource As IList = Nothing, Optional onForce As Boolean = False) As Object
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim produitNational = CType(produit, ProduitNational)

        If IsNothing(produitNational.ListeNutrimentsTransfert) Or onForce Then
            Dim nutrimentProduitNational = (From source In db.NutrimentProduitNational
                                            Where source.Code_pays = produitNational.Code_pays And
                                                source.Code_produit_national = produitNational.Code_produit_national
                                            Select source).ToList

            Dim listeNutriments = NutrimentRepository.GetListeElementsOrdreAffichage(False)

            produitNational.ListeNutrimentsTransfert = New List(Of Nutriment)
            For Each nutriment As Nutriment In listeNutriments
                Dim nutrimentPN As NutrimentProduitNational = (From source As NutrimentProduitNational In nutrimentProduitNational
                                                                Where source.Code_nutriment = nutriment.Code_nutriment).SingleOrDefault
                If Not (IsNothing(nutrimentPN)) Then
                    nutriment.Valeur = nutrimentPN.Valeur
                    nutriment.Ms = nutrimentPN.Ms
                    nutriment.Gere_par = nutrimentPN.Gere_par
                Else
                    ' Nutrients without a stored row get no value and no Gere_par; Ms is not reset
                    ' here.
                    nutriment.Gere_par = Nothing
                    nutriment.Valeur = Nothing
                End If
                nutriment.Couleur = 1
                nutriment.CouleurValeur = 1
                nutriment.ValeurSource = nutriment.Valeur
                nutriment.MsSource = nutriment.Ms
                nutriment = CType(CloneObjet(nutriment), Nutriment)
                produitNational.ListeNutrimentsTransfert.Add(nutriment)
            Next

        End If


        ' A non-empty association stamps Gere_par on every entry and, when listeNutrimentsSource
        ' is given, takes Valeur and Ms from the matching source nutrient, clearing Valeur where
        ' none matches. ValeurSource is untouched, so CopierValeursNutriments can still restore
        ' the stored values.
        If Not (association = "") Then
            If Not (IsNothing(produitNational.ListeNutrimentsTransfert)) Then
                For Each nutriment As Nutriment In produitNational.ListeNutrimentsTransfert
                    nutriment.Gere_par = association
                    If Not (IsNothing(listeNutrimentsSource)) Then
                        Dim nutrimentTrouve = (From nutrimentSource In listeNutrimentsSource
                                  Where nutrimentSource.Code_nutriment = nutriment.Code_nutriment).SingleOrDefault
                        If Not (IsNothing(nutrimentTrouve)) Then
                            nutriment.Valeur = nutrimentTrouve.Valeur
                            nutriment.Ms = nutrimentTrouve.ms
                        Else
                            nutriment.Valeur = Nothing
                        End If
                    End If
                Next
            End If
        End If

        Return produitNational

    End Function

    ''' <summary>
    ''' For each nutrient of the source product, restores Valeur and Ms from ValeurSource and
    ''' MsSource, records the destination's values, and sets colours and Gere_par.
    ''' ChargerNutrimentsProduit must have filled the source's transfer list first; when the
    ''' destination has no list, entries only get their values restored. A mondial destination only
    ''' records its values with CouleurDestination 1. The source's transfer list is returned.
    ''' </summary>
    Public Overrides Function CopierValeursNutriments(ByVal source As Object, ByVal destination As Object) As IList
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim produitSource As ProduitNational = CType(source, ProduitNational)
        If TypeOf (destination) Is Produit Or TypeOf (destination) Is ProduitRegional Then
            Dim produitDestination = destination
            Dim estModifie As Boolean = False

            ' produitDestination is typed Object, so these members resolve late; estModifie is
            ' True when the destination was copied from this very product, matched by code and
            ' country.
            If CBool(produitDestination.Code_produit_orig = produitSource.Code_produit_national And produitDestination.Code_entite_orig = produitSource.Code_pays) Then
                estModifie = True
            End If

            For Each nutriment As Nutriment In produitSource.ListeNutrimentsTransfert
                nutriment.CouleurValeur = 1
                nutriment.Valeur = nutriment.ValeurSource
                nutriment.Ms = nutriment.MsSource
                If Not (IsNothing(produitDestination.ListeNutrimentsTransfert)) Then
                    Dim nutrimentDestination = (From prod In CType(produitDestination.ListeNutrimentsTransfert, List(Of Nutriment))
                                                Where prod.Code_nutriment = nutriment.Code_nutriment
                                             Select prod).SingleOrDefault
                    If Not (IsNothing(nutrimentDestination)) Then
                        nutriment.ValeurDestination = nutrimentDestination.Valeur
                        nutriment.MsDestination = nutrimentDestination.Ms
                        ' Covers an unrelated destination, or a linked one whose Gere_par is set
                        ' and not "N". Linked with Gere_par "M" and value 5: CouleurDestination
                        ' and CouleurValeur become 3 and the entry takes 5, its Ms and "M".
                        ' Unlinked with any values: CouleurDestination 3 and Gere_par "N".
                        If Not estModifie OrElse (Not IsNothing(nutrimentDestination.Gere_par) AndAlso nutrimentDestination.Gere_par <> "N") Then
                            If (IsNothing(nutrimentDestination.Valeur) And IsNothing(nutriment.ValeurSource)) And estModifie Then
                                nutriment.CouleurDestination = 1
                                nutriment.Gere_par = "N"
                            Else
                                nutriment.CouleurDestination = 3
                                If estModifie Then
                                    nutriment.Valeur = nutrimentDestination.Valeur
                                    nutriment.Ms = nutrimentDestination.Ms
                                    nutriment.CouleurValeur = 3
                                    nutriment.Gere_par = nutrimentDestination.Gere_par
                                Else
                                    nutriment.Gere_par = "N"
                                End If
                            End If
                        Else
                            ' Linked destination managed by "N" or with no Gere_par: colour 3 only
                            ' when the destination lacks a value the source has, else 1; Gere_par
                            ' is "N" in both cases.
                            If IsNothing(nutrimentDestination.Valeur) And Not IsNothing(nutriment.ValeurSource) Then
                                nutriment.CouleurDestination = 3
                                nutriment.Gere_par = "N"
                            Else
                                nutriment.CouleurDestination = 1
                                nutriment.Gere_par = "N"

                            End If
                        End If
                    End If
                End If
            Next
        Else
            Dim produitDestination = CType(destination, ProduitMondial)

            For Each nutriment As Nutriment In produitSource.ListeNutrimentsTransfert
                nutriment.CouleurValeur = 1
                nutriment.Valeur = nutriment.ValeurSource
                nutriment.Ms = nutriment.MsSource
                If Not (IsNothing(produitDestination.ListeNutrimentsTransfert)) Then
                    Dim nutrimentDestination = (From prod In CType(produitDestination.ListeNutrimentsTransfert, List(Of Nutriment))
                                                Where prod.Code_nutriment = nutriment.Code_nutriment
                                             Select prod).SingleOrDefault
                    If Not (IsNothing(nutrimentDestination)) Then
                        nutriment.ValeurDestination = nutrimentDestination.Valeur
                        nutriment.MsDestination = nutrimentDestination.Ms
                    End If
                    nutriment.CouleurDestination = 1
                End If
            Next
        End If

        Return CType(source, ProduitNational).ListeNutrimentsTransfert
    End Function

    ''' <summary>
    ''' Applies ChargerCouleurDestination first, then raises to Couleur 4 every national destination
    ''' product copied from a product in source: origin "M" matched on the mondial code, or origin
    ''' "R" matched on regional code and region. listeDestinations is ByRef and receives the updated
    ''' list. Other source locations keep only the base colours.
    ''' </summary>
    Public Overrides Function ChargerCouleurProduitsDestination(source As IList, ByRef listeDestinations As IList, locationSource As Location) As IList
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If Not IsNothing(listeDestinations) Then
            listeDestinations = ChargerCouleurDestination(listeDestinations, locationSource)

            If Not (IsNothing(source)) Then
                For Each objet In listeDestinations
                    Select Case locationSource
                        Case Location.MONDIAL

                            For Each prodMondial As ProduitMondial In source
                                If TypeOf (objet) Is ProduitNational Then
                                    If CType(objet, ProduitNational).Origine = "M" Then
                                        If CType(objet, ProduitNational).Code_produit_orig = prodMondial.Code_produit_mondial Then
                                            CType(objet, ProduitNational).Couleur = 4
                                        End If
                                    End If
                                End If
                            Next
                        Case Location.REGIONAL
                            For Each prodRegional As ProduitRegional In source
                                If TypeOf (objet) Is ProduitNational Then
                                    If CType(objet, ProduitNational).Origine = "R" Then
                                        If CType(objet, ProduitNational).Code_produit_orig = prodRegional.Code_produit_regional And
                                            CType(objet, ProduitNational).Code_entite_orig = prodRegional.Code_region Then
                                            CType(objet, ProduitNational).Couleur = 4
                                        End If
                                    End If
                                End If
                            Next
                    End Select
                Next
            End If
        End If

        Return listeDestinations
    End Function
    ''' <summary>
    ''' Writes objectives and forage types for the working copy, then rebuilds the source's lists
    ''' from CloneObjet results so ParametresMineralModifies compares against the saved state.
    ''' </summary>
    Public Sub SauvegarderParametresMineraux()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' A product that is not a mineral type is saved with two empty lists instead of
            ' whatever it held.
            If Not Me._produitNationalEnCours.EstUnTypeMineral Then
                Me._produitNationalEnCours.ListeObjectifs = New List(Of ObjectifMineral)
                Me._produitNationalEnCours.ListeTypesFourrages = New List(Of TypeFourrage)

            End If

            ParametresMineralRepository.SauvegarderObjectifsProduitNational(Me._produitNationalEnCours.ListeObjectifs, Me._produitNationalEnCours.Code_produit_national, Me._produitNationalEnCours.Code_pays)

            ParametresMineralRepository.SauvegarderTypesFourragesProduitNational(Me._produitNationalEnCours.ListeTypesFourrages, Me._produitNationalEnCours.Code_produit_national, Me._produitNationalEnCours.Code_pays)

            ' Source lists are rebuilt only when the working lists exist; a Nothing working list
            ' leaves the source's old list untouched.
            If Not IsNothing(_produitNationalEnCours.ListeTypesFourrages) Then
                If Not IsNothing(_produitNationalSource.ListeTypesFourrages) Then
                    _produitNationalSource.ListeTypesFourrages.Clear()
                End If

                _produitNationalSource.ListeTypesFourrages = New List(Of TypeFourrage)
                For Each typeFourrage As TypeFourrage In _produitNationalEnCours.ListeTypesFourrages
                    Dim tf = CType(CloneObjet(typeFourrage), TypeFourrage)
                    _produitNationalSource.ListeTypesFourrages.Add(tf)
                Next
            End If

            If Not IsNothing(_produitNationalEnCours.ListeObjectifs) Then
                If Not IsNothing(_produitNationalSource.ListeObjectifs) Then
                    _produitNationalSource.ListeObjectifs.Clear()
                End If

                _produitNationalSource.ListeObjectifs = New List(Of ObjectifMineral)
                For Each Objectif As ObjectifMineral In _produitNationalEnCours.ListeObjectifs
                    Dim obj = CType(CloneObjet(Objectif), ObjectifMineral)
                    _produitNationalSource.ListeObjectifs.Add(obj)
                Next
            End If

        Catch ex As Exception
            ' Errors are only reported; callers such as AjouterProduit and ModifierProduit still
            ' return True afterwards.
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub
End Class
