' Acts as the view model for one regional product. It keeps two copies of the product and two
' lists of its nutrients: an editable current copy and a source snapshot, and comparing them tells
' whether anything changed. Loading runs in this order: CreateNewProduit or OpenProduit, then
' ChargerListeNutriments (or ChargerListeNutrimentsProduitCopie), then ChargerPrix and the
' mineral-parameter loaders. AjouterProduit and ModifierProduit validate the current copy, copy it
' into the source and submit through the shared LINQ to SQL context db, then rewrite nutrients and
' mineral parameters. The rest of the file serves the transfer screens: it builds cached nutrient
' lists and sets colour codes on products and nutrients, comparing a source list with a
' destination list by origin keys or by name.
Imports System.Data.Linq.SqlClient
Imports System.Reflection
Imports System.Windows
Imports Microsoft.Win32

Public Class ProduitRegionalViewModel
    Inherits ProduitCommunViewModel

#Region "Declaration des variables"

    ''' <summary>
    ''' The copy the editor changes and every validation and save step reads. CreateNewProduit and
    ''' OpenProduit replace it, and so does each pass of the SupprimerProduit loop, so after a
    ''' delete it holds the last product processed.
    ''' </summary>
    Private _produitRegionalEnCours As ProduitRegional
    ''' <summary>
    ''' The reference copy for change detection. After OpenProduit it is the chosen object itself.
    ''' AjouterProduit inserts this object, and ModifierProduit copies the current copy into it just
    ''' before SubmitChanges, so it is the object through which saves reach db.
    ''' </summary>
    Private _produitRegionalSource As ProduitRegional
    ''' <summary>
    ''' Holds one entry per nutrient, in display order, built by ChargerListeNutriments or
    ''' ChargerListeNutrimentsProduitCopie. Entries whose Valeur is Nothing stay in memory but
    ''' SauvegarderNutriments does not store them.
    ''' </summary>
    Private _nutrimentsEnCours As List(Of NutrimentProduitRegional)
    ''' <summary>
    ''' Holds the snapshot copies made with CopyFrom after each load and each save.
    ''' NutrimentsModifies compares against it, and SauvegarderNutriments takes Valeur_precedente
    ''' from it.
    ''' </summary>
    Private _nutrimentsSource As List(Of NutrimentProduitRegional)

#End Region

#Region "Declaration des propriétés"

    Public Overrides ReadOnly Property ProduitEnCours As Object
        Get
            Return _produitRegionalEnCours
        End Get
    End Property

    Public Overrides Function GetProduitEnCours() As Object
        Return _produitRegionalEnCours
    End Function

    ''' <summary>
    ''' Returns the live current list rather than the snapshot, so edits made through the returned
    ''' list are what the save methods see.
    ''' </summary>
    Public Overrides Function GetListeNutrimentsEnCours() As System.Collections.IList
        Return _nutrimentsEnCours
    End Function

    ''' <summary>
    ''' Builds the label of the product this one was taken from. Origine "M" looks up a world
    ''' product by code only. Origine "N" looks up a national product by code and uses
    ''' Code_entite_orig as the country. Any other origin, or a lookup with no match, gives an empty
    ''' string. SingleOrDefault throws if more than one row matches.
    ''' </summary>
    Public Overrides ReadOnly Property NomProduitOrig As String
        Get
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
            'récupération origine
            If (_produitRegionalEnCours.Origine <> "N" And _produitRegionalEnCours.Origine <> "M") Then Return ""
            If _produitRegionalEnCours.Origine = "M" Then
                Dim prodMondial = (From source In db.ProduitMondial Where source.Code_produit_mondial = _produitRegionalEnCours.Code_produit_orig).SingleOrDefault
                If IsNothing(prodMondial) Then Return ""
                Return TraitementChaines.Traduire("Produit mondial : ") & prodMondial.Nom
            Else
                ' For national products the origin entity code is matched against Code_pays,
                ' because a national product is keyed by code and country.
                Dim prodNational = (From source In db.ProduitNational Where source.Code_produit_national = _produitRegionalEnCours.Code_produit_orig And source.Code_pays = _produitRegionalEnCours.Code_entite_orig).SingleOrDefault
                If IsNothing(prodNational) Then Return ""
                Return TraitementChaines.Traduire("Produit national : ") & prodNational.Nom
            End If
        End Get
    End Property

#End Region

#Region "Implémentation des méthodes abstraites"

    ''' <summary>
    ''' Loads the forage types for both copies, keyed on the source's product code and region, so
    ''' the source must already be set by OpenProduit or CreateNewProduit. Each copy gets the result
    ''' of its own call, so ParametresMineralModifies has two lists to compare. Errors are logged
    ''' and swallowed, which leaves both lists as they were.
    ''' </summary>
    Public Overrides Sub ChargerListeTypesFourrages()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            _produitRegionalSource.ListeTypesFourrages = ParametresMineralRepository.ChargerListeTypesFourragesProduitRegional(_produitRegionalSource.Code_produit_regional, _produitRegionalSource.Code_region)
            _produitRegionalEnCours.ListeTypesFourrages = ParametresMineralRepository.ChargerListeTypesFourragesProduitRegional(_produitRegionalSource.Code_produit_regional, _produitRegionalSource.Code_region)
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same pattern as ChargerListeTypesFourrages, but for the mineral objectives: two
    ''' repository calls keyed on the source's code and region, and errors are logged only.
    ''' </summary>
    Public Overrides Sub ChargerListeObjectifsMineraux()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            _produitRegionalSource.ListeObjectifs = ParametresMineralRepository.ChargerListeObjectifsMinerauxProduitRegional(_produitRegionalSource.Code_produit_regional, _produitRegionalSource.Code_region)
            _produitRegionalEnCours.ListeObjectifs = ParametresMineralRepository.ChargerListeObjectifsMinerauxProduitRegional(_produitRegionalSource.Code_produit_regional, _produitRegionalSource.Code_region)
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
        End Try
    End Sub

    Public Overrides Function GetListeElements(obsolete As Boolean, codeRegion As Integer, Optional toutesLesMarques As Boolean = False, Optional mineraux As Boolean = False) As System.Collections.Generic.List(Of ProduitRegional)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Return ProduitRegionalRepository.GetListeElementsParam(obsolete, codeRegion, toutesLesMarques, mineraux)
    End Function

    ''' <summary>
    ''' Runs its steps in a fixed order: field validation in insert mode, then the MS and nutrient
    ''' checks, then a new code, creation date, base region and status 1. The current copy is then
    ''' copied into the source and the source is queued for insert and submitted. Only then are
    ''' nutrients and mineral parameters written. An exception is logged, pending inserts and
    ''' deletes are discarded, and the method returns False.
    ''' </summary>
    Public Overrides Function AjouterProduit() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        If _produitRegionalEnCours.Valider(False) = False Then Return False
        If ValiderNutrimentMS() = False Then Return False
        ' The code must be assigned before CopyFrom and before the nutrient save, because
        ' SauvegarderNutriments takes Code_produit_regional from the current copy for every
        ' nutrient row.
        _produitRegionalEnCours.SetCodeProduit()
        _produitRegionalEnCours.Date_creation = Date.Now
        ' The region is forced to CODE_REGION_BASE. SauvegarderNutriments and
        ' SauvegarderParametresMineraux read the region from the current copy, so their rows carry
        ' this same region.
        _produitRegionalEnCours.Code_region = CODE_REGION_BASE
        _produitRegionalEnCours.Statut = 1
        _produitRegionalSource.CopyFrom(_produitRegionalEnCours)
        ' The source object is inserted, not the current copy, which therefore stays a separate
        ' object the editor can keep changing.
        db.ProduitRegional.InsertOnSubmit(_produitRegionalSource)
        Try
            db.SubmitChanges()
            'sauvegarde des nutriments
            If SauvegarderNutriments() = False Then Return False
            ' SauvegarderParametresMineraux logs its own errors and returns nothing, so only a
            ' product submit failure or a nutrient save failure can make this method return False.
            SauvegarderParametresMineraux()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            DiscardInsertsAndDeletes()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Validates in update mode and stamps the modification date and status 2. It fills an empty
    ''' origin, then copies the current copy into the source and submits. Nutrients are rewritten
    ''' only when they differ from the snapshot, and mineral parameters are always saved. An
    ''' exception is logged, pending updates are discarded, and the method returns False.
    ''' </summary>
    Public Overrides Function ModifierProduit(produitCalcul As Boolean, Optional produitRation As ProduitCalcul = Nothing, Optional changerNomProduitsCalcul As Boolean = False) As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        If _produitRegionalEnCours.Valider(True) = False Then Return False
        If ValiderNutrimentMS() = False Then Return False
        _produitRegionalEnCours.Date_modif = Date.Now
        _produitRegionalEnCours.Statut = 2
        ' gestion origine 
        If _produitRegionalEnCours.Origine = "" Then
            If GestionDonnees.RenvoieCode(_produitRegionalEnCours.Nom, "PRODUIT_NATIONAL") <> "" Then
                _produitRegionalEnCours.Origine = "N"
            Else
                _produitRegionalEnCours.Origine = "R"
            End If
        End If
        _produitRegionalSource.CopyFrom(_produitRegionalEnCours)
        Try
            db.SubmitChanges()
            'sauvegarde nutriments
            If NutrimentsModifies() = True Then
                If SauvegarderNutriments() = False Then Return False
            End If
            SauvegarderParametresMineraux()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            DiscardUpdates()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Checks the nutrient with code 1 in the current list, which the messages call MS. That
    ''' nutrient counts as present when it has a value or when its row is collapsed. Its value must
    ''' then fall in range, and if both checks pass the whole list goes through ValiderNutriments
    ''' from the base class.
    ''' </summary>
    Public Function ValiderNutrimentMS() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim present As Boolean = False
        ' SingleOrDefault expects at most one entry with code 1. The loaders add exactly one entry
        ' per nutrient of the display list.
        Dim nutMS = (From nut In _nutrimentsEnCours Where nut.Code_nutriment = 1).SingleOrDefault
        'verification presence
        If Not IsNothing(nutMS.Valeur) Or nutMS.Etat.Visible = Visibility.Collapsed Then
            present = True
        End If
        If present = False Then
            MsgBox(TraitementChaines.Traduire("Attention, vous devez renseigner une valeur MS non nulle !"))
            Return False
        End If
        'verification valeur MS
        If (Not _produitRegionalEnCours.CategorieX.Code_categorie = 11) AndAlso (nutMS.Valeur = 0) OrElse nutMS.Valeur < 0 OrElse nutMS.Valeur > 100 Then
            MsgBox(TraitementChaines.Traduire("La valeur MS ne respecte pas les bornes") & " (0 - 100)")
            Return False
        End If
        Return ValiderNutriments(_nutrimentsEnCours)

    End Function

    ''' <summary>
    ''' Handles each product by copying it into the current copy, so the helper methods read its
    ''' keys. It then removes compositions, price types, nutrients and mineral parameters. If all
    ''' four succeed the product is queued for deletion; otherwise the product is kept and the
    ''' overall result becomes False. Calculation products that point back to a deleted product are
    ''' detached. One final SubmitChanges sends the queued deletions and detachments together.
    ''' </summary>
    Public Overrides Function SupprimerProduit(listeProduits As System.Collections.IList, Optional test As Boolean = False) As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            Dim toutSupprime As Boolean = True
            For Each produit As ProduitRegional In listeProduits
                _produitRegionalEnCours = New ProduitRegional
                _produitRegionalEnCours.CopyFrom(produit)
                'suppression des composés
                If SupprimerCompositionProduit() AndAlso SupprimerTypePrix() AndAlso SupprimerNutriments() AndAlso SupprimerParametresMineraux() Then
                    db.ProduitRegional.DeleteOnSubmit(produit)
                Else
                    toutSupprime = False
                    Continue For
                End If
                Dim prodOrig = produit.Code_produit_regional
                Dim entOrig = produit.Code_region
                ' Finds the calculation products whose origin is "R" and whose origin code and
                ' entity match this regional product. Each is relabelled with origin "T" and its
                ' origin keys are cleared, so no row keeps pointing to the deleted product.
                Dim listeProduitsCalculOrig = (From source In db.Produit Where source.Origine = "R" And source.Code_produit_orig = prodOrig And source.Code_entite_orig = entOrig).ToList
                For Each produitCalcul In listeProduitsCalculOrig
                    produitCalcul.Code_produit_orig = Nothing
                    produitCalcul.Code_entite_orig = Nothing
                    produitCalcul.Origine = "T"
                Next
            Next
            db.SubmitChanges()
            ' The test flag suppresses the confirmation box. No box is shown when at least one
            ' product was kept, and then the caller gets False.
            If Not test AndAlso toutSupprime Then MsgBox(TraitementChaines.Traduire("Suppression effectuée !"))
            Return toutSupprime
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the objectives first and then the forage types, keyed by the current copy's code and
    ''' region. The forage types are not touched if deleting the objectives returns False.
    ''' </summary>
    Private Function SupprimerParametresMineraux() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            If Not ParametresMineralRepository.SupprimerObjectifsProduitRegional(_produitRegionalEnCours.Code_produit_regional, _produitRegionalEnCours.Code_region) Then Return False
            Return ParametresMineralRepository.SupprimerTypesFourrageProduitRegional(_produitRegionalEnCours.Code_produit_regional, _produitRegionalEnCours.Code_region)
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Turns the displayed price back into Prix_kg and is the inverse of ChargerPrix. When Prix_ms
    ''' is True, or Nothing and so set to True, the displayed price is stored as it is. Otherwise it
    ''' is divided by the value of nutrient code 1 and multiplied by 100. For example, 20 displayed
    ''' with a value of 80 gives 20 / 80 * 100 = 25.
    ''' </summary>
    Public Overrides Sub SauvegarderPrix()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        'sauvegarde de true si le prix ms est vide
        If IsNothing(_produitRegionalEnCours.Prix_ms) Then _produitRegionalEnCours.Prix_ms = True
        Dim valeurMS As Single
        If _produitRegionalEnCours.Prix_ms = True Then
            _produitRegionalEnCours.Prix_kg = Val(_produitRegionalEnCours.Prix_affichage)
        Else
            valeurMS = 0
            For Each nutr In _nutrimentsEnCours
                If nutr.Code_nutriment = 1 Then
                    valeurMS = Val(nutr.Valeur)
                    Exit For
                End If
            Next
            ' When the code 1 value is 0, or no code 1 entry exists, the division is skipped and
            ' Prix_kg keeps its previous value.
            If valeurMS <> 0 Then
                _produitRegionalEnCours.Prix_kg = ((Val(_produitRegionalEnCours.Prix_affichage) / valeurMS) * 100)
            End If
        End If

        _produitRegionalEnCours.Prix_ms = Val(_produitRegionalEnCours.Prix_ms) <> 0
        _produitRegionalEnCours.Prix_kg = Val(_produitRegionalEnCours.Prix_kg)
    End Sub

    ''' <summary>
    ''' In add mode it builds one empty entry per nutrient through AjouteNutriment. Otherwise it
    ''' loads the stored rows for this product and region and copies the matching row for each
    ''' nutrient, adding an empty entry when none exists. Entries are editable unless visu is set,
    ''' and a snapshot copy of each entry goes into _nutrimentsSource. Any exception is logged and
    ''' the method returns Nothing.
    ''' </summary>
    Public Overrides Function ChargerListeNutriments(Optional visu As Boolean = False, Optional ajout As Boolean = False) As Object
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            Dim listeNutriments As List(Of Nutriment) = NutrimentRepository.GetListeElementsOrdreAffichage()
            If ajout Then
                'en mode ajout
                _nutrimentsEnCours = New List(Of NutrimentProduitRegional)
                _nutrimentsSource = New List(Of NutrimentProduitRegional)
                For Each nutriment As Nutriment In listeNutriments
                    AjouteNutriment(nutriment)
                Next
                For Each nutriment As NutrimentProduitRegional In _nutrimentsEnCours
                    nutriment.Etat.EstActive = Not visu
                    ' Nutrient codes 133, 134, 135 and 136 are always made inactive, whether or
                    ' not visu is set.
                    If (New Integer() {133, 134, 135, 136}.Contains(nutriment.Code_nutriment)) Then
                        nutriment.Etat.EstActive = False
                    End If
                Next
                ' In add mode the snapshot is taken after the active flags are set, whereas in
                ' edit mode it is taken before them.
                For Each nutriment As NutrimentProduitRegional In _nutrimentsEnCours
                    Dim nutSrc As New NutrimentProduitRegional
                    nutSrc.CopyFrom(nutriment)
                    _nutrimentsSource.Add(nutSrc)
                Next
                Return _nutrimentsEnCours
            Else
                'en mode modif ou visu
                Dim listeNutrimentsProduit = (From nutr In db.NutrimentProduitRegional Where nutr.Code_produit_regional = _produitRegionalEnCours.Code_produit_regional And nutr.Code_region = _produitRegionalEnCours.Code_region).ToList
                _nutrimentsSource = New List(Of NutrimentProduitRegional)
                _nutrimentsEnCours = New List(Of NutrimentProduitRegional)
                For Each nutriment As Nutriment In listeNutriments
                    Dim nutCode As Integer = nutriment.Code_nutriment
                    'recherche dans produit si il existe
                    Dim nutProdExiste = (From np In listeNutrimentsProduit Where np.Code_nutriment = nutCode).SingleOrDefault
                    If Not IsNothing(nutProdExiste) Then
                        Dim nutrim As New NutrimentProduitRegional
                        ' The stored row is copied into a new object, so edits in the form change
                        ' the copy and not the row returned by the query.
                        nutrim.CopyFrom(nutProdExiste)
                        _nutrimentsEnCours.Add(nutrim)
                    Else
                        AjouteNutriment(nutriment)
                    End If
                Next
                For Each nutriment As NutrimentProduitRegional In _nutrimentsEnCours
                    Dim nutSrc As New NutrimentProduitRegional
                    nutSrc.CopyFrom(nutriment)
                    _nutrimentsSource.Add(nutSrc)
                Next
                For Each nutriment As NutrimentProduitRegional In _nutrimentsEnCours
                    nutriment.Etat.EstActive = Not visu
                    If (New Integer() {133, 134, 135, 136}.Contains(nutriment.Code_nutriment)) Then
                        nutriment.Etat.EstActive = False
                    End If
                Next
                Return _nutrimentsEnCours
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the current nutrient list for a regional product copied from a product of another
    ''' level. typeProduit selects the source table and key: a farm product uses code, user and user
    ''' region; a world product uses code only; a national product uses code and CODE_PAYS_BASE; a
    ''' regional product uses code and region. Each nutrient takes its value and Ms from the source
    ''' when found. Gere_par records the level it came from ("R" for regional or farm, "N", "M"),
    ''' and "R" is used when there is no value.
    ''' </summary>
    Public Overrides Function ChargerListeNutrimentsProduitCopie(produit As Object, typeProduit As Declarations.Location) As Object
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            _nutrimentsEnCours = New List(Of NutrimentProduitRegional)
            _nutrimentsSource = New List(Of NutrimentProduitRegional)
            Dim listeNutriments As List(Of Nutriment) = NutrimentRepository.GetListeElementsOrdreAffichage()
            'récupération de la liste des nutriments du composé
            Dim listeNutrimentsProd As IList
            Select Case typeProduit
                Case Location.ELEVEUR
                    listeNutrimentsProd = NutrimentProduitRepository.GetListeElementsProduit(CType(produit, Produit).Code_produit, CType(produit, Produit).Code_user, CType(produit, Produit).Code_region_user)
                Case Location.MONDIAL
                    listeNutrimentsProd = (From nutr In db.NutrimentProduitMondial Where nutr.Code_produit_mondial = CType(produit, ProduitMondial).Code_produit_mondial).ToList
                Case Location.NATIONAL
                    listeNutrimentsProd = (From nutr In db.NutrimentProduitNational Where nutr.Code_produit_national = CType(produit, ProduitNational).Code_produit_national And nutr.Code_pays = CODE_PAYS_BASE).ToList
                Case Location.REGIONAL
                    listeNutrimentsProd = (From nutr In db.NutrimentProduitRegional Where nutr.Code_produit_regional = CType(produit, ProduitRegional).Code_produit_regional And nutr.Code_region = CType(produit, ProduitRegional).Code_region).ToList
                Case Else
                    ' For any other location the list stays Nothing, the first lookup in the loop
                    ' below then raises, and the Catch makes the method return Nothing.
                    listeNutrimentsProd = Nothing
                    Exit Select
            End Select
            For Each nutriment As Nutriment In listeNutriments
                Dim nutCode As Integer = nutriment.Code_nutriment
                Dim nutrim As New NutrimentProduitRegional
                Dim nutProd = (From nut In listeNutrimentsProd Where nut.Code_nutriment = nutCode).SingleOrDefault
                nutrim.Code_nutriment = nutCode
                nutrim.Code_region = CODE_REGION_BASE
                nutrim.NutrimentX = nutriment
                ' Entries are switched to active only when EST_RESPONSABLE_REGION is set, and
                ' codes 133 to 136 are still excluded. Otherwise EstActive keeps the value a new
                ' entry starts with.
                If EST_RESPONSABLE_REGION Then
                    nutrim.Etat.EstActive = True
                    If (New Integer() {133, 134, 135, 136}.Contains(nutrim.Code_nutriment)) Then
                        nutrim.Etat.EstActive = False
                    End If
                End If
                ' For a new product this code may not be assigned yet. SauvegarderNutriments
                ' copies the code and region from the current copy again before saving.
                nutrim.Code_produit_regional = _produitRegionalEnCours.Code_produit_regional
                If Not IsNothing(nutProd) Then
                    nutrim.Valeur = nutProd.Valeur
                    nutrim.Ms = nutProd.Ms
                    Select Case typeProduit
                        Case Location.REGIONAL, Location.ELEVEUR
                            nutrim.Gere_par = "R"
                        Case Location.NATIONAL
                            nutrim.Gere_par = "N"
                        Case Location.MONDIAL
                            nutrim.Gere_par = "M"
                    End Select
                Else
                    nutrim.Valeur = Nothing
                    nutrim.Ms = False
                    nutrim.Gere_par = "R"
                End If
                _nutrimentsEnCours.Add(nutrim)
            Next
            ' _nutrimentsSource is left as a new empty list here, so the snapshot holds nothing to
            ' compare against until a save rebuilds it.
            Return _nutrimentsEnCours

        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Keeps only the visible entries that have a value, stamps them with the current copy's keys
    ''' and records their previous value from the snapshot. It then deletes every stored row of the
    ''' product and submits, inserts fresh copies with status 1 and submits again, and finally
    ''' rebuilds the snapshot from the whole current list.
    ''' </summary>
    Private Function SauvegarderNutriments() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            'sauvegarde nutriment
            Dim nutListe As New List(Of NutrimentProduitRegional)
            For Each nut In _nutrimentsEnCours
                ' Visibility.Visible is 0 in the WPF enumeration, so hidden and collapsed entries
                ' are not saved.
                If nut.Etat.Visible = 0 Then
                    If Not IsNothing(nut.Valeur) Then
                        nut.Code_produit_regional = _produitRegionalEnCours.Code_produit_regional
                        nut.Code_region = _produitRegionalEnCours.Code_region
                        Dim nutCode As Integer = nut.Code_nutriment
                        'recherche dans source si il existe
                        Dim nutSource = (From np In _nutrimentsSource Where np.Code_nutriment = nutCode).SingleOrDefault
                        'determination valeur precedente
                        If Not IsNothing(nutSource) Then
                            ' The previous value is the one held at the last load or save. For
                            ' example, a nutrient loaded at 85 and edited to 87 is stored with
                            ' Valeur 87 and Valeur_precedente 85.
                            nut.Valeur_precedente = nutSource.Valeur
                        Else
                            nut.Valeur_precedente = Nothing
                        End If
                        nut.Gere_par = nut.Gere_par
                        nutListe.Add(nut)
                    End If
                End If
            Next

            'suppression des nutriments du produit
            db.NutrimentProduitRegional.DeleteAllOnSubmit((From np In db.NutrimentProduitRegional Where np.Code_produit_regional = _produitRegionalEnCours.Code_produit_regional And np.Code_region = _produitRegionalEnCours.Code_region))
            db.SubmitChanges()
            'ajout des nutriments 
            For Each nut In nutListe
                If Not IsNothing(nut.Valeur) Then
                    Dim nutriment As New NutrimentProduitRegional
                    nutriment.Code_region = CODE_REGION_BASE
                    ' Statut is set on the current entry before CopyFrom, so both the inserted row
                    ' and the in-memory entry carry 1.
                    nut.Statut = 1
                    nutriment.CopyFrom(nut)
                    db.NutrimentProduitRegional.InsertOnSubmit(nutriment)
                End If
            Next
            db.SubmitChanges()
            ' The snapshot is rebuilt from every current entry, empty ones included, so a save
            ' immediately followed by NutrimentsModifies compares equal copies.
            _nutrimentsSource.Clear()
            For Each nutriment As NutrimentProduitRegional In _nutrimentsEnCours
                Dim nutSrc As New NutrimentProduitRegional
                nutSrc.CopyFrom(nutriment)
                _nutrimentsSource.Add(nutSrc)
            Next
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            DiscardInsertsAndDeletes()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Removes the composition rows in which this product is the composed product
    ''' (Code_produit_regional_compose) for its region, and submits at once. It returns False after
    ''' logging and discarding pending changes.
    ''' </summary>
    Private Function SupprimerCompositionProduit() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            'suppression des produits composants  
            Dim codeProduitRegional As Integer = _produitRegionalEnCours.Code_produit_regional
            Dim codeRegion As Integer = _produitRegionalEnCours.Code_region
            db.CompositionProduitRegional.DeleteAllOnSubmit((From ar In db.CompositionProduitRegional Where ar.Code_produit_regional_compose = codeProduitRegional And ar.Code_region = codeRegion))
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes every price-type row of the product in its region and submits immediately, so
    ''' SupprimerProduit's final submit does not include these rows.
    ''' </summary>
    Private Function SupprimerTypePrix() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            Dim codeProduitRegional As Integer = _produitRegionalEnCours.Code_produit_regional
            Dim codeRegion As Integer = _produitRegionalEnCours.Code_region
            db.TypePrixProduitRegional.DeleteAllOnSubmit((From ar In db.TypePrixProduitRegional Where ar.Code_produit_regional = codeProduitRegional And ar.Code_region = codeRegion))
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes every stored nutrient row of the product in its region and submits immediately.
    ''' Unlike SauvegarderNutriments, it does not touch the in-memory lists.
    ''' </summary>
    Private Function SupprimerNutriments() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            'suppression des nutriments   
            db.NutrimentProduitRegional.DeleteAllOnSubmit((From ar In db.NutrimentProduitRegional Where ar.Code_produit_regional = _produitRegionalEnCours.Code_produit_regional And ar.Code_region = _produitRegionalEnCours.Code_region))
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Starts a new pair of copies with brand code 0. Both copies get the same brand code and the
    ''' same Marque object loaded from db, so they begin with equal values.
    ''' </summary>
    Public Overrides Function CreateNewProduit() As Object
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        _produitRegionalEnCours = New ProduitRegional
        _produitRegionalSource = New ProduitRegional
        Dim marque = (From source In db.Marque Where source.Code_marque = 0).SingleOrDefault
        _produitRegionalEnCours.Code_marque = 0
        _produitRegionalEnCours.MarqueX = marque
        _produitRegionalSource.Code_marque = 0
        _produitRegionalSource.MarqueX = marque
        Return _produitRegionalEnCours
    End Function

    ''' <summary>
    ''' The chosen object itself becomes the source and the current copy is a CopyFrom copy of it.
    ''' The item shown in the caller's list therefore changes only when a save copies the edits back
    ''' into it.
    ''' </summary>
    Public Overrides Function OpenProduit(produitChoisi As Object) As Object
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        _produitRegionalEnCours = New ProduitRegional
        _produitRegionalSource = CType(produitChoisi, ProduitRegional)
        _produitRegionalEnCours.CopyFrom(_produitRegionalSource)
        Return _produitRegionalEnCours
    End Function

    ''' <summary>
    ''' Computes the displayed price from Prix_kg and is the inverse of SauvegarderPrix. With
    ''' Prix_ms True the displayed price equals Prix_kg; otherwise it is Prix_kg times the code 1
    ''' value divided by 100. For example, Prix_kg 25 with a value of 80 shows 25 * 80 / 100 = 20.
    ''' The results are also written into the source, so loading does not look like an edit to
    ''' ModificationApportee.
    ''' </summary>
    Public Overrides Sub ChargerPrix()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        _produitRegionalEnCours.Prix_affichage = 0
        Dim valeurMS As Single
        'chargement de true si le prix ms est vide
        If IsNothing(_produitRegionalEnCours.Prix_ms) Then _produitRegionalEnCours.Prix_ms = True
        ' Prix_ms is copied into the source right after defaulting Nothing to True, so that
        ' default does not show up as a difference between the two copies.
        _produitRegionalSource.Prix_ms = _produitRegionalEnCours.Prix_ms
        If _produitRegionalEnCours.Prix_ms = True Then
            _produitRegionalEnCours.Prix_affichage = Val(_produitRegionalEnCours.Prix_kg)
        Else
            'chargement du prix au kg
            valeurMS = 0
            ' The MS branch reads the current nutrient list, so the price must be loaded after the
            ' nutrients to use their value. Without a list or a code 1 value, valeurMS stays 0.
            If Not IsNothing(_nutrimentsEnCours) Then
                For Each nutr As NutrimentProduitRegional In _nutrimentsEnCours
                    If nutr.Code_nutriment = 1 Then
                        If Not IsNothing(nutr.Valeur) Then valeurMS = Val(nutr.Valeur)
                        Exit For
                    End If
                Next
            End If
            ' If either Prix_kg or the code 1 value is 0, the displayed price stays at the 0 set
            ' at the start of the method.
            If Val(_produitRegionalEnCours.Prix_kg) <> 0 And Val(valeurMS) <> 0 Then
                _produitRegionalEnCours.Prix_affichage = ((Val(_produitRegionalEnCours.Prix_kg) * valeurMS) / 100)
            End If
        End If
        _produitRegionalEnCours.Prix_kg = Val(_produitRegionalEnCours.Prix_kg)
        _produitRegionalSource.Prix_kg = Val(_produitRegionalEnCours.Prix_kg)
        _produitRegionalSource.Prix_affichage = Val(_produitRegionalEnCours.Prix_affichage)
    End Sub

    ''' <summary>
    ''' Returns True only when a snapshot exists and FunctionsApplication.EstListesEgales reports
    ''' that the two lists differ. A Nothing snapshot always gives False.
    ''' </summary>
    Public Overrides Function NutrimentsModifies() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        If Not IsNothing(_nutrimentsSource) AndAlso Not FunctionsApplication.EstListesEgales(Of NutrimentProduitRegional)(_nutrimentsEnCours, _nutrimentsSource) = True Then Return True
        Return False

    End Function

    ''' <summary>
    ''' Checks the nutrients first, then the mineral parameters, then the product's own fields
    ''' through FunctionsApplication.EstClassEgal, and returns True at the first difference found.
    ''' </summary>
    Public Overrides Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        If NutrimentsModifies() = True Then Return True
        If ParametresMineralModifies() = True Then Return True
        If Not FunctionsApplication.EstClassEgal(_produitRegionalEnCours, _produitRegionalSource) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Gives True only for a mineral-type product. For the objectives and for the forage types
    ''' alike, two present lists are compared, a present current list against a Nothing source
    ''' counts as changed, and a Nothing current list counts as unchanged. For example, objectives
    ''' loaded on the current copy only give True.
    ''' </summary>
    Public Function ParametresMineralModifies() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        If _produitRegionalEnCours.EstUnTypeMineral Then
            'objectifs mineraux
            If Not IsNothing(_produitRegionalEnCours.ListeObjectifs) AndAlso Not IsNothing(_produitRegionalSource.ListeObjectifs) Then
                If Not FunctionsApplication.EstListesEgales(Of ObjectifMineral)(_produitRegionalEnCours.ListeObjectifs, _produitRegionalSource.ListeObjectifs) = True Then Return True
            Else
                If Not IsNothing(_produitRegionalEnCours.ListeObjectifs) Then Return True
            End If
            'types de fourrages
            If Not IsNothing(_produitRegionalEnCours.ListeTypesFourrages) AndAlso Not IsNothing(_produitRegionalSource.ListeTypesFourrages) Then
                If Not FunctionsApplication.EstListesEgales(Of TypeFourrage)(_produitRegionalEnCours.ListeTypesFourrages, _produitRegionalSource.ListeTypesFourrages) = True Then Return True
            Else
                If Not IsNothing(_produitRegionalEnCours.ListeTypesFourrages) Then Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Appends an empty entry (Ms False, Valeur Nothing) for the nutrient and returns the whole
    ''' current list. Code_region is not set here, because SauvegarderNutriments assigns it before
    ''' saving. NutrimentX is fetched again by code from NutrimentRepository instead of taken from
    ''' the argument.
    ''' </summary>
    Public Overrides Function AjouteNutriment(nutriment As Nutriment) As Object
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            Dim nut As New NutrimentProduitRegional
            nut.Code_produit_regional = _produitRegionalEnCours.Code_produit_regional
            nut.Code_nutriment = nutriment.Code_nutriment
            nut.NutrimentX = NutrimentRepository.GetElementByCode(nutriment.Code_nutriment)
            nut.Ms = False
            nut.Valeur = Nothing
            _nutrimentsEnCours.Add(nut)
            Return _nutrimentsEnCours
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            DiscardInsertsAndDeletes()
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' ProduitEnCours is typed Object, so this member is resolved late-bound at run time against
    ''' the ProduitRegional it holds.
    ''' </summary>
    Public Overrides ReadOnly Property CodeProduit As Integer
        Get
            Return ProduitEnCours.Code_produit_regional
        End Get
    End Property

    ''' <summary>
    ''' A region code of 0 is replaced by CODE_REGION_BASE. Only non-obsolete products without the
    ''' mineral filter are loaded, and each gets colour 1. EstTransfere is set when the transferred
    ''' list contains a product with the same code and region; FirstOrDefault allows that list to
    ''' hold duplicates.
    ''' </summary>
    Public Overrides Function ChargerListeProduits(Optional listeProduitsTransferes As IList = Nothing, Optional codeRegion As Integer = 0, Optional toutesLesmarques As Boolean = False) As Object
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            If codeRegion = 0 Then codeRegion = CODE_REGION_BASE
            Dim listeProduits As List(Of ProduitRegional) = ProduitRegionalRepository.GetListeElementsParam(False, codeRegion, toutesLesmarques, False)
            For Each produit As ProduitRegional In listeProduits
                produit.Couleur = 1
                If Not IsNothing(listeProduitsTransferes) Then
                    Dim codeProd = produit.Code_produit_regional
                    Dim codeReg = produit.Code_region
                    Dim produitT As ProduitRegional = (From prodTrans In listeProduitsTransferes Where prodTrans.Code_produit_regional = codeProd And prodTrans.Code_region = codeReg).FirstOrDefault
                    If Not IsNothing(produitT) Then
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
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Marks each source product 1 when the destination already holds it and 2 otherwise. A Produit
    ''' or ProduitNational matches when its origin code and entity point to this product's code and
    ''' region. A ProduitRegional matches by equal Nom. A Nothing destination leaves every source
    ''' product at 2.
    ''' </summary>
    Public Overrides Function ChargerCouleurSource(source As System.Collections.IList, destination As System.Collections.IList) As System.Collections.IList
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        'charge la couleur du tableau source par rapport au tableau destination
        For Each produit As ProduitRegional In source
            Dim estPresent As Boolean = False
            If Not IsNothing(destination) Then
                'contrôle de la présence du produit dans le tableau destination
                For Each elem In destination
                    If TypeOf elem Is Produit Then
                        If CType(elem, Produit).Code_produit_orig = produit.Code_produit_regional AndAlso CType(elem, Produit).Code_entite_orig = produit.Code_region Then
                            'le produit est présent dans la liste de droite (c'est un transfert); couleur = gris
                            estPresent = True
                            Exit For
                        End If
                    End If
                    If TypeOf elem Is ProduitRegional Then
                        If CType(elem, ProduitRegional).Nom = produit.Nom Then
                            'le produit est présent dans la liste de droite (pas un transfert); couleur = bleu
                            estPresent = True
                            Exit For
                        End If
                    End If
                    If TypeOf elem Is ProduitNational Then
                        If CType(elem, ProduitNational).Code_produit_orig = produit.Code_produit_regional AndAlso CType(elem, ProduitNational).Code_entite_orig = produit.Code_region Then
                            'le produit est présent dans la liste de droite (c'est un transfert); couleur = gris
                            estPresent = True
                            Exit For
                        End If
                    End If
                Next
            End If
            If estPresent Then
                produit.Couleur = 1
            Else
                produit.Couleur = 2
            End If
        Next
        Return source
    End Function

    ''' <summary>
    ''' When the source location is NATIONAL, destination products with origin "N" get colour 1 and
    ''' all others get 2. For any other source location every destination product gets 1.
    ''' </summary>
    Public Overrides Function ChargerCouleurDestination(destination As System.Collections.IList, locationSource As Declarations.Location) As System.Collections.IList
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        'charge la couleur des produits du tableau destination par rapport au tableau source
        For Each produitDest As ProduitRegional In destination
            If Not IsNothing(locationSource) AndAlso locationSource = Location.NATIONAL Then
                If produitDest.Origine <> "N" Then
                    produitDest.Couleur = 2
                Else
                    produitDest.Couleur = 1
                End If
            Else
                produitDest.Couleur = 1
            End If
        Next
        Return destination
    End Function

    ''' <summary>
    ''' Builds and caches ListeNutrimentsTransfert on the product, one entry per nutrient in display
    ''' order with the stored value, Ms and Gere_par. It rebuilds only when the cache is Nothing or
    ''' onForce is set. ValeurSource and MsSource keep the loaded values for CopierValeursNutriments
    ''' to restore. A non-empty association then overwrites every Gere_par, and, when
    ''' listeNutrimentsSource is given, every value.
    ''' </summary>
    Public Overrides Function ChargerNutrimentsProduit(produit As Object, Optional association As String = "", Optional listeNutrimentsSource As System.Collections.IList = Nothing, Optional onForce As Boolean = False) As Object
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Dim produitR = CType(produit, ProduitRegional)
        If IsNothing(produitR.ListeNutrimentsTransfert) Or onForce Then
            Dim nutrProd As List(Of NutrimentProduitRegional) = (From source In db.NutrimentProduitRegional Where source.Code_region = produitR.Code_region And source.Code_produit_regional = produitR.Code_produit_regional).ToList
            Dim nutriments As List(Of Nutriment) = NutrimentRepository.GetListeElementsOrdreAffichage()
            produitR.ListeNutrimentsTransfert = New List(Of Nutriment)
            For Each nutr As Nutriment In nutriments
                Dim codeNut As Integer = nutr.Code_nutriment
                Dim nutProd = (From np In nutrProd Where np.Code_nutriment = codeNut).SingleOrDefault
                If Not IsNothing(nutProd) Then
                    nutr.Valeur = nutProd.Valeur
                    nutr.Ms = nutProd.Ms
                    nutr.Gere_par = nutProd.Gere_par
                Else
                    nutr.Gere_par = Nothing
                    nutr.Valeur = Nothing
                End If
                nutr.Couleur = 1
                nutr.CouleurValeur = 1
                nutr.ValeurSource = nutr.Valeur
                nutr.MsSource = nutr.Ms
                ' The object returned by FunctionsApplication.CloneObjet is what goes into the
                ' cache, not the loop variable taken from the repository list.
                nutr = CType(FunctionsApplication.CloneObjet(nutr), Nutriment)
                produitR.ListeNutrimentsTransfert.Add(nutr)
            Next
        End If
        'association des valeurs et creation du dictionnaire d'association
        If association <> "" Then
            If Not IsNothing(produitR.ListeNutrimentsTransfert) Then
                For Each nutr As Nutriment In produitR.ListeNutrimentsTransfert
                    Dim codeNut As Integer = nutr.Code_nutriment
                    nutr.Gere_par = association
                    If Not IsNothing(listeNutrimentsSource) Then
                        Dim nutSource = (From nutrimentSource In listeNutrimentsSource Where nutrimentSource.Code_nutriment = codeNut).SingleOrDefault
                        If Not IsNothing(nutSource) Then
                            nutr.Valeur = nutSource.Valeur
                            nutr.Ms = nutSource.ms
                        Else
                            nutr.Valeur = Nothing
                        End If
                    End If
                Next
            End If
        End If
        Return produitR
    End Function

    ''' <summary>
    ''' Sets the base colours through ChargerCouleurDestination, then gives colour 4 to destination
    ''' regional products that match the source. Farm and regional sources match by Nom. National
    ''' sources match only destinations with origin "N" whose origin code and entity equal the
    ''' national product's code and country. Other locations keep the base colours. The ByRef list
    ''' is reassigned and also returned.
    ''' </summary>
    Public Overrides Function ChargerCouleurProduitsDestination(source As System.Collections.IList, ByRef listeDestinations As System.Collections.IList, locationSource As Declarations.Location) As System.Collections.IList
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        'COULEUR DU TABLEAU DES PRODUITS A TRANSFERER
        If Not IsNothing(listeDestinations) Then
            listeDestinations = ChargerCouleurDestination(listeDestinations, locationSource)
            'chargement de la couleur par rapport au tableau source
            If Not IsNothing(source) Then
                For Each produitS As Object In listeDestinations
                    Select Case locationSource
                        Case Location.ELEVEUR
                            For Each produitE As Produit In source
                                If TypeOf produitS Is ProduitRegional Then
                                    If CType(produitS, ProduitRegional).Nom = produitE.Nom Then CType(produitS, ProduitRegional).Couleur = 4
                                End If
                            Next
                        Case Location.REGIONAL
                            For Each produitE As ProduitRegional In source
                                If TypeOf produitS Is ProduitRegional Then
                                    If CType(produitS, ProduitRegional).Nom = produitE.Nom Then CType(produitS, ProduitRegional).Couleur = 4
                                End If
                            Next
                        Case Location.NATIONAL
                            For Each produitE As ProduitNational In source
                                If TypeOf produitS Is ProduitRegional Then
                                    If CType(produitS, ProduitRegional).Origine = "N" Then
                                        If CType(produitS, ProduitRegional).Code_produit_orig = produitE.Code_produit_national And CType(produitS, ProduitRegional).Code_entite_orig = produitE.Code_pays Then CType(produitS, ProduitRegional).Couleur = 4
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
    ''' Prepares the source's transfer list for display against a destination. Each source nutrient
    ''' is restored from ValeurSource and MsSource, the destination's value and Ms are recorded, and
    ''' CouleurDestination, CouleurValeur and Gere_par are set. For Produit and ProduitNational
    ''' destinations, estTransfert means the destination's origin keys point to this source.
    ''' </summary>
    Public Overrides Function CopierValeursNutriments(source As Object, destination As Object) As System.Collections.IList
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        'transfert des nutriments
        Dim produitSource As ProduitRegional = CType(source, ProduitRegional)
        Try
            If TypeOf destination Is Produit Then
                Dim produitDestination = CType(destination, Produit)
                Dim estTransfert = False
                ' Only this branch checks for a Nothing source. In the other branches a Nothing
                ' source raises, and the Catch returns Nothing.
                If IsNothing(produitSource) Then Return Nothing
                If produitDestination.Code_produit_orig = produitSource.Code_produit_regional AndAlso produitDestination.Code_entite_orig = produitSource.Code_region Then estTransfert = True
                'recherche de l'existence des nutriments du produit source dans le produit destination
                For Each nutrimentSource In produitSource.ListeNutrimentsTransfert
                    nutrimentSource.CouleurValeur = 1 ' [R0001] initialisation à rouge de la couleur de valeur de chaque nutriment du produit source
                    nutrimentSource.Valeur = nutrimentSource.ValeurSource 'restauration valeur et ms
                    nutrimentSource.Ms = nutrimentSource.MsSource
                    If Not IsNothing(produitDestination.ListeNutrimentsTransfert) Then
                        Dim codeNut As Integer = nutrimentSource.Code_nutriment
                        Dim nutrimentDestination = (From prod In produitDestination.ListeNutrimentsTransfert Where prod.Code_nutriment = codeNut).SingleOrDefault
                        If Not IsNothing(nutrimentDestination) Then
                            nutrimentSource.ValeurDestination = nutrimentDestination.Valeur
                            nutrimentSource.MsDestination = nutrimentDestination.Ms
                            ' The first branch runs when the destination is not a transfer of this
                            ' source, or when the destination nutrient is managed by something
                            ' other than "R". The else branch covers a transfer whose destination
                            ' nutrient is managed by "R" or has no manager.
                            If estTransfert = False OrElse (Not IsNothing(nutrimentDestination.Gere_par) AndAlso nutrimentDestination.Gere_par <> "R") Then
                                'cas ou tous les nutriments dans source et dest sont nuls !
                                If IsNothing(nutrimentDestination.Valeur) And IsNothing(nutrimentSource.ValeurSource) And estTransfert = True Then
                                    nutrimentSource.CouleurDestination = 1
                                    nutrimentSource.Gere_par = "R"
                                Else 'si le nutriment selectionne a des valeurs différentes dans les deux cases (données clients dans la source)
                                    ' For a transfer the destination's value, Ms and manager
                                    ' replace the shown source values, and CouleurValeur becomes
                                    ' 3. For a non-transfer only Gere_par resets to "R". For
                                    ' example, a non-transfer with destination 12 and source 10
                                    ' gets CouleurDestination 3 and keeps showing 10. A
                                    ' non-transfer where both values are Nothing also lands here
                                    ' with 3, since the test above needs estTransfert.
                                    nutrimentSource.CouleurDestination = 3
                                    If estTransfert = True Then
                                        nutrimentSource.Valeur = nutrimentDestination.Valeur
                                        nutrimentSource.Ms = nutrimentDestination.Ms
                                        nutrimentSource.CouleurValeur = 3
                                        nutrimentSource.Gere_par = nutrimentDestination.Gere_par
                                    Else
                                        nutrimentSource.Gere_par = "R"
                                    End If
                                End If
                            Else
                                ' In a transfer managed by "R", colour 3 marks a source value that
                                ' the destination lacks. Every other combination, including both
                                ' empty or both filled, gets 1, and Gere_par becomes "R" in both
                                ' cases.
                                If IsNothing(nutrimentDestination.Valeur) And Not IsNothing(nutrimentSource.ValeurSource) Then
                                    nutrimentSource.CouleurDestination = 3
                                    nutrimentSource.Gere_par = "R"
                                Else
                                    nutrimentSource.CouleurDestination = 1
                                    nutrimentSource.Gere_par = "R"
                                End If
                            End If
                        End If
                    End If
                Next
            ElseIf TypeOf destination Is ProduitNational Then
                Dim produitDestination = CType(destination, ProduitNational)
                Dim estTransfert = False
                ' For a national destination, the transfer test matches the product code and region, and
                ' a manager other than world ("M") selects the first branch.
                If produitDestination.Code_produit_orig = produitSource.Code_produit_regional AndAlso produitDestination.Code_entite_orig = produitSource.Code_region Then estTransfert = True
                'recherche de l'existence des nutriments du produit source dans le produit destination
                For Each nutrimentSource In produitSource.ListeNutrimentsTransfert
                    nutrimentSource.CouleurValeur = 1 ' [R0001] initialisation à rouge de la couleur de valeur de chaque nutriment du produit source
                    nutrimentSource.Valeur = nutrimentSource.ValeurSource 'affichage valeur et ms de depart
                    nutrimentSource.Ms = nutrimentSource.MsSource ' [R0019] 
                    If Not IsNothing(produitDestination.ListeNutrimentsTransfert) Then
                        Dim codeNut As Integer = nutrimentSource.Code_nutriment
                        Dim nutrimentDestination = (From prod In produitDestination.ListeNutrimentsTransfert Where prod.Code_nutriment = codeNut).SingleOrDefault
                        If Not IsNothing(nutrimentDestination) Then
                            nutrimentSource.ValeurDestination = nutrimentDestination.Valeur
                            nutrimentSource.MsDestination = nutrimentDestination.Ms
                            ' Apart from "M" replacing "R" in this test, the decision below
                            ' repeats the Produit branch step for step.
                            If estTransfert = False OrElse (Not IsNothing(nutrimentDestination.Gere_par) AndAlso nutrimentDestination.Gere_par <> "M") Then
                                'cas ou tous les nutriments dans source et dest sont nuls !
                                If IsNothing(nutrimentDestination.Valeur) And IsNothing(nutrimentSource.ValeurSource) And estTransfert = True Then
                                    nutrimentSource.CouleurDestination = 1
                                    nutrimentSource.Gere_par = "R"
                                Else 'si le nutriment selectionne a des valeurs différentes dans les deux cases (données clients dans la source)
                                    nutrimentSource.CouleurDestination = 3
                                    If estTransfert = True Then
                                        nutrimentSource.Valeur = nutrimentDestination.Valeur
                                        nutrimentSource.Ms = nutrimentDestination.Ms
                                        nutrimentSource.CouleurValeur = 3
                                        nutrimentSource.Gere_par = nutrimentDestination.Gere_par
                                    Else
                                        nutrimentSource.Gere_par = "R"
                                    End If
                                End If
                            Else
                                If IsNothing(nutrimentDestination.Valeur) And Not IsNothing(nutrimentSource.ValeurSource) Then
                                    nutrimentSource.CouleurDestination = 3
                                    nutrimentSource.Gere_par = "R"
                                Else
                                    nutrimentSource.CouleurDestination = 1
                                    nutrimentSource.Gere_par = "R"
                                End If
                            End If
                        End If
                    End If
                Next

            Else
                'si sauvegarde
                Dim produitDestination = CType(destination, ProduitRegional)
                'recherche de l'existence des nutriments du produit source dans le produit destination

                For Each nut In produitSource.ListeNutrimentsTransfert
                    nut.CouleurValeur = 1 ' [R0001] initialisation à rouge des nutriments du produit source
                    nut.Valeur = nut.ValeurSource ' [R0019]
                    ' Any other destination is cast to ProduitRegional. Here only Valeur is
                    ' restored from ValeurSource, the destination value is recorded when a match
                    ' exists, and CouleurDestination is 1 whenever the destination has a list.
                    If Not IsNothing(produitDestination.ListeNutrimentsTransfert) Then
                        Dim codeNut As Integer = nut.Code_nutriment
                        Dim nutr = (From prod In produitDestination.ListeNutrimentsTransfert Where prod.Code_nutriment = codeNut).SingleOrDefault
                        If Not IsNothing(nutr) Then
                            nut.ValeurDestination = nutr.Valeur
                        End If
                        nut.CouleurDestination = 1
                    End If
                Next
            End If
            ' The source's cached list is changed in place and then returned, so the caller and
            ' the product share the same objects.
            Return produitSource.ListeNutrimentsTransfert
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' For a product that is not of a mineral type both lists are replaced by empty ones, and the
    ''' repository therefore receives empty lists to save. After saving, each item is copied into
    ''' the source with FunctionsApplication.CloneObjet, so ParametresMineralModifies compares
    ''' against the saved state. Errors are only logged.
    ''' </summary>
    Public Sub SauvegarderParametresMineraux()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            If _produitRegionalEnCours.EstUnTypeMineral = False Then
                _produitRegionalEnCours.ListeObjectifs = New List(Of ObjectifMineral)
                _produitRegionalEnCours.ListeTypesFourrages = New List(Of TypeFourrage)
            End If
            'sauvegarde des types de fourrage
            ParametresMineralRepository.SauvegarderObjectifsProduitRegional(_produitRegionalEnCours.ListeObjectifs, _produitRegionalEnCours.Code_produit_regional, _produitRegionalEnCours.Code_region)
            ParametresMineralRepository.SauvegarderTypesFourragesProduitRegional(_produitRegionalEnCours.ListeTypesFourrages, _produitRegionalEnCours.Code_produit_regional, _produitRegionalEnCours.Code_region)
            'copie dans la source
            If Not IsNothing(_produitRegionalEnCours.ListeTypesFourrages) Then
                _produitRegionalSource.ListeTypesFourrages.Clear()
                _produitRegionalSource.ListeTypesFourrages = New List(Of TypeFourrage)
                For Each typeFourrage As TypeFourrage In _produitRegionalEnCours.ListeTypesFourrages
                    Dim t As TypeFourrage = CType(FunctionsApplication.CloneObjet(typeFourrage), TypeFourrage)
                    _produitRegionalSource.ListeTypesFourrages.Add(t)
                Next
            End If
            'sauvegarde des objectifs mineraux
            If Not IsNothing(_produitRegionalEnCours.ListeObjectifs) Then
                _produitRegionalSource.ListeObjectifs.Clear()
                _produitRegionalSource.ListeObjectifs = New List(Of ObjectifMineral)
                For Each objectif As ObjectifMineral In _produitRegionalEnCours.ListeObjectifs
                    Dim t As ObjectifMineral = CType(FunctionsApplication.CloneObjet(objectif), ObjectifMineral)
                    _produitRegionalSource.ListeObjectifs.Add(t)
                Next
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
        End Try

    End Sub

#End Region 'Implémentation des méthodes abstraites

End Class
