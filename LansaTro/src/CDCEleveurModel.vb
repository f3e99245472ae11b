' Computes a mineral formula against a nutrient specification, either for a ration or standalone
' when the parameterless constructor is used, and can save the result as a product. LancerCalcul
' runs the chain: validate the inputs, load the candidate raw materials, take the ration's and the
' pre-selected raw materials' supply off each nutrient's min and max, subtract the selected
' quantities from the posology, scale the limits per 1000 of what remains, then solve and check
' the result. The steps share state through CDCACalculer, PosologieAjuste and HorsRation, so
' AjusterPosologie must run before CalculerContrainrtesParPosologie and CalculerResultat.
' SauvegarderProduit persists the solved formula and adds it to step 4 of the ration.
' SupprimerProduitRation removes it again and recomputes the ration.
Imports LansaTro.BaseRepository
Imports LansaTro.Declarations
Imports LansaTro.FunctionsApplication
Imports LansaTro.GestionApplication

Public Class CDCEleveurModel
    ''' <summary>
    ''' Used only by ChargerCDC, which runs Modifier on a regional specification before
    ''' post-processing it.
    ''' </summary>
    Private _cdcRegionalModel As CDCRegionalModel = New CDCRegionalModel()
    ''' <summary>
    ''' Set to True only by the parameterless constructor. It chooses the specification list source,
    ''' forces a posology of 1000 in Valider, zeroes ration supplies, picks the common breeder, and
    ''' skips inserting the product into a ration.
    ''' </summary>
    Private HorsRation As Boolean = False
    Private _ration As Ration
    Private _posologieAjuste As Single
    ''' <summary>
    ''' True only when the constructor restored ration.CdcEnCours. CalculerResultat then checks each
    ''' nutrient against the ration supply alone.
    ''' </summary>
    Private _cdcSauvegarde As Boolean = False

    Public Property Ration As Ration
        Get
            Return _ration
        End Get
        Set(ByVal value As Ration)
            _ration = value
        End Set
    End Property

    Public Property PosologieAjuste As Single
        Get
            Return _posologieAjuste
        End Get
        Set(ByVal value As Single)
            _posologieAjuste = value
        End Set
    End Property

    ''' <summary>
    ''' The ration must not be Nothing, because CdcEnCours is read at once. When a specification is
    ''' in progress, the adjustment chain is replayed without running the solver. The result is
    ''' computed from whatever ListeMP that specification already holds.
    ''' </summary>
    Public Sub New(ByVal ration As Ration)
        Me.Ration = ration
        If Not IsNothing(ration.CdcEnCours) Then
            _cdcSauvegarde = True
            Me.CDCACalculer = ration.CdcEnCours
            ' Passing False lets a maxi-overrun message appear during construction. The return
            ' value is ignored, so the following steps run anyway.
            AjusterContrainesParRation(False)
            AjusterPosologie()
            CalculerContrainrtesParPosologie()
            CalculerResultat()
        End If
    End Sub

    Public Sub New()
        HorsRation = True
    End Sub

    Private _cdcACalculer As EvremexCDC

    Public Property CDCACalculer As EvremexCDC
        Get
            Return _cdcACalculer
        End Get
        Set(ByVal value As EvremexCDC)
            _cdcACalculer = value
        End Set
    End Property

    ''' <summary>
    ''' Candidate raw materials filled by InitListeMP and handed to the solver. It is distinct from
    ''' CDCACalculer.ListeMP, which receives the solver's chosen materials.
    ''' </summary>
    Private _listeMP As List(Of ProduitRegional)

    Public Property ListeMP() As List(Of ProduitRegional)
        Get
            Return _listeMP
        End Get
        Set(ByVal value As List(Of ProduitRegional))
            _listeMP = value
        End Set
    End Property

    Friend Function ChargerListeCDC() As List(Of EvremexCDCRegional)
        EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        If HorsRation Then
            Return ChargerListeCDCHorsRation()
        Else
            Return ChargerListeCDCRation()

        End If
    End Function

    Private Function ChargerListeCDCHorsRation() As List(Of EvremexCDCRegional)
        EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        Return CDCRegionalRepository.GetListeCDC()
    End Function

    Private Function ChargerListeCDCRation()
        EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        ' In ration mode, only specifications for the ration's production code are returned.
        Return (CDCRegionalRepository.GetListeCDCParProduction(_ration.Code_production))
    End Function

    ''' <summary>
    ''' In ration mode, a zero posology is refused. Standalone mode overwrites the posology with
    ''' 1000 before any check, so the later per-1000 scaling works from 1000 minus the selected
    ''' quantities.
    ''' </summary>
    Friend Function Valider() As Boolean
        EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        If Not HorsRation Then
            If CDCACalculer.Posologie = 0 Then
                MsgBox(Traduire("Attention, vous devez renseigner une posologie non nulle !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                Return False
            End If
        Else
            CDCACalculer.Posologie = 1000
        End If

        If Not IsNothing(CDCACalculer) Then
            If CDCACalculer.Valide(HorsRation) Then
                Dim Total As Single = CDCACalculer.GetQteSelectionne()
                ' The selected total must stay strictly below the posology. For example, with
                ' posology 50 and a total of 50, the formula is refused. If it passed, the
                ' remaining posology would be 0 and become the divisor in
                ' CalculerContrainrtesParPosologie.
                If Total >= CDCACalculer.Posologie Then
                    MsgBox(Traduire("La somme des quantités ne peut être supérieur à posologie !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                    Return False
                End If
            Else
                Return False
            End If
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns True only when the solver succeeds and every nutrient passes the min/max check in
    ''' CalculerResultat. Any other outcome shows a message or logs an exception, then returns
    ''' False.
    ''' </summary>
    Friend Function LancerCalcul() As Boolean
        EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        Try
            If Valider() Then
                InitListeMP()

                ' With silence set to True, CalculerContraintesCorrige never returns False, so
                ' this branch is always taken here.
                If AjusterContrainesParRation(True) Then
                    AjusterPosologie()
                    CalculerContrainrtesParPosologie()
                    ' ValiderContraintes is False when no nutrient keeps a positive corrected
                    ' minimum. That means the ration and the pre-selected raw materials already
                    ' cover every minimum, so there is nothing left to solve.
                    If Not ValiderContraintes() Then
                        MsgBox(Traduire("Des contraintes sont déjà couverts", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                    Else
                        If Calculer() Then

                            Return True
                        Else
                            ' The failure message depends on this quantity. A positive value
                            ' suggests unchecking optional raw materials; otherwise the wording
                            ' differs between standalone and ration mode.
                            Dim QuantiteLibre As Single = CDCACalculer.GetQteSelectionne()
                            If QuantiteLibre > 0 Then
                                MsgBox("Le calcul  a échoué, vous devez décocher des MP en option ou modifier les contraintes pour pouvoir le faire aboutir", MsgBoxStyle.OkOnly, Nothing)
                            Else
                                If HorsRation Then
                                    MsgBox("Le calcul  a échoué, vous devez modifier les contraintes pour pouvoir le faire aboutir", MsgBoxStyle.OkOnly, Nothing)
                                Else
                                    MsgBox("Formule infaisable, veuillez modifier les contraintes et/ou la posologie", MsgBoxStyle.OkOnly, Nothing)
                                End If

                            End If

                            Return False
                        End If

                    End If

                End If
            End If
        Catch ex As Exception
            EcritLog(ex.Message)
            EnvoieLog(True, False)
        End Try

        Return False

    End Function

    Friend Sub SauvegarderCDCHorsRation()
        EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        Try
            ' Passes Nothing to Enregistrer. Any error is logged and swallowed, so the caller gets
            ' no sign of failure.
            CDCACalculer.Enregistrer(Nothing)
        Catch ex As Exception
            EcritLog(ex.Message)
            EnvoieLog(True, False)
        End Try
    End Sub

    Friend Sub SauvegarderProduit()
        EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        ' The price and the name are computed before the insert. The name counts only products
        ' that already exist, so it excludes the one about to be created.
        Dim PrixTotal As Single = CDCACalculer.CalculerPrix()
        Dim nomProduit As String = GenererNomProduit()
        Dim codeEleveur As Integer
        If HorsRation Then
            codeEleveur = EleveurViewModel.GetEleveurCommun().Code_eleveur
        Else
            codeEleveur = Ration.Code_eleveur
        End If

        ' A new product code comes from NewCode. The row is stored with category 8, origin "MC",
        ' Mineral_carte True, prices per dry matter, the computed price and the specification's
        ' posology.
        Dim produit As New Produit() With {.Code_produit = CInt(NewCode("PRODUIT")), .Code_region_user = CODE_REGION_BASE, _
                                           .Code_user = CODE_TECHNICIEN_BASE, .Code_categorie = 8, .Code_eleveur = codeEleveur, _
                                           .Regional = False, .Code_marque = 0, .Date_creation = DateTime.Now, _
                                           .Date_derniere_utilisation = DateTime.Now, .Prix_ms = True, .Prix_kg = PrixTotal, _
                                           .Origine = "MC", .Mineral_carte = True, .Nom = nomProduit, .Posologie = CDCACalculer.Posologie, .Statut = 1}
        ' When AjouterProduit returns False, no nutrients are written, the ration is untouched and
        ' Code_produit stays unset. The method has no Try, so exceptions from these calls reach
        ' the caller.
        If ProduitRepository.AjouterProduit(produit) Then
            'Sauvegarde des listes des nutriment
            Dim listeNutrimentProduit As New List(Of NutrimentProduit)
            For Each nutriment As NutrimentProduit In CDCACalculer.ListeNutrimentsComplete
                ' Each nutrient of ListeNutrimentsComplete is copied with its value and flagged Ms
                ' True, under the base technician and region codes.
                Dim nutrimentProduit As NutrimentProduit = New NutrimentProduit() With {.Code_nutriment = nutriment.Code_nutriment, .Code_produit = produit.Code_produit, .Code_user = CODE_TECHNICIEN_BASE, .Code_region_user = CODE_REGION_BASE, .Ms = True, .Valeur = nutriment.Valeur, .Statut = 1}
                listeNutrimentProduit.Add(nutrimentProduit)
            Next
            ProduitRepository.AjouterNutrimentsProduit(listeNutrimentProduit)
            AjouterProduitRation(produit)
            ' The specification receives the product code only after the ration has been updated.
            ' An exception rethrown by AjouterProduitRation therefore leaves it unset.
            CDCACalculer.Code_produit = produit.Code_produit

        End If
    End Sub

    ''' <summary>
    ''' Builds "MIN-" plus today's date as yyyyMMdd, a two-digit sequence and the farm name. The
    ''' sequence starts at 1 and adds one for each mineral-carte product of that breeder created
    ''' today or later. For example, two such products already today give "MIN-…-03-" followed by
    ''' Nom_exploitation.
    ''' </summary>
    Private Function GenererNomProduit() As String
        EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        Dim nomProduit As String
        Dim index As Integer = 1
        Dim eleveur As Eleveur
        If HorsRation Then
            eleveur = EleveurViewModel.GetEleveurCommun()
        Else
            eleveur = Ration.EleveurX
        End If
        Dim listeProduit As List(Of Produit) = ProduitRepository.GetListeProduitsByEleveur(eleveur.Code_eleveur, CODE_TECHNICIEN_BASE, CODE_REGION_BASE)
        For Each produit As Produit In listeProduit
            If produit.Mineral_carte Then
                ' Compares against midnight of the current day, so any product created earlier
                ' today is counted.
                If produit.Date_creation >= New DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day) Then
                    index = index + 1
                End If
            End If
        Next
        nomProduit = "MIN-" + DateTime.Now.ToString("yyyyMMdd") + "-" + index.ToString("00") + "-" + eleveur.Nom_exploitation
        Return nomProduit
    End Function

    ''' <summary>
    ''' Clears the in-progress specification, then rebuilds step 4's product list without any
    ''' Mineral_carte product and recomputes the ration. Finally it archives the removed product.
    ''' Errors are logged and rethrown.
    ''' </summary>
    Public Sub SupprimerProduitRation()
        EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        Try
            'suppression du produit à la volée
            'Supprime le produit de listeProduitCalcul, recalcule la listeProduitcumulee total
            'recopie listeProduitCumulee dans listeProduitCalcul
            'Supprime le produit de la table produit
            Me.Ration.CdcEnCours = Nothing
            Dim etapeCourante As EtapeCalcul = Me.Ration.GetEtapeByNumero(4)
            Dim produitCalculSupp As Produit = Nothing
            Dim listeProduit As New List(Of ProduitExtended)()
            For Each produitCalcul As ProduitCalcul In etapeCourante.Donnees.ListeProduitCalcul
                Dim produitExtended As New ProduitExtended()
                produitExtended.Produit = produitCalcul.ProduitX
                produitExtended.Code_groupe_produit = produitCalcul.Code_groupe_produit
                If Not produitCalcul.ProduitX.Mineral_carte Then
                    listeProduit.Add(produitExtended)
                Else
                    ' Every mineral-carte product is left out of the list, but only the last one
                    ' met is kept for archiving.
                    produitCalculSupp = produitCalcul.ProduitX
                End If
            Next

            Dim listeCodeProduitCalc As New List(Of Integer)()
            If Not IsNothing(etapeCourante.Donnees.ListeProduitCalcul) Then
                listeCodeProduitCalc = (From item In etapeCourante.Donnees.ListeProduitCalcul Select item.Code_produit).ToList()
            End If
            ' The remaining products, the codes currently in the step and the current calculation
            ' list go to AjouterProduitCalcul. The returned list becomes the step's cumulative
            ' list.
            Dim listeProduitCumuleAMettreAJour As List(Of ProduitCalcul) = Me.Ration.AjouterProduitCalcul(listeProduit, listeCodeProduitCalc, etapeCourante.Donnees.ListeProduitCalcul)
            etapeCourante.Donnees.ListeProduitCumulee = listeProduitCumuleAMettreAJour
            'Affectation des produitscalcul à ceux de la liste cumulee puis recalcul global
            etapeCourante.Donnees.ListeProduitCalcul = New List(Of ProduitCalcul)()
            ' ListeProduitCalcul is replaced by copies of the cumulative entries, each taking over
            ' that entry's ProduitCalculInfoX. The recalculation then starts from the cumulative
            ' state.
            For Each produitCumul As ProduitCalcul In etapeCourante.Donnees.ListeProduitCumulee
                Dim produitCalcul As New ProduitCalcul()
                produitCalcul.CopyFrom(produitCumul)
                produitCalcul.ProduitCalculInfoX = produitCumul.ProduitCalculInfoX
                etapeCourante.Donnees.ListeProduitCalcul.Add(produitCalcul)
            Next
            ' The ration is recalculated before the removed product is archived.
            MettreAJourRation()

            If Not IsNothing(produitCalculSupp) Then
                ProduitViewModel.ArchiverProduitSQL(produitCalculSupp, False)
            End If

        Catch ex As Exception
            EcritLog(ex.Message)
            EnvoieLog(True, False)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' After OnProduitChanged, a ration already at step 5 is recomputed once. Otherwise it is moved
    ''' to step 4, recomputed, checked with VerifierEtape4(True), advanced to the next step and
    ''' recomputed again.
    ''' </summary>
    Private Sub MettreAJourRation()
        Me.Ration.OnProduitChanged()
        Dim numeroEtape = Me.Ration.EtapeEnCours.Code_etape_calcul
        If numeroEtape = 5 Then
            Me.Ration.RecalculeTout()
        Else
            Me.Ration.SetEtapeByNumero(4)
            Me.Ration.RecalculeTout()
            Me.Ration.VerifierEtape4(True)
            Me.Ration.SetEtapeSuivant()
            Me.Ration.RecalculeTout()

        End If

    End Sub

    ''' <summary>
    ''' Does nothing in standalone mode. Otherwise it adds the new product to step 4 with group code
    ''' 0 next to the existing products, sets its quantities, rebuilds the calculation list and
    ''' recalculates the ration. Errors are logged and rethrown.
    ''' </summary>
    Private Sub AjouterProduitRation(ByVal produitAAjouter As Produit)
        EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        Try
            If HorsRation Then
                Return
            End If
            Dim etapeCourante = Me.Ration.GetEtapeByNumero(4)
            Dim listeProduit As New List(Of ProduitExtended)()
            For Each produitCalcul As ProduitCalcul In etapeCourante.Donnees.ListeProduitCalcul
                Dim produitExtended As New ProduitExtended()
                produitExtended.Produit = produitCalcul.ProduitX
                produitExtended.Code_groupe_produit = produitCalcul.Code_groupe_produit
                listeProduit.Add(produitExtended)
            Next
            Dim produitExtendedAAjouter As New ProduitExtended() With {.Produit = produitAAjouter, _
                                                                       .Code_groupe_produit = 0}
            listeProduit.Add(produitExtendedAAjouter)

            Dim listeCodeProduitCalc As New List(Of Integer)()
            If Not IsNothing(etapeCourante.Donnees.ListeProduitCalcul) Then
                listeCodeProduitCalc = (From item In etapeCourante.Donnees.ListeProduitCalcul Select item.Code_produit).ToList()
            End If
            Dim listeProduitCumuleAMettreAJour As List(Of ProduitCalcul) = Me.Ration.AjouterProduitCalcul(listeProduit, listeCodeProduitCalc, etapeCourante.Donnees.ListeProduitCalcul)
            'produit ajoute en sus sous la CDC d'ajouter l'apport du produit
            For Each produitCum As ProduitCalcul In listeProduitCumuleAMettreAJour
                If produitCum.Code_produit = produitAAjouter.Code_produit Then
                    ' Defaults to 100 when the specification has no nutrient with code 1, which
                    ' makes the MB quantity equal to the MS quantity. If several entries have code
                    ' 1, the last one wins.
                    Dim mBCDC As Single = 100
                    Dim listeNutriment = Me.CDCACalculer.ListeNutrimentsComplete
                    For Each nutriment As NutrimentProduit In listeNutriment
                        If nutriment.Code_nutriment = 1 Then
                            mBCDC = nutriment.Valeur
                        End If
                    Next
                    ' The posology is divided by 1000 to give the MS quantity. For example,
                    ' posology 150 with nutrient 1 at 95 gives MS 0.15 and MB 0.15 × 100 / 95 ≈
                    ' 0.158.
                    produitCum.Quantite_MS = Me.CDCACalculer.Posologie / 1000
                    produitCum.Quantite_MB = produitCum.Quantite_MS * 100 / mBCDC
                    produitCum.Code_etape_calcul = etapeCourante.Code_etape_calcul

                End If

            Next
            'Affectation des produitscalcul à ceux de la liste cumulee puis recalcul global
            etapeCourante.Donnees.ListeProduitCumulee = listeProduitCumuleAMettreAJour
            etapeCourante.Donnees.ListeProduitCalcul = New List(Of ProduitCalcul)
            For Each produitCumul As ProduitCalcul In etapeCourante.Donnees.ListeProduitCumulee

                Dim produitCalcul As New ProduitCalcul()
                produitCalcul.CopyFrom(produitCumul)
                produitCalcul.ProduitCalculInfoX = produitCumul.ProduitCalculInfoX
                etapeCourante.Donnees.ListeProduitCalcul.Add(produitCalcul)
            Next
            MettreAJourRation()

        Catch ex As Exception
            EcritLog(ex.Message)
            EnvoieLog(True, False)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' After Modifier, every chosen item whose regional product is Indisponible is unselected and
    ''' deactivated, so ChargerNutrimentsMP and AjusterPosologie ignore it. The same object is
    ''' returned; on an exception the result is Nothing.
    ''' </summary>
    Friend Function ChargerCDC(cdc As EvremexCDCRegional) As EvremexCDCRegional
        EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        Try
            _cdcRegionalModel.Modifier(cdc)
            'postTraitement
            For Each item As EvremexCDCRegionalProduitRegional In cdc.ListeProduitChoisi
                If item.ProduitX.Indisponible Then
                    item.Etat.EstSelectionne = False
                    item.Etat.EstActive = False
                End If

            Next
            Return cdc
        Catch ex As Exception
            EcritLog(ex.Message)
            EnvoieLog(True, False)
        End Try
        Return Nothing
    End Function

    Private Sub InitListeMP()
        EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        Try
            ' If this fetch throws, ListeMP keeps its previous content, because the new list is
            ' only assigned afterwards.
            Dim listeMPDispo As List(Of ProduitRegional) = ProduitRegionalRepository.GetListeElementsParam(False, CODE_REGION_BASE, False, True)
            ListeMP = New List(Of ProduitRegional)
            For Each produit As ProduitRegional In listeMPDispo
                If Not produit.Indisponible Then
                    ' Nutrients are loaded only for available products, and only those products
                    ' enter ListeMP.
                    produit.ListeNutriments = ProduitRegionalRepository.ChargerListeNutriments(produit.Code_produit_regional, produit.Code_region)
                    ListeMP.Add(produit)
                End If

            Next
        Catch ex As Exception
            EcritLog(ex.Message)
            EnvoieLog(True, False)
        End Try

    End Sub

    ''' <summary>
    ''' The order matters: ration supply and raw-material supply must both be set before
    ''' CalculerContraintesCorrige subtracts them from Mini and Maxi.
    ''' </summary>
    Private Function AjusterContrainesParRation(ByVal silence As Boolean) As Boolean
        EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        ChargerNutrimentsRation()
        ChargerNutrimentsMP()
        Return CalculerContraintesCorrige(silence)
    End Function

    Private Sub ChargerNutrimentsRation()
        EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        If Not HorsRation Then
            ' Supplies come from the ration's reference step. Nutrient 31 and nutrient 33 take the
            ' step's P and Ca directly. Any other nutrient takes its value times MSTI; for
            ' example, Valeur "2.5" with MSTI 20 gives 50. A nutrient that matches nothing keeps
            ' its previous ApportRation.
            Dim etapeReference As EtapeCalcul = Ration.GetEtapeReference()
            For Each nutriment As EvremexCDCNutrimentCommun In CDCACalculer.ListeNutriments
                'Nutriment Phosphore
                If nutriment.Code_nutriment = 31 Then
                    nutriment.ApportRation = etapeReference.Donnees.Apports.P
                    Continue For
                End If
                'Nutriment Calcium
                If nutriment.Code_nutriment = 33 Then
                    nutriment.ApportRation = etapeReference.Donnees.Apports.Ca
                    Continue For
                End If
                For Each nutrimentCalcul As NutrimentCalcul In etapeReference.Donnees.ListeNutrimentsCompleteEtapeEnCours
                    If nutriment.Code_nutriment = nutrimentCalcul.Code_nutriment Then
                        nutriment.ApportRation = Val(nutrimentCalcul.Valeur) * etapeReference.Donnees.Apports.MSTI
                        Continue For
                    End If
                Next
            Next
        Else
            ' In standalone mode every ration supply is zeroed, so only the selected raw materials
            ' reduce the limits.
            For Each nutriment As EvremexCDCNutrimentCommun In CDCACalculer.ListeNutriments

                nutriment.ApportRation = 0
            Next
        End If
    End Sub

    Private Sub ChargerNutrimentsMP()
        EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        'Reset des apports MP à 0
        For Each nutriment As EvremexCDCNutrimentCommun In CDCACalculer.ListeNutriments
            nutriment.ApportMP = 0
        Next
        For Each item As EvremexCDCRegionalProduitRegional In CDCACalculer.ListeProduitChoisi
            If item.Etat.EstSelectionne Then
                ' Nutrients are reloaded from the repository for each selected item on every call.
                ' Unselected items contribute nothing.
                item.ListeNutriments = ProduitRegionalRepository.ChargerListeNutriments(item.Code_produit_regional, item.Code_region)
                'cumul des apports MP
                For Each nutrimentMP As NutrimentProduitRegional In item.ListeNutriments
                    For Each nutriment As EvremexCDCNutrimentCommun In CDCACalculer.ListeNutriments
                        If nutriment.Code_nutriment = nutrimentMP.Code_nutriment Then
                            ' Adds value × quantity / 1000. For example, a nutrient at 200 in an
                            ' item with quantity 30 adds 6.
                            nutriment.ApportMP = Val(nutriment.ApportMP) + (Val(nutrimentMP.Valeur) * item.Quantite) / 1000
                        End If

                    Next
                Next

            End If

        Next
    End Sub

    Friend Function ChargerCDCFromRegional(ByVal cDCSelectionne As EvremexCDCRegional) As EvremexCDC
        EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        Try
            ' The lists are cloned, so editing the new specification does not change the regional
            ' one. The regional ListeProduitChoisi becomes ListeAllProduits, and the regional code
            ' is kept in Code_evremex_CDC_regional.
            Dim nouvelleCDC As New EvremexCDC() With {.ListeAllProduits = CloneListe(Of EvremexCDCRegionalProduitRegional)(cDCSelectionne.ListeProduitChoisi), _
                                                        .ListeNutriments = FunctionsApplication.CloneListe(Of EvremexCDCNutrimentCommun)(cDCSelectionne.ListeNutriments), _
                                                        .ListeProductions = FunctionsApplication.CloneListe(Of Production)(cDCSelectionne.ListeProductions), _
                                                        .Code_evremex_CDC_regional = cDCSelectionne.Code_evremex_CDC, _
                                                        .Code_region_user = cDCSelectionne.Code_region, _
                                                        .Code_user = CODE_TECHNICIEN_BASE}
            Return nouvelleCDC
        Catch ex As Exception
            EcritLog(ex.Message)
            EnvoieLog(True, False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' MiniAjuste is the minimum left after ration and raw-material supply, clamped at 0.
    ''' MaxiAjuste is not clamped. For example, Mini 100, ration 60 and MP 10 give 30; Maxi 120
    ''' gives 50. If the ration alone supplies 130, MaxiAjuste becomes -10 and triggers the warning.
    ''' </summary>
    Private Function CalculerContraintesCorrige(Optional ByVal silence As Boolean = False) As Boolean
        EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        For Each nutriment As EvremexCDCNutrimentCommun In CDCACalculer.ListeNutriments
            If Not IsNothing(nutriment.Mini) Then
                nutriment.MiniAjuste = Math.Max(Val(nutriment.Mini) - nutriment.ApportRation - nutriment.ApportMP, 0)
            Else
                nutriment.MiniAjuste = Nothing
            End If
            If Not IsNothing(nutriment.Maxi) Then
                nutriment.MaxiAjuste = Val(nutriment.Maxi) - nutriment.ApportRation - nutriment.ApportMP
            Else
                nutriment.MaxiAjuste = Nothing
            End If
            If nutriment.MaxiAjuste < 0 Then
                ' In silent mode a negative maximum is not reported, the loop continues and the
                ' function still returns True.
                If Not silence Then
                    MsgBox(Traduire("Attention les apports journaliers de ‘élément’ dépassent la contrainte maxi, veuillez vérifier les ingrédients de votre ration", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                    Return False
                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Subtracts each selected item's quantity from the posology. For example, 150 minus 20 and 30
    ''' gives 100. The result goes both to the model field and to the specification.
    ''' </summary>
    Private Sub AjusterPosologie()
        EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        PosologieAjuste = CDCACalculer.Posologie
        'posologie ajusté
        For Each item As EvremexCDCRegionalProduitRegional In CDCACalculer.ListeProduitChoisi
            If item.Etat.EstSelectionne Then
                PosologieAjuste = PosologieAjuste - item.Quantite
            End If
        Next
        CDCACalculer.PosologieAjuste = PosologieAjuste
    End Sub

    ''' <summary>
    ''' Re-expresses the remaining limits per 1000 of the adjusted posology. For example, MiniAjuste
    ''' 30 with PosologieAjuste 100 gives 300. Limits that are Nothing stay Nothing.
    ''' </summary>
    Private Sub CalculerContrainrtesParPosologie()
        EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        'calcul des contraintes par posologie
        For Each nutriment As EvremexCDCNutrimentCommun In CDCACalculer.ListeNutriments
            If Not IsNothing(nutriment.MiniAjuste) Then
                nutriment.MiniCorrigeParPosologie = (nutriment.MiniAjuste / PosologieAjuste) * 1000
            Else
                nutriment.MiniCorrigeParPosologie = Nothing
            End If
            If Not IsNothing(nutriment.MaxiAjuste) Then
                nutriment.MaxiCorrigeParPosologie = (nutriment.MaxiAjuste / PosologieAjuste) * 1000
            Else
                nutriment.MaxiCorrigeParPosologie = Nothing
            End If
        Next
    End Sub

    Private Function ValiderContraintes() As Boolean
        EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        For Each nutriment As EvremexCDCNutrimentCommun In CDCACalculer.ListeNutriments
            ' A single nutrient with a positive corrected minimum is enough to allow the
            ' calculation.
            If Val(nutriment.MiniCorrigeParPosologie) > 0 Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' For each nutrient, the mix value is the sum of the solver materials' values times their
    ''' Coeff. AppCumule adds the ration and MP supply to that mix value scaled by the remaining
    ''' posology. Valeur becomes the mix plus MP supply per 1000 of the full posology. For example,
    ''' mix 300, PosologieAjuste 100, ApportMP 6 and Posologie 150 give (30 + 6) / 150 × 1000 = 240.
    ''' </summary>
    Private Function CalculerResultat() As Boolean
        EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        For Each nutriment As EvremexCDCNutrimentCommun In CDCACalculer.ListeNutriments
            nutriment.Valeur = 0
            nutriment.AppCumule = 0
            'Calcul par rapport aux MP
            For Each item As ProduitRegional In CDCACalculer.ListeMP
                For Each nutrimentMP As NutrimentProduitRegional In item.ListeNutriments
                    If nutrimentMP.Code_nutriment = nutriment.Code_nutriment Then
                        nutriment.Valeur = nutriment.Valeur + nutrimentMP.Valeur * item.Coeff
                    End If
                Next
            Next
            'Calcul par rapport à la posologieAjusté * apportMP
            ' AppCumule is computed before Valeur is replaced by the blended figure below, so
            ' this multiplies PosologieAjuste by the raw mix value.
            nutriment.AppCumule = ((PosologieAjuste * nutriment.Valeur) / 1000) + nutriment.ApportRation
            nutriment.AppCumule = nutriment.AppCumule + nutriment.ApportMP
            'valeur pour 100 kg MS
            nutriment.Valeur = ((((PosologieAjuste * nutriment.Valeur) / 1000) + nutriment.ApportMP) / CDCACalculer.Posologie) * 1000
            If _cdcSauvegarde Then
                nutriment.AppCumule = nutriment.ApportRation
            End If
            'Verifier si mini maxi ok
            If Val(nutriment.AppCumule) >= Val(nutriment.Mini) Then
                If Not IsNothing(nutriment.Maxi) Then
                    If Val(nutriment.AppCumule) > Val(nutriment.Maxi) Then
                        nutriment.Ok = "Non"
                        Return False
                    Else
                        nutriment.Ok = "Oui"
                    End If
                Else
                    nutriment.Ok = "Oui"
                End If
            Else
                nutriment.Ok = "Non"
                Return False
            End If
        Next
        CDCACalculer.CalculerNutrimentsTotal()
        Return True
    End Function

    Private Function Calculer() As Boolean
        EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        Try
            ' The solver receives the candidate list, the specification and the remaining
            ' posology. Its result replaces CDCACalculer.ListeMP even when it is Nothing.
            Dim listeMP As List(Of ProduitRegional) = SimplexCDC.LancerCalcul(Me.ListeMP, CDCACalculer, PosologieAjuste)
            CDCACalculer.ListeMP = listeMP
            If IsNothing(CDCACalculer.ListeMP) Then
                Return False
            Else
                Return CalculerResultat()
            End If
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the stored specification of a product (the local row of that code) into this model;
    ''' Nothing when the product or its specification can't be loaded.
    ''' </summary>
    Friend Function ChargerFromBase(codeProduit As Id) As EvremexCDC
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim produit As Produit = ProduitRepository.GetElementByCode(codeProduit.CodeElement)
        If IsNothing(produit) Then Return Nothing
        Dim cdc As New EvremexCDC
        If Not cdc.ChargerFromBase(produit) Then Return Nothing
        ' CDCACalculer is replaced only after a successful load, so a failure leaves the previous
        ' specification in place.
        CDCACalculer = cdc
        Return cdc
    End Function

End Class
