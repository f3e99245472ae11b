' Builds and solves a CDC formulation against either a ration or no ration, which the HorsRation
' flag selects. LancerCalcul runs a fixed chain in which each step reads what the previous step
' stored on CDCACalculer's nutrients: ApportRation, then MiniAjuste/MaxiAjuste, then
' PosologieAjuste, then MiniCorrigeParPosologie/MaxiCorrigeParPosologie. The chain ends in a
' SimplexCDC run whose product lists are written back to CDCACalculer. Derived classes supply the
' raw material list and its nutrients through the MustOverride members. Separate routines load
' regional CDC lists, copy tariff names and remove the generated mineral product from ration step
' 4.
Imports System.Data.Linq
Imports System.Deployment
Imports System.Reflection
Partial Public MustInherit Class CDCEleveurModelCommun

#Region "Variables"
    ''' <summary>
    ''' ChargerCDC passes the chosen regional CDC to this model's Modifier before adjusting product
    ''' states.
    ''' </summary>
    Friend _cdcRegionalModel As New CDCRegionalModel
    ''' <summary>
    ''' When True, the CDC list is loaded without a production filter, ration contributions are
    ''' zeroed, and the failure message and generated product name differ.
    ''' </summary>
    Friend HorsRation As Boolean = False
    ''' <summary>
    ''' Passed to CDCACalculer.CalculerResultat on every solver result; SupprimerProduitRation
    ''' resets it to False.
    ''' </summary>
    Friend _cdcSauvegarde As Boolean = False
#End Region

#Region "Evènements"

    ''' <summary>
    ''' Raised through OnCalculEchoue only when the solver step of LancerCalcul fails, after the
    ''' user has been shown a message.
    ''' </summary>
    Event CalculEchoue()
    ''' <summary>
    ''' Raised each time the CDC being computed raises ElementChanged, through
    ''' PosologieElementChanged.
    ''' </summary>
    Event PosologieChanged()

#End Region

#Region "Interface"

#Region "Propriétés"

    Public Property Ration As Ration

    ''' <summary>
    ''' ArronriProduitsMiniIncorporation replaces this list on each pass. When it is not empty, the
    ''' solver is run a second time with these product codes excluded.
    ''' </summary>
    Public Property ListeProduitsAExclure As New List(Of Integer)

    ''' <summary>
    ''' Copied from CDCACalculer.PosologieInitial in AjusterPosologie, then used as the divisor for
    ''' per-dosage constraints and given to SimplexCDC.
    ''' </summary>
    Public Property PosologieAjuste As Single

    ''' <summary>
    ''' Declared WithEvents so that assigning a new CDC through CDCACalculer moves the
    ''' ElementChanged handler to the new instance.
    ''' </summary>
    Private WithEvents _cdcACalculer As EvremexCDC

    Public Property CDCACalculer As EvremexCDC
        Get
            Return _cdcACalculer
        End Get
        Set(value As EvremexCDC)
            _cdcACalculer = value

        End Set
    End Property

    Public Property ListeMP As List(Of Produit)

    ''' <summary>
    ''' Factor computed by CalculerAjustementMiniIncorporation and handed to SimplexCDC with the
    ''' posology.
    ''' </summary>
    Public Property AjustementMiniIncorporation As Single

#End Region

#Region "Sub et fonctions"

    ''' <summary>
    ''' Called in LancerCalcul right after validation, with the CDC's local constraint products, to
    ''' fill ListeMP before any nutrient work.
    ''' </summary>
    Friend MustOverride Sub InitListeMP(contraintes As List(Of EvremexCDCProduit))

    ''' <summary>
    ''' Runs after the ration nutrients are loaded and before the corrected constraints are
    ''' computed, inside AjusterContrainesParRation.
    ''' </summary>
    Friend MustOverride Sub ChargerNutrimentsMP()

    Friend MustOverride Function ChargerCDCFromRegional(cDCSelectionne As EvremexCDCRegional) As EvremexCDC

    Public Sub OnCalculEchoue()
        RaiseEvent CalculEchoue()
    End Sub

    Friend Function ChargerListeCDC() As List(Of EvremexCDCRegional)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        If (HorsRation) Then

            Return ChargerListeCDCHorsRation()
        Else
            Return ChargerListeCDCRation()
        End If
    End Function

    Private Function ChargerListeCDCHorsRation() As List(Of EvremexCDCRegional)

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())

        ' HorsRation is always True on this path, so the repository is asked for the out-of-ration
        ' list.
        Return BaseRepository.CDCRegionalRepository.GetListeCDC(HorsRation)

    End Function

    Private Function ChargerListeCDCRation() As List(Of EvremexCDCRegional)

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())

        ' Needs a non-null Ration, because the list is filtered by its production code.
        Return BaseRepository.CDCRegionalRepository.GetListeCDCParProduction(Ration.Code_production)

    End Function

    ''' <summary>
    ''' Returns True only when validation, the ration adjustment and the solver all succeed. Any
    ''' exception is logged and sent, and the function returns False.
    ''' </summary>
    Friend Function LancerCalcul() As Boolean
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())

        Try
            If (Not Valider()) Then Return False

            InitListeMP(CDCACalculer.ListeContraintesLocal)
            ' With silence True the maxi-exceeded message is not shown, and in that mode
            ' CalculerContraintesCorrige returns True.
            If (Not AjusterContrainesParRation(True)) Then Return False

            AjusterPosologie()

            CalculerContrainrtesParPosologie()

            ' False here means no nutrient keeps a positive per-dosage minimum once the ration is
            ' counted, so nothing is solved and execution falls through to Return False.
            If ValiderContraintes() = False Then
                FunctionsApplication.MsgBox(GestionTraduction.Traduire("Des contraintes sont déjà couverts"))

            Else
                If (Not Calculer()) Then
                    ' The message is chosen in this order: an optional MP is selected, then
                    ' out-of-ration mode, otherwise an infeasible formula.
                    If (CDCACalculer.GetMPCalculSelectionne > 0) Then
                        FunctionsApplication.MsgBox(GestionTraduction.Traduire("Le calcul a échoué, vous devez décocher des MP en option ou modifier les contraintes pour pouvoir le faire aboutir"))
                    ElseIf (HorsRation) Then
                        FunctionsApplication.MsgBox(GestionTraduction.Traduire("Le calcul  a échoué, vous devez modifier les contraintes pour pouvoir le faire aboutir"))
                    Else
                        FunctionsApplication.MsgBox(GestionTraduction.Traduire("Formule infaisable, veuillez modifier les contraintes et/ou la posologie"))
                    End If

                    OnCalculEchoue()

                    Return False
                End If
                Return True
            End If

        Catch ex As Exception
            GestionApplication.EcritLog(ex.Message)
            GestionApplication.EnvoieLog()
        End Try
        Return False
    End Function

    Friend Sub SauvegarderTarifs()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())

        ' Each tariff dimension is copied only when present, so an absent dimension leaves the
        ' name already stored on the CDC unchanged.
        If Not IsNothing(CDCACalculer.TarifEnCours.ConditionnementX) Then
            CDCACalculer.Nom_evremex_conditionnement_regional = CDCACalculer.TarifEnCours.ConditionnementX.Nom
        End If

        If Not IsNothing(CDCACalculer.TarifEnCours.PresentationX) Then
            CDCACalculer.Nom_evremex_presentation_regional = CDCACalculer.TarifEnCours.PresentationX.Nom
        End If

        If Not IsNothing(CDCACalculer.TarifEnCours.ZoneX) Then
            CDCACalculer.Nom_evremex_zone_regional = CDCACalculer.TarifEnCours.ZoneX.Nom
        End If

        If Not IsNothing(CDCACalculer.TarifEnCours.TonnageX) Then
            CDCACalculer.Nom_evremex_tonnage_regional = CDCACalculer.TarifEnCours.TonnageX.Nom
        End If

    End Sub

    Friend Sub SauvegarderCDCHorsRation()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try
            CDCACalculer.Enregistrer()
        Catch ex As Exception
            GestionApplication.EcritLog(ex.Message)
            GestionApplication.EnvoieLog()
            ' The exception is rethrown after logging so that the caller sees the save failure.
            Throw
        End Try

    End Sub

    Friend Function GetProduitCree() As Produit
        Return ProduitRepository.GetElementByCode(CDCACalculer.Code_produit)

    End Function

    Private Function GenererNomProduit() As String
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        ' The counter starts at 1 and gains one for each mineral-card product this breeder created
        ' since midnight today. With two such products the number is "03", giving
        ' "MIN-yyyyMMdd-03-" followed by the farm name.
        Dim compteur As Integer = 1
        Dim eleveur As Eleveur
        If HorsRation Then
            ' Outside a ration, products are counted against the common breeder instead of the
            ' ration's breeder.
            eleveur = EleveurViewModel.GetEleveurCommun
        Else
            eleveur = Ration.EleveurX

        End If
        Dim listeProduitCree = ProduitRepository.GetListeProduitsByEleveur(eleveur.Code_eleveur, Declarations.CODE_TECHNICIEN_BASE, Declarations.CODE_REGION_BASE)

        For Each produit In listeProduitCree
            If produit.Mineral_carte Then


                ' The threshold is today at 00:00, so only products created today are counted.
                If produit.Date_creation >= New Date(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day) Then
                    compteur += 1
                End If
            End If
        Next

        ' Format "00" pads to two digits; from 100 products onward the number has three digits.
        Return "MIN-" & Format(Date.Now, "yyyyMMdd") & "-" & Format(compteur, "00") & "-" & eleveur.Nom_exploitation
    End Function

    Public Sub SupprimerProduitRation()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try
            ' Detaches the current CDC from the ration and clears the save flag before step 4's
            ' product list is rebuilt.
            Ration.CdcEnCours = Nothing
            _cdcSauvegarde = False
            Dim etape = Ration.GetEtapeByNumero(4)
            Dim produitMineral As Produit = Nothing
            Dim listeProduitCalcul = New List(Of ProduitExtended)
            For Each produit In etape.Donnees.ListeProduitCalcul
                Dim prodExtended = New ProduitExtended()
                prodExtended.Produit = produit.ProduitX
                prodExtended.Code_groupe_produit = produit.Code_groupe_produit
                ' Non-mineral products are kept for the new list. If several mineral products
                ' exist, the last one seen is the one archived below.
                If (Not produit.ProduitX.Mineral_carte) Then
                    listeProduitCalcul.Add(prodExtended)

                Else
                    produitMineral = produit.ProduitX
                End If
            Next
            'Nettoyage des produits non minerals'
            Dim listeProduitCalcuIdToRemove = New List(Of Integer)
            If Not IsNothing(etape.Donnees.ListeProduitCalcul) Then
                ' Every code currently in the calculation list is marked for removal, so
                ' AjouterProduitCalcul rebuilds the list from the kept products only.
                listeProduitCalcuIdToRemove = etape.Donnees.ListeProduitCalcul.Select(Function(item) item.Code_produit).ToList
            End If

            Dim listeProduitCumulee = Ration.AjouterProduitCalcul(listeProduitCalcul, listeProduitCalcuIdToRemove, etape.Donnees.ListeProduitCalcul)
            etape.Donnees.ListeProduitCumulee = listeProduitCumulee
            etape.Donnees.ListeProduitCalcul = New List(Of ProduitCalcul)
            ' The calculation list is rebuilt as copies of the cumulative list, so both stay
            ' aligned after removal.
            For Each produit In etape.Donnees.ListeProduitCumulee
                Dim produitCalcul = New ProduitCalcul()
                produitCalcul.CopyFrom(produit)
                produitCalcul.ProduitCalculInfoX = produit.ProduitCalculInfoX 'Nous ne passons par copy from -> pas d'événement
                etape.Donnees.ListeProduitCalcul.Add(produitCalcul)
            Next
            MettreAJourRation()

            'Archiver'
            If (Not IsNothing(produitMineral) AndAlso Not produitMineral.Obsolete AndAlso ParamCDC.ArchivageProduitsAutomatique) Then


                ProduitViewModel.ArchiverProduitSQL(produitMineral, False)
            End If
            ' This registration runs whether or not a mineral product was found.
            If (Not IsNothing(Ration.EtatCDCAConfirmer)) Then
                Ration.EtatCDCAConfirmer.AjouterProduitADesarchiever(produitMineral)
            End If

        Catch ex As Exception
            GestionApplication.EcritLog(ex.Message)
            GestionApplication.EnvoieLog()
            Throw
        End Try
    End Sub

    Private Sub MettreAJourRation()
        Ration.OnProduitChanged()      'Mets à jour dans le cas ou le cdc était sélectionné'
        ' At step 5 a full recalculation is enough. Otherwise the ration is moved to step 4,
        ' recalculated, verified, advanced and recalculated again so that totals match the step it
        ' ends on.
        If (Ration.EtapeEnCours.Code_etape_calcul = 5) Then
            Ration.RecalculeTout()
            Return
        End If
        Ration.SetEtapeByNumero(4)
        Ration.RecalculeTout()
        Ration.VerifierEtape4(True)
        Ration.SetEtapeSuivant()
        Ration.RecalculeTout()
    End Sub

    Friend Function ChargerCDC(cdc As EvremexCDCRegional) As EvremexCDCRegional
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try
            ' A null input returns Nothing before the regional model is touched.
            If IsNothing(cdc) Then Return Nothing

            _cdcRegionalModel.Modifier(cdc)

            For Each produit In cdc.ListeProduitChoisi
                ' Unavailable products are deselected and deactivated so that the CDC no longer
                ' offers them as chosen. Exceptions are logged and the function returns Nothing.
                If produit.ProduitX.Indisponible Then
                    produit.Etat.EstSelectionne = False
                    produit.Etat.EstActive = False
                End If
            Next
            Return cdc
        Catch ex As Exception
            GestionApplication.EcritLog(ex.Message)
            GestionApplication.EnvoieLog()
        End Try
        Return Nothing

    End Function

    Friend Function AjusterContrainesParRation(silence As Boolean) As Boolean
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        ' The order matters: ApportRation and the MP nutrients must be loaded before
        ' CalculerContraintesCorrige subtracts them from Mini and Maxi.
        ChargerNutrimentsRation()
        ChargerNutrimentsMP()
        Return CalculerContraintesCorrige(silence)

    End Function

    Private Sub ChargerNutrimentsRation()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        If HorsRation = False Then

            Dim etape = Ration.EtapeEnCours
            For Each nutriment In CDCACalculer.ListeNutriments
                ' P and Ca come straight from the step's apports. Other nutrients are the ration
                ' value times MSTI, so a value of "0.2" with MSTI 20 gives 4. A nutrient with no
                ' match in the ration list keeps its earlier ApportRation.
                If nutriment.Code_nutriment = 31 Then   'MINERAL P'
                    nutriment.ApportRation = etape.Donnees.Apports.P

                ElseIf nutriment.Code_nutriment = 33 Then   'MINERAL Ca'
                    nutriment.ApportRation = etape.Donnees.Apports.Ca

                Else

                    For Each nutrimentRation In etape.Donnees.ListeNutrimentsCompleteEtapeEnCours
                        If nutriment.Code_nutriment = nutrimentRation.Code_nutriment Then
                            nutriment.ApportRation = (Val(nutrimentRation.Valeur) * etape.Donnees.Apports.MSTI)
                        End If
                    Next
                End If
            Next
        Else
            ' Out of ration, no contribution is subtracted, so the adjusted limits equal the raw
            ' Mini and Maxi.
            For Each nutriment In CDCACalculer.ListeNutriments
                nutriment.ApportRation = 0
            Next
        End If
    End Sub

    Private Function CalculerContraintesCorrige(Optional silence As Boolean = False) As Boolean
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())

        For Each nutriment In CDCACalculer.ListeNutriments
            If Not IsNothing(nutriment.Mini) Then
                ' The minimum is clamped at zero: Mini 10 with a ration supply of 12 gives 0,
                ' meaning the ration already covers it.
                nutriment.MiniAjuste = CSng(Math.Max(Val(nutriment.Mini) - nutriment.ApportRation, 0))

            Else
                nutriment.MiniAjuste = Nothing

            End If

            If Not IsNothing(nutriment.Maxi) Then
                ' The maximum is not clamped: Maxi 10 with a supply of 12 gives -2. When not
                ' silent, that stops the loop below with a message and returns False.
                nutriment.MaxiAjuste = CSng(Val(nutriment.Maxi) - nutriment.ApportRation)
            Else
                nutriment.MaxiAjuste = Nothing
            End If

            If (nutriment.MaxiAjuste < 0 AndAlso silence = False) Then
                FunctionsApplication.MsgBox(GestionTraduction.Traduire("Attention les apports journaliers de ‘élément’ dépassent la contrainte maxi, veuillez vérifier les ingrédients de votre ration"))
                Return False

            End If
        Next

        Return True

    End Function

    Friend Sub AjusterPosologie()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        ' PosologieInitial must hold a value here; an exception from .Value is caught by
        ' LancerCalcul.
        PosologieAjuste = CDCACalculer.PosologieInitial.Value
        CDCACalculer.PosologieAjuste = PosologieAjuste
        CalculerAjustementMiniIncorporation()
    End Sub

    Private Sub CalculerAjustementMiniIncorporation()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Dim valeur_ajustement As Single
        ' With a mineral posology of 100 and 80 excluding options: a = 20, the ratio is 0.2 and
        ' the factor is 1 / 0.8 = 1.25, which equals Posologie_mineral / Posologie_hors_options.
        Dim a = CDCACalculer.Posologie_mineral - CDCACalculer.Posologie_hors_options
        Dim b = CDCACalculer.Posologie_mineral
        valeur_ajustement = CSng(a / b)
        AjustementMiniIncorporation = CSng(1 / (1 - valeur_ajustement))
    End Sub

    Friend Sub CalculerContrainrtesParPosologie()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        '
        'ConstNutriment PB Mini et Maxi Corrigés par Posologie nutriments evremex'
        '
        For Each nutriment In CDCACalculer.ListeNutriments
            If Not IsNothing(nutriment.MiniAjuste) Then
                ' The adjusted limits are expressed per unit of posology, times 1000. For example,
                ' a MiniAjuste of 5 with a PosologieAjuste of 200 gives 25. Limits left as Nothing
                ' stay Nothing.
                nutriment.MiniCorrigeParPosologie = ((nutriment.MiniAjuste / PosologieAjuste) * 1000)
            Else
                nutriment.MiniCorrigeParPosologie = Nothing
            End If

            If Not IsNothing(nutriment.MaxiAjuste) Then
                nutriment.MaxiCorrigeParPosologie = ((nutriment.MaxiAjuste / PosologieAjuste) * 1000)
            Else
                nutriment.MaxiCorrigeParPosologie = Nothing

            End If

        Next
    End Sub

    Private Function ValiderContraintes() As Boolean
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        For Each nutriment In CDCACalculer.ListeNutriments
            ' Returns True at the first positive corrected minimum. Val turns an empty value into
            ' 0, so nutrients without a minimum never count.
            If Val(nutriment.MiniCorrigeParPosologie) > 0 Then
                Return True
            End If
        Next
        Return False
    End Function

    Friend Function CalculerResultat() As Boolean
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        ' The current save flag goes with the result computation.
        Return CDCACalculer.CalculerResultat(_cdcSauvegarde)
    End Function

    Private Function Calculer() As Boolean
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())

        Try

            ' One SimplexCDC is built from the current MP list, the CDC, the posology and the
            ' incorporation factor, and both steps below reuse it.
            Dim simplexCDC = New SimplexCDC(ListeMP, CDCACalculer, PosologieAjuste, _ajustementMiniIncorporation)

            ' The result of this first step is not used for the outcome. Only the second step
            ' decides the return value.
            Call EffectueCalculMS(simplexCDC)

            Return EffectueCalculMSMiniProduit(simplexCDC)

        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodInfo.GetCurrentMethod)
            Return False
        End Try

    End Function

    Private Function EffectueCalculMS(simplexCDC As SimplexCDC) As Boolean
        Try
            Dim listeMP = simplexCDC.LancerCalculMS

            ' A cloned snapshot is stored, so the later runs that overwrite ListeMP and zero
            ' coefficients leave this list unchanged.
            CDCACalculer.ListeMPSansMini = CloneListe(listeMP.ToList)
            If IsNothing(CDCACalculer.ListeMPSansMini) Then Return False

            Return True

        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodInfo.GetCurrentMethod)
            Return False

        End Try

    End Function

    Private Function EffectueCalculMSWithMini(simplexCDC As SimplexCDC) As Boolean

        Try
            ' Premiere etape calcul calcul MS
            Dim listeMP As List(Of Produit)
            Try
                ' Unlike EffectueCalculMSMiniProduit, a solver error here is only logged, and the
                ' check below then tests whatever ListeMP holds.
                listeMP = simplexCDC.LancerCalculMSMini()
                CDCACalculer.ListeMP = listeMP.ToList
                ArronriProduitsMiniIncorporation()
                If (ListeProduitsAExclure.Count > 0) Then
                    listeMP = simplexCDC.LancerCalculMSMini(ListeProduitsAExclure)
                    CDCACalculer.ListeMP = listeMP.ToList
                End If
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, MethodInfo.GetCurrentMethod)

            End Try

            If IsNothing(CDCACalculer.ListeMP) Then Return False
            Return CalculerResultat()

        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodInfo.GetCurrentMethod)
            Return False

        End Try

    End Function

    Private Function EffectueCalculMSMiniProduit(simplexCDC As SimplexCDC) As Boolean

        Try
            ' Premiere etape calcul calcul MS
            Dim listeMP As List(Of Produit)
            Try
                ' Two passes: solve, zero the products that came out negligible despite a minimum
                ' incorporation, then solve again without them if there are any.
                listeMP = simplexCDC.LancerCalculMSMiniProduit()
                CDCACalculer.ListeMP = listeMP.ToList
                ArronriProduitsMiniIncorporation()
                If (ListeProduitsAExclure.Count > 0) Then
                    listeMP = simplexCDC.LancerCalculMSMiniProduit(ListeProduitsAExclure)
                    CDCACalculer.ListeMP = listeMP.ToList
                End If
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, MethodInfo.GetCurrentMethod)
                Return False

            End Try

            If IsNothing(CDCACalculer.ListeMP) Then Return False
            Return CalculerResultat()

        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodInfo.GetCurrentMethod)
            Return False

        End Try

    End Function

    Friend Sub ArronriProduitsMiniIncorporation()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try
            ' The exclusion list is rebuilt on every call, so only products found in the current
            ' result are excluded.
            ListeProduitsAExclure = New List(Of Integer)
            '
            ' On met à 0 les produits ajustés à la seconde etapes en fonction d'un mini argumenté
            '
            For Each produit In CDCACalculer.ListeMP
                If produit.CoeffMB > 0 AndAlso Not IsNothing(produit.Mini_incorporation) Then
                    ' For example, CoeffMB 0.0000004 with Mini_incorporation 2 is set to 0 and its
                    ' code is excluded. A CoeffMB of 0 or a missing minimum is left alone.
                    If produit.Mini_incorporation > 0 AndAlso produit.CoeffMB < 0.000001 Then
                        produit.CoeffMB = 0
                        ListeProduitsAExclure.Add(produit.CodeProduit)
                    End If
                End If
            Next
        Catch ex As Exception
            ' Errors are logged and not rethrown, so the caller continues with any list filled so
            ' far.
            GestionApplication.EcritLog(ex.Message)
            GestionApplication.EnvoieLog()
        End Try

    End Sub

    ''' <summary>
    ''' Single-pass variant: one full solver run, its list stored on the CDC, then the result
    ''' computed.
    ''' </summary>
    Private Function EffectueCalculSimplex(simplexCDC As SimplexCDC) As Boolean
        Try
            Dim listeMP = simplexCDC.LancerCalcul
            CDCACalculer.ListeMP = listeMP.ToList
            If IsNothing(CDCACalculer.ListeMP) Then Return False
            Dim r = CalculerResultat()
            Return r

        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodInfo.GetCurrentMethod)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Same as EffectueCalculSimplex but uses the solver run without maxima.
    ''' </summary>
    Private Function EffectueCalculSimplexSansMax(simplexCDC As SimplexCDC) As Boolean
        Try
            Dim listeMP = simplexCDC.LancerCalculWithoutMax
            CDCACalculer.ListeMP = listeMP.ToList
            If IsNothing(CDCACalculer.ListeMP) Then Return False
            Return CalculerResultat()

        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodInfo.GetCurrentMethod)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Forwards any element change of the computed CDC as a posology change for listeners of this
    ''' model.
    ''' </summary>
    Private Sub PosologieElementChanged() Handles _cdcACalculer.ElementChanged
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        RaiseEvent PosologieChanged()

    End Sub
#End Region

#End Region

End Class
