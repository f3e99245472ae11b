' Adds a parameterless delegate to the partial Ration class and defines a view model that fills
' the per-level product data of the calculation step whose Numero is 8.5. ChargerListeNiveaux and
' ChargerListeNiveauxCI both start from the levels NiveauCIRepository returns for step 16. They
' take products from the step with Code_etape_calcul 5 or 6 respectively and store the result in
' step 8.5's ListeNiveauCI. CreerProduitCalcul builds the step-16 products that
' ChargerListeNiveaux adds to levels that have no stored data. Both loaders log any exception
' through Logger and do not rethrow it.
Partial Public Class Ration
    Inherits Calcul
    Implements IDisposable

    
#Region "Enumeration"
    Public Delegate Sub ProduitChangedEventHandler()
#End Region
End Class

#Region "ViewModel"
Public Class RationnementViewModel
    ''' <summary>
    ''' Ration whose ListeEtapesCalcul, ListeNutrimentsEnCours and ListeProduitCalculInfo every
    ''' method here reads, and whose step objects the loaders modify in place.
    ''' </summary>
    Private _rationEnCours As Ration
    Public Property RationEnCours() As Ration
        Get
            Return _rationEnCours
        End Get
        Set(value As Ration)
            _rationEnCours = value
        End Set
    End Property

    Public Sub New(ration As Ration)
        _rationEnCours = ration
    End Sub

    ''' <summary>
    ''' Gives each step-16 level a product set: stored level data when step 8.5 already holds a
    ''' matching level, otherwise products copied or created from step 8.5's cumulative list.
    ''' </summary>
    Public Sub ChargerListeNiveaux()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' SingleOrDefault throws when several steps match; when none matches, the later member
            ' access fails and the Catch below logs it.
            Dim etapeRationnement As EtapeCalcul = (From source In RationEnCours.ListeEtapesCalcul Where source.Code_etape_calcul = 5).SingleOrDefault
            Dim etapeBesoin As EtapeCalcul = (From source In RationEnCours.ListeEtapesCalcul Where source.Numero = 8.5).SingleOrDefault
            Dim listeElements As List(Of NiveauCI) = NiveauCIRepository.GetListeElementsByEtape(16, RationEnCours.Code_production)
            ' Distinct product codes of step 8.5's cumulative list, in first-seen order; these are
            ' the codes used when a level must be filled with new products.
            Dim listeConcentres As New List(Of Integer)
            If Not IsNothing(etapeBesoin.Donnees) AndAlso Not IsNothing(etapeBesoin.Donnees.ListeProduitCumulee) AndAlso etapeBesoin.Donnees.ListeProduitCumulee.Count > 0 Then
                For Each prodConcentre As ProduitCalcul In etapeBesoin.Donnees.ListeProduitCumulee
                    If Not listeConcentres.Contains(prodConcentre.Code_produit) Then
                        listeConcentres.Add(prodConcentre.Code_produit)
                    End If
                Next
            End If
            ' Codes already computed in step 5; products with these codes are kept out of a
            ' level's ListeProduitCalcul and only go into its cumulative list.
            Dim listeConcentreEnCours As New List(Of Integer)
            If Not IsNothing(etapeRationnement.Donnees) AndAlso Not IsNothing(etapeRationnement.Donnees.ListeProduitCalcul) AndAlso etapeRationnement.Donnees.ListeProduitCalcul.Count > 0 Then
                For Each prodConcentre As ProduitCalcul In etapeRationnement.Donnees.ListeProduitCalcul
                    If Not listeConcentreEnCours.Contains(prodConcentre.Code_produit) Then
                        listeConcentreEnCours.Add(prodConcentre.Code_produit)
                    End If
                Next
            End If

            ' The nutrient list is filtered per product further down, so the ration's
            ' contributions and needs are recalculated first when it is missing.
            If IsNothing(RationEnCours.ListeNutrimentsEnCours) Then
                RationEnCours.RecalculApportsBesoins()
            End If
            For Each element As NiveauCI In listeElements
                Dim trouve As Boolean = False
                ' When step 8.5 already has levels, a level with the same Code_niveau_CI hands its
                ' Donnees over and no products are created for it.
                If Not IsNothing(etapeBesoin.ListeNiveauCI) AndAlso etapeBesoin.ListeNiveauCI.Count > 0 Then
                    For i = 0 To etapeBesoin.ListeNiveauCI.Count - 1
                        If etapeBesoin.ListeNiveauCI.Item(i).Code_niveau_CI = element.Code_niveau_CI Then
                            element.Donnees = etapeBesoin.ListeNiveauCI.Item(i).Donnees
                            trouve = True
                            Exit For
                        End If
                    Next
                    ' A level with no stored match receives one new product for every concentrate
                    ' code, tagged with this level's code.
                    If Not trouve Then
                        If IsNothing(element.Donnees) Then element.Donnees = New DonneesCalcul
                        For Each codeProduit As Integer In listeConcentres
                            Dim prodCalcul As ProduitCalcul = CreerProduitCalcul(codeProduit, element.Code_niveau_CI)
                            prodCalcul.RafraichitQuantiteMSMB()
                            element.Donnees.ListeProduitCumulee.Add(prodCalcul)
                        Next
                    End If
                Else
                    ' With no stored levels, the level starts from empty data and takes the
                    ' cumulative products whose Niveau equals its own code.
                    element.Donnees = New DonneesCalcul
                    If Not IsNothing(etapeBesoin.Donnees) AndAlso Not IsNothing(etapeBesoin.Donnees.ListeProduitCumulee) Then
                    For Each prodConcentre As ProduitCalcul In etapeBesoin.Donnees.ListeProduitCumulee
                        Dim prodConcentreX = prodConcentre
                        If prodConcentre.Niveau = element.Code_niveau_CI Then
                            ' The nutrient list filtered to this product's code is set before
                            ' CopyFrom, so it is already in place when the copy is taken.
                            Dim nouveau = prodConcentre
                            nouveau.ListeNutrimentsProduit = (From nutr In RationEnCours.ListeNutrimentsEnCours
                                                              Where nutr.Code_produit = prodConcentreX.Code_produit Select nutr).ToList
                            prodConcentre.RafraichitQuantiteMSMB()
                            Dim prodX As New ProduitCalcul
                            prodX.CopyFrom(prodConcentre)
                            element.Donnees.ListeProduitCumulee.Add(prodX)
                            ' For example, when code 12 is already in step 5's list, the copy goes
                            ' only into the level's cumulative list and not into its calculated
                            ' list.
                            If Not listeConcentreEnCours.Contains(prodX.Code_produit) Then
                                element.Donnees.ListeProduitCalcul.Add(prodX)
                            End If
                            trouve = True
                        End If
                    Next
                    End If
                    ' No stored product matched this level, so new products are created and also
                    ' appended to step 8.5's own lists. The next level's scan above then sees
                    ' them, but they carry this level's Niveau and match only here.
                    If Not trouve AndAlso Not IsNothing(etapeBesoin.Donnees) AndAlso Not IsNothing(etapeBesoin.Donnees.ListeProduitCumulee) AndAlso etapeBesoin.Donnees.ListeProduitCumulee.Count > 0 Then

                        For Each codeProduit As Integer In listeConcentres
                            Dim prodCalcul As ProduitCalcul = CreerProduitCalcul(codeProduit, element.Code_niveau_CI)
                            prodCalcul.RafraichitQuantiteMSMB()
                            element.Donnees.ListeProduitCumulee.Add(prodCalcul)
                            etapeBesoin.Donnees.ListeProduitCumulee.Add(prodCalcul)
                            If Not listeConcentreEnCours.Contains(prodCalcul.Code_produit) Then
                                etapeBesoin.Donnees.ListeProduitCalcul.Add(prodCalcul)
                            End If
                        Next
                    End If
                End If

            Next
            ' The freshly loaded levels replace step 8.5's list, so a later call goes through the
            ' matching branch above.
            etapeBesoin.ListeNiveauCI = New List(Of NiveauCI)
            etapeBesoin.ListeNiveauCI.AddRange(listeElements)
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try

    End Sub
    ''' <summary>
    ''' Rebuilds each level's cumulative product list from step 6's cumulative list. When
    ''' ChargementCalcul is True, every loaded level's Donnees is reset first.
    ''' </summary>
    Public Sub ChargerListeNiveauxCI(ChargementCalcul As Boolean)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' These lookups sit outside the Try, so a failure here reaches the caller instead of being
        ' logged.
        Dim etapeRationnement As EtapeCalcul = (From source In RationEnCours.ListeEtapesCalcul Where source.Code_etape_calcul = 6).SingleOrDefault
        Dim etapeBesoin As EtapeCalcul = (From source In RationEnCours.ListeEtapesCalcul Where source.Numero = 8.5).SingleOrDefault
        Try
            Dim listeElements As List(Of NiveauCI) = NiveauCIRepository.GetListeElementsByEtape(16, RationEnCours.Code_production.Value)
            For Each element As NiveauCI In listeElements
                If IsNothing(element.Donnees) Or ChargementCalcul Then
                    element.Donnees = New DonneesCalcul
                End If
            Next
            ' The loaded levels are installed only when step 8.5 has none. Otherwise, the existing
            ' levels are processed and keep their own Donnees.
            If IsNothing(etapeBesoin.ListeNiveauCI) OrElse etapeBesoin.ListeNiveauCI.Count = 0 Then
                etapeBesoin.ListeNiveauCI = New List(Of NiveauCI)
                etapeBesoin.ListeNiveauCI.AddRange(listeElements)
            End If

            For Each niveau As NiveauCI In etapeBesoin.ListeNiveauCI
                If IsNothing(niveau.Donnees.ListeProduitCalcul) Then
                    niveau.Donnees.ListeProduitCalcul = New List(Of ProduitCalcul)
                End If

                ' The cumulative list is replaced with a clone on every call, so anything added to
                ' it earlier is dropped.
                niveau.Donnees.ListeProduitCumulee = FunctionsApplication.CloneListe(Of ProduitCalcul)(etapeRationnement.Donnees.ListeProduitCumulee)

                ' Codes present in both lists. With a calculated list {3,7} and a cloned
                ' cumulative list {7,9}, code 7 is removed from the calculated list, which becomes
                ' {3}, and the cumulative list ends as {7,9,3}.
                Dim futurRetraits As New List(Of Integer)
                For Each prodEncours In niveau.Donnees.ListeProduitCalcul
                    For Each prodCumule In niveau.Donnees.ListeProduitCumulee
                        If prodEncours.Code_produit = prodCumule.Code_produit Then
                            futurRetraits.Add(prodEncours.Code_produit)
                        End If
                    Next
                Next
                If futurRetraits.Count > 0 Then
                    niveau.Donnees.ListeProduitCalcul.RemoveAll(Function(x) futurRetraits.Contains(x.Code_produit))
                End If

                niveau.Donnees.ListeProduitCumulee.AddRange(niveau.Donnees.ListeProduitCalcul)

                ' Level 0 keeps every quantity. Other levels clear the MS and MB quantities of
                ' products whose category is not among these codes.
                If niveau.Code_niveau_CI <> 0 Then
                    Dim categorieAGarder As Integer() = {9, 4, 5, 3, 10, 11, 8}

                    For Each prodCal In niveau.Donnees.ListeProduitCumulee
                        If Not categorieAGarder.Contains(prodCal.ProduitX.Code_categorie) Then
                            prodCal.Quantite_MS = Nothing
                            prodCal.Quantite_MB = Nothing
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub
    ''' <summary>
    ''' Builds a step-16 product for the current calculation, owned by the base technician and
    ''' region, with the given level code (0 by default).
    ''' </summary>
    Private Function CreerProduitCalcul(codeProduit As Integer, Optional niveau As Integer = 0) As ProduitCalcul
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim prodCalcul = New ProduitCalcul With {.Code_produit = codeProduit,
                                                                .Code_calcul = RationEnCours.Code_calcul,
                                                                .Code_etape_calcul = 16,
                                                                .Code_user = CODE_TECHNICIEN_BASE,
                                                                .Code_region_user = CODE_REGION_BASE,
                                                                .Niveau = niveau}
        prodCalcul.ProduitX = ProduitViewModel.GetElementByCode(prodCalcul.Code_produit, -1, -1)
        ' Reuses the first ration ProduitCalculInfo with the same product code. Only when there is
        ' none is a new one built for step 16.
        For i = 0 To RationEnCours.ListeProduitCalculInfo.Count - 1
            If RationEnCours.ListeProduitCalculInfo.Item(i).Code_produit = prodCalcul.Code_produit Then
                prodCalcul.ProduitCalculInfoX = RationEnCours.ListeProduitCalculInfo.Item(i)
                Exit For
            End If
        Next
        If IsNothing(prodCalcul.ProduitCalculInfoX) Then
            prodCalcul.ProduitCalculInfoX = New ProduitCalculInfo(RationEnCours.Code_calcul, prodCalcul.ProduitX, CODE_TECHNICIEN_BASE, CODE_REGION_BASE, 16)
        End If
        Return prodCalcul
    End Function

    ''' <summary>
    ''' Only logs its own name and computes nothing.
    ''' </summary>
    Public Sub CalculerRationnement()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
    End Sub

End Class

#End Region
