''' <summary>
''' Edits a regional specification (CDC) through two objects: _elementSource holds the stored record
''' and _elementEnCours is the working copy. Modifier or Ajouter must run first; each sets both
''' fields and then calls the inherited ChargerListes. Besides productions and nutrients, a regional
''' CDC carries regional products. These are loaded as one row per known product, marked selected
''' with a quantity when the CDC uses them, and saved from the working copy's ListeProduitChoisi.
''' Enregistrer validates the copy, moves it onto the source, inserts or updates it through the
''' regional repository, and then saves the lists. EstMineralUtilise is a shared check run against
''' db that needs no instance.
''' </summary>
Public Class CDCRegionalModel
    Inherits CDCCommunModel

#Region "Propriétés"
    Private _elementSource As EvremexCDCRegional
    Private _elementEnCours As EvremexCDCRegional
    Public Property ElementEnCours() As EvremexCDCRegional
        Get
            Return _elementEnCours
        End Get
        Set(ByVal value As EvremexCDCRegional)
            ' The working copy is replaced only when FunctionsApplication.IsEquals reports a
            ' difference, and no notification is raised.
            If Not FunctionsApplication.IsEquals(_elementEnCours, value) Then _elementEnCours = value
        End Set
    End Property
#End Region


#Region "Accesseurs"

    Friend Overrides Function ChargerListeCDC() As System.Collections.Generic.IEnumerable(Of LansaTro.EvremexCDCCommun)
        Return BaseRepository.CDCRegionalRepository.GetListeCDC()
    End Function

    Public Overrides Function ModificationsApportee() As Boolean
        ' Both fields are filled only by Modifier or Ajouter, so one of them must have run first.
        Return Not _elementEnCours.EstEgal(_elementSource)
    End Function

#End Region

#Region "Enregistrement"

    Friend Overrides Function Enregistrer() As Boolean
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If Valider() Then
            ' The edits are copied onto the source, so the repository receives the source
            ' instance.
            _elementSource.CopyFrom(_elementEnCours)
            ' The source's IsModification picks insert or update; a False result from the
            ' repository stops the save before the lists are written.
            If Not _elementSource.IsModification Then
                ' Ajout
                If Not BaseRepository.CDCRegionalRepository.AjouterCDC(_elementSource) Then Return False
            Else
                ' Modification
                If Not BaseRepository.CDCRegionalRepository.ModifierCDC(_elementSource) Then Return False
            End If
            ' The lists are saved only after the CDC row succeeds, because the saves below key on
            ' the source's Code_evremex_CDC.
            EnregistrerListes()
            Return True
        Else
            Return False
        End If
    End Function

    Friend Overrides Sub SauvegarderProductions()
        ' The working copy's productions are saved under the source's code.
        BaseRepository.CDCRegionalRepository.SauvegarderListeProductions(_elementSource.Code_evremex_CDC, Me.ElementEnCours.ListeProductions)
    End Sub

    Friend Overrides Sub SupprimerProductions()
        BaseRepository.CDCRegionalRepository.SupprimerProductions(_elementSource.Code_evremex_CDC)
    End Sub

    Friend Overrides Sub SauvegarderProduits()
        ' Products are saved from ListeProduitChoisi on the working copy, not from
        ' ListeAllProduits.
        BaseRepository.CDCRegionalRepository.SauvegarderListeProduits(_elementSource.Code_evremex_CDC, Me.ElementEnCours.ListeProduitChoisi)
    End Sub

    Friend Overrides Sub SupprimerProduits()
        ' The same CDC code used for saving is used to remove the products.
        BaseRepository.CDCRegionalRepository.SupprimerProduits(_elementSource.Code_evremex_CDC)
    End Sub

    Friend Overrides Sub SauvegarderNutriments()
        BaseRepository.CDCRegionalRepository.SauvegarderListeNutriments(_elementSource.Code_evremex_CDC, Me.ElementEnCours.ListeNutriments)
    End Sub

    Friend Overrides Sub SupprimerNutriments()
        BaseRepository.CDCRegionalRepository.SupprimerNutriments(_elementSource.Code_evremex_CDC)
    End Sub

#End Region

#Region "Validation"

    Friend Overrides Function Valider() As Boolean
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Validation is delegated to the entity, which receives the base model's HorsRation
        ' setting.
        Return _elementEnCours.Valide(Me.HorsRation)
    End Function

#End Region

#Region "Gestion CDC"


    Friend Overrides Function Modifier(ByVal elementSelectionne As LansaTro.EvremexCDCCommun) As LansaTro.EvremexCDCCommun
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' The selected object itself becomes the source, so a later save writes back into that
        ' instance.
        _elementSource = elementSelectionne
        _elementEnCours = New EvremexCDCRegional
        _elementEnCours.CopyFrom(_elementSource)
        ChargerListes()
        Return _elementEnCours
    End Function

    Friend Overrides Function Ajouter() As LansaTro.EvremexCDCCommun
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Both objects start empty for a new regional CDC, and the source's IsModification decides
        ' the insert path.
        _elementSource = New EvremexCDCRegional()
        _elementEnCours = New EvremexCDCRegional()
        ChargerListes()
        Return _elementEnCours
    End Function

    Friend Overrides Sub ChargerListeProduits()
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            ' Every regional product is first wrapped as an unselected row with quantity 0 in the
            ' base region, and then the CDC's own products overwrite quantity and label and mark
            ' their rows selected.
            Dim allProduits = BaseRepository.CDCRegionalRepository.GetListeAllProduits()
            _elementSource.ListeAllProduits = New List(Of EvremexCDCRegionalProduitRegional)()
            For Each prod In allProduits
                ' Code_region is set to CODE_REGION_BASE for every row, and the product's Nom is
                ' used as the label until a CDC entry replaces it.
                Dim colProd = New EvremexCDCRegionalProduitRegional() With { _
                    .Code_produit_regional = prod.Code_produit_regional, _
                    .ProduitX = prod, _
                    .Code_region = CODE_REGION_BASE, _
                    .Libelle = prod.Nom, _
                    .Quantite = 0}
                _elementSource.ListeAllProduits.Add(colProd)
            Next
            ' On a toute la liste des produits, ensuite, on a besoin de savoir lesquelles sont dans le CDC ET on rempli les quantites

            Dim ListeProduitsCDC = BaseRepository.CDCRegionalRepository.GetProduitsCDC(_elementSource)
            ' Example: the full list holds products 4, 7 and 9, and the CDC stores 7 with quantity
            ' 15. Only row 7 ends up selected with quantity 15 and the CDC's label; rows 4 and 9
            ' keep quantity 0.
            For Each prodCDC In _elementSource.ListeAllProduits
                For Each prod In ListeProduitsCDC
                    If prodCDC.Code_produit_regional = prod.Code_produit_regional Then
                        prodCDC.Quantite = prod.Quantite
                        prodCDC.Libelle = prod.Libelle
                        ' Etat.EstSelectionne is set only on matches, so rows never found in the
                        ' CDC keep their initial state.
                        prodCDC.Etat.EstSelectionne = True
                    End If
                Next
            Next

            ' Only the working copy gets a cloned list, while the source keeps the list built
            ' above.
            _elementEnCours.ListeAllProduits = CloneListe(Of EvremexCDCRegionalProduitRegional)(_elementSource.ListeAllProduits)
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
        End Try
    End Sub
    Friend Overrides Sub ChargerListeNutriments()
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            ' Nutrient rows are built the same way as the product rows: one row per known
            ' nutrient, with Mini and Maxi taken from the CDC's entry of the same code. The last
            ' matching entry wins when a code repeats.
            Dim allNutriments = BaseRepository.CDCCommunRepository.GetListeAllNutriments()
            Dim listeMinColNutriments = New List(Of EvremexCDCNutrimentCommun)()

            For Each nut In allNutriments
                Dim colNut = New EvremexCDCNutrimentCommun() With {.Code_nutriment = nut.Code_nutriment, .NutrimentX = nut}
                listeMinColNutriments.Add(colNut)
            Next
            ' On a les minicolonnes pour tous les nutriments  ! On rempli les min maxi

            Dim listeNutrimentsCDC = BaseRepository.CDCRegionalRepository.GetNutrimentsCDC(_elementSource)
            For Each minCol In listeMinColNutriments

                For Each elem In listeNutrimentsCDC
                    If minCol.Code_nutriment = elem.Code_nutriment Then
                        minCol.Mini = elem.Mini
                        minCol.Maxi = elem.Maxi
                    End If
                Next
            Next

            ' The source and the working copy each receive their own CloneListe result from the
            ' same rows.
            _elementSource.ListeNutriments = CloneListe(Of EvremexCDCNutrimentCommun)(listeMinColNutriments)
            _elementEnCours.ListeNutriments = CloneListe(Of EvremexCDCNutrimentCommun)(listeMinColNutriments)
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
        End Try
    End Sub

    Friend Overrides Sub AjouterMP()
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' A chosen MP is required; after it is added, the choice is cleared so the same MP is not
        ' added again by a second click.
        If Not IsNothing(_elementEnCours.MPChoisi) Then
            _elementEnCours.AjouterMP()
            _elementEnCours.MPChoisi = Nothing
        Else
            ' Without a chosen MP the user gets a translated message, and nothing is changed.
            MsgBox(Traduire("Choisissez d'abord une MP !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
        End If


    End Sub

    Friend Overrides Sub SupprimerMP(ByVal mp As EvremexCDCRegionalProduitRegional)
        ' The removal acts on the working copy only, so it reaches the database only through a
        ' later Enregistrer.
        _elementEnCours.SupprimerMP(mp)

    End Sub

    Friend Overrides Sub ChargerListeProductions()
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            ' Each production from the full list is initialised against the codes linked to this
            ' CDC, and then both objects receive clones.
            _elementSource.ListeProductions = BaseRepository.CDCCommunRepository.GetListeAllProductions()
            Dim listeProd = BaseRepository.CDCRegionalRepository.GetCodesProductionCDC(_elementSource)
            'On initie la list prod
            For Each prod In _elementSource.ListeProductions
                prod.Init(listeProd)
            Next
            _elementSource.ListeProductions = CloneListe(Of Production)(_elementSource.ListeProductions)
            _elementEnCours.ListeProductions = CloneListe(Of Production)(_elementSource.ListeProductions)
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
        End Try
    End Sub


    Friend Overrides Function Supprmer(ByVal elementSelectionne As LansaTro.EvremexCDCCommun) As Boolean
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' The lists are removed before the CDC row; if SupprimerListes returns False, the function
        ' ends without a Return and yields False.
        _elementSource = elementSelectionne
        If SupprimerListes() Then
            Return BaseRepository.CDCRegionalRepository.SupprimerCDC(_elementSource)
        End If
    End Function

#Region "modules de chargement"
    ''' <summary>
    ''' Copie du modele National vers le modele Regional
    ''' </summary>
    Friend Overrides Sub CopierDepuisModeleNational(ByVal modele As CDCNationalModel)
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Only productions and nutrients come from a national model, because it has no regional
        ' product list.
        Me.ElementEnCours.ListeProductions = CloneListe(Of Production)(modele.ElementEnCours.ListeProductions)
        Me.ElementEnCours.ListeNutriments = CloneListe(Of EvremexCDCNutrimentCommun)(modele.ElementEnCours.ListeNutriments)
    End Sub
    ''' <summary>
    ''' Copie des listes depuis un autre modele Regional
    ''' </summary>
    Friend Overrides Sub CopierDepuisModeleRegional(ByVal modele As CDCRegionalModel)
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Me.ElementEnCours.ListeProductions = CloneListe(Of Production)(modele.ElementEnCours.ListeProductions)
        Me.ElementEnCours.ListeNutriments = CloneListe(Of EvremexCDCNutrimentCommun)(modele.ElementEnCours.ListeNutriments)
        ' Between regional models the full product list, with its selection and quantities, is
        ' copied as well.
        Me.ElementEnCours.ListeAllProduits = CloneListe(Of EvremexCDCRegionalProduitRegional)(modele.ElementEnCours.ListeAllProduits)
    End Sub
#End Region

#End Region


    ''' <summary>True when a regional specification already uses this regional product as an MP.</summary>
    Friend Shared Function EstMineralUtilise(codeProduitRegional As Integer, codeRegion As Integer) As Boolean
        ' A row must match on both product code and region; for example, product 12 used in region
        ' 3 does not count for region 5.
        Return db.EvremexCDCRegionalProduitRegional.Any(Function(p) p.Code_produit_regional = codeProduitRegional AndAlso p.Code_region = codeRegion)
    End Function

End Class
