' Picks the ration model that matches the current production, race or phase codes, and checks a
' ration for coherence and nutritional balance. ChangerProduction maps the production code to a
' ration subclass and passes the code to the criteria and correction view models. ChangerRace and
' ChangerPhase can replace that choice for a few race or phase codes. VerifierEtape4 counts the
' feed items and calls VerifieCoherenceRation, which checks quantities and fills in the missing
' percentage of unquantified products. It then runs the complementation step and raises balance
' warnings. When ChargementCalcul is True, user messages are skipped throughout, and
' VerifierEtape4 sets that flag back to False when the coherence check fails.
Partial Public Class Ration

    Inherits Calcul
    Implements IDisposable

#Region "Methodes"
    Friend Sub ChangerProduction()

        Logger.EcritFunctionName(System.reflection.MethodBase.GetCurrentMethod())

        ' With no production selected, both RationProduction and the view models' codes keep their
        ' previous values.
        If IsNothing(ProductionX) Then
            Return
        End If

        ' Each listed production code creates its own ration subclass. Any other code throws
        ' NotImplementedException, so a new production code needs its own case here before it can
        ' be selected.
        Select Case ProductionX.Code_production
            Case 54
                RationProduction = New RationAE
            Case 2
                RationProduction = New RationVLDL
            Case 3
                RationProduction = New RationVLML
            Case 4
                RationProduction = New RationVLFL
            Case 51
                RationProduction = New RationVLRobot
            Case 1
                RationProduction = New RationVLTarieDebut
            Case 40
                RationProduction = New RationBAGest
            Case 41
                RationProduction = New RationBALact
            Case 28
                RationProduction = New RationBEBoeuf
            Case 26
                RationProduction = New RationBEBR
            Case 24
                RationProduction = New RationBEGB
            Case 52
                RationProduction = New RationBEGP
            Case 20
                RationProduction = New RationBEJB
            Case 22
                RationProduction = New RationBEVR
            Case 10
                RationProduction = New RationBL1Mois
            Case 11
                RationProduction = New RationBL2Mois
            Case 12
                RationProduction = New RationBL3Mois
            Case 56
                RationProduction = New RationBLFL
            Case 9
                RationProduction = New RationBLpreparationMB
            Case 6
                RationProduction = New RationCLDL
            Case 8
                RationProduction = New RationCLFL
            Case 53
                RationProduction = New RationCLLL
            Case 7
                RationProduction = New RationCLML
            Case 5
                RationProduction = New RationCLTarie
            Case 13
                RationProduction = New RationGELait
            Case 30
                RationProduction = New RationVAGest
            Case 31
                RationProduction = New RationVALact
            Case 55
                RationProduction = New RationChevrettes
            Case Else
                Throw New NotImplementedException
        End Select

        ' Both view models receive the same production code, so criteria and corrections are
        ' computed for the same production as the ration just chosen.
        CriteresViewModel.Code_production = Code_production
        CorrectionViewModel.Code_production = Code_production

        ' The calculation option is set only when ChargementCalcul is False, so a value already
        ' held is kept while that flag is True. The option is 1 when IdealSystemDisponible is True
        ' and 0 otherwise, and the correction view model gets the same value.
        If Not ChargementCalcul Then
            If CorrectionViewModel.IdealSystemDisponible Then
                Code_option_calcul = 1
            Else
                Code_option_calcul = 0
            End If
            CorrectionViewModel.Code_option_calcul = Code_option_calcul
        End If



    End Sub


    Public Sub ChangerRace()

        Logger.EcritFunctionName(System.reflection.MethodBase.GetCurrentMethod())

        ' Without a race, the ration chosen by ChangerProduction is left in place.
        If IsNothing(RaceX) Then
            Return
        End If

        ' Only race codes 11 and 12 replace the ration. Any other race code keeps the current
        ' RationProduction, so this call is meant to follow ChangerProduction.
        Select Case RaceX.Code_race
            Case 11
                RationProduction = New RationGELait
            Case 12
                RationProduction = New RationGEViande
        End Select

    End Sub

    Public Sub ChangerPhase()

        Logger.EcritFunctionName(System.reflection.MethodBase.GetCurrentMethod())

        If IsNothing(PhaseX) Then
            Return
        End If

        ' Only phase codes 1 and 2 replace the ration. Phase 1 gives the same class that
        ' production code 1 selects, and phase 2 swaps it for the calving-phase variant.
        Select Case PhaseX.Code_phase
            Case 1
                RationProduction = New RationVLTarieDebut
            Case 2
                RationProduction = New RationVLTarieVelage
        End Select

    End Sub

    ''' <summary>
    ''' Returns False only when VerifieCoherenceRation rejects the ration. Every other path returns
    ''' True, including exceptions caught by the outer Try, which are logged and skip the remaining
    ''' checks. The silence flag suppresses most warnings, but not the empty-ration warning.
    ''' </summary>
    Public Function VerifierEtape4(Optional ByVal silence As Boolean = False) As Boolean

        Logger.EcritFunctionName(System.reflection.MethodBase.GetCurrentMethod())

        Try

            ' Counts the products whose category has type code 1. Missing ProduitX and CategorieX
            ' objects are looked up by code and stored on the objects for later calls. A product
            ' or category that is not found is simply not counted.
            Dim nombre_aliments As Integer = 0
            For Each prodcalcul As ProduitCalcul In EtapeEnCours.Donnees.ListeProduitCumulee

                Dim produit As Integer = prodcalcul.Code_produit
                If IsNothing(prodcalcul.ProduitX) Then
                    prodcalcul.ProduitX = ProduitViewModel.GetElementByCode(produit, -1, -1)
                End If

                If Not IsNothing(prodcalcul.ProduitX) Then
                    Dim categorie As Integer = prodcalcul.ProduitX.Code_categorie
                    If IsNothing(prodcalcul.ProduitX.CategorieX) Then

                        prodcalcul.ProduitX.CategorieX = CategorieViewModel.GetElementByCode(categorie)
                    End If

                    If Not IsNothing(prodcalcul.ProduitX.CategorieX) Then
                        Dim type_categorie As Integer? = prodcalcul.ProduitX.CategorieX.Code_type_categorie

                        ' type_categorie is nullable, so a category without a type code compares
                        ' as Nothing, which If treats as False, and the product is not counted.
                        If type_categorie = 1 Then
                            nombre_aliments += 1
                        End If
                    End If
                End If
            Next

            ' An empty count only raises a warning; verification still continues.
            If nombre_aliments = 0 Then
                If Not ChargementCalcul Then
                    GestionMessages.AfficheAvertissementRationVide()
                End If
            End If

            Dim calcul_complementations As Boolean
            ' Any exception from the coherence check or the complementation step is logged and
            ' counts as a failed complementation, so SetEtapePrecedent is skipped further down.
            Try
                If Not VerifieCoherenceRation() Then
                    If Not ChargementCalcul AndAlso Not silence Then
                        FunctionsApplication.MsgBox(TraitementChaines.Traduire("Impossible de continuer avec ces éléments !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                    End If

                    ' The flag is cleared before returning False, so the next call shows its
                    ' messages again.
                    ChargementCalcul = False
                    Return False
                End If

                calcul_complementations = CalculeComplementationEtape4()
            Catch ex As Exception
                EcritLog(ex.Message)
                EnvoieLog(True, False)

                calcul_complementations = False
            End Try

            ' The phosphorus and calcium checks run only when ChargementCalcul is False.
            If Not ChargementCalcul Then
                Dim pbes_est_pas_atteint As Boolean = False
                Dim pcas_est_pas_atteint As Boolean = False
                Dim ration_mineral As Boolean = False

                ' A product in ListeProduitCalcul with category 8 marks the ration as containing a
                ' mineral. Note that this is not the cumulative list used above. An exception,
                ' such as a product without ProduitX, is logged, and the flag keeps whatever value
                ' it had reached.
                Try
                    For Each produit_calcul In EtapeEnCours.Donnees.ListeProduitCalcul
                        If produit_calcul.ProduitX.Code_categorie = 8 Then
                            ration_mineral = True
                            Exit For
                        End If
                    Next
                Catch ex As Exception
                    EcritLog(ex.Message)
                    EnvoieLog(True, False)
                End Try

                ' Values are compared after rounding to whole numbers. For example, a supply of
                ' 4.6 rounds to 5 and a need of 5.4 rounds to 5, so no check is made.
                If Math.Round(EtapeEnCours.Donnees.Apports.P, 0) < Math.Round(EtapeEnCours.Donnees.Besoins.P, 0) Then
                    Try
                        ' The graph colour decides whether the shortfall matters, and only the two
                        ' under-feeding colours count. Errors from the colour lookup are swallowed
                        ' without logging.
                        Select Case CouleursGraphe.RenvoieCouleur(EtapeEnCours.Donnees, GraphType.P, Code_production.Value, CorrectionViewModel.CorrectionsCalcul, Me)
                            Case Declarations.COULEUR_RATION_CORRIGEE_FORTEMEMT_SOUS_ALIMENTATION, Declarations.COULEUR_RATION_CORRIGEE_SOUS_ALIMENTATION

                                pbes_est_pas_atteint = True
                        End Select
                    Catch
                    End Try
                End If

                If Math.Round(EtapeEnCours.Donnees.Apports.Ca, 0) < Math.Round(EtapeEnCours.Donnees.Besoins.Ca, 0) Then
                    Try
                        Select Case CouleursGraphe.RenvoieCouleur(EtapeEnCours.Donnees, GraphType.Ca, Code_production.Value, CorrectionViewModel.CorrectionsCalcul, Me)
                            Case Declarations.COULEUR_RATION_CORRIGEE_FORTEMEMT_SOUS_ALIMENTATION, Declarations.COULEUR_RATION_CORRIGEE_SOUS_ALIMENTATION

                                ' The phosphorus-calcium warning appears only when both elements
                                ' are flagged. Its wording depends on whether a mineral product
                                ' was found.
                                If pbes_est_pas_atteint AndAlso Not silence Then
                                    If ration_mineral Then
                                        GestionMessages.AfficheAvertissementPCaAvecMineral()
                                    Else
                                        GestionMessages.AfficheAvertissementPCaSansMineral()
                                    End If
                                End If
                        End Select
                    Catch
                    End Try
                End If

            End If

            ' Allows a 2% margin over the need. For example, with a need of 20, the warning fires
            ' only when the supply is above 20.4.
            If EtapeEnCours.Donnees.Apports.MSTI > EtapeEnCours.Donnees.Besoins.MSTI * 1.02 Then
                If Not ChargementCalcul AndAlso Not silence Then
                    GestionMessages.AfficheAvertissementMSTI()
                End If
            End If

            ' Production codes 2, 3, 4 and 51 get the GpH and nutrient-81 checks. Codes 20 and 52
            ' get none, and code 31 gets the UFL and MAT band check.
            Select Case Code_production
                Case 2, 3, 4, 51
                    If EtapeEnCours.Donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.GpH < 6.35 Then
                        If Not ChargementCalcul AndAlso Not silence Then
                            GestionMessages.AfficheAvertissementGpH()
                        End If
                    End If

                    If CorrectionViewModel.CorrectionsCalcul.SystemeProteique = SystemeProteique.PMS Then
                        ' When nutrient 81 is absent, SingleOrDefault yields 0, which is below 100
                        ' and triggers the warning. More than one nutrient 81 would throw, which
                        ' is caught by the outer Try.
                        Dim mullen As Single = EtapeEnCours.Donnees.ListeNutrimentsEtapeEnCours.Where(Function(nutr As NutrimentCalcul) nutr.Code_nutriment = 81).Select(Function(nutr As NutrimentCalcul) nutr.Valeur).SingleOrDefault()
                        If Val(mullen) < 100 Then
                            If Not ChargementCalcul AndAlso Not silence Then
                                GestionMessages.AfficheAvertissementMPRc()
                            End If
                        End If
                    End If
                Case 20, 52
                    'Rien a ajouter
                Case 31
                    ' Warns when UFL or MAT falls outside plus or minus 8% of its need. For
                    ' example, with a UFL need of 10, a supply below 9.2 or above 10.8 warns. Or
                    ' evaluates all four comparisons.
                    If EtapeEnCours.Donnees.Apports.UFL < 0.92 * EtapeEnCours.Donnees.Besoins.UFL Or
                       EtapeEnCours.Donnees.Apports.UFL > 1.08 * EtapeEnCours.Donnees.Besoins.UFL Or
                       EtapeEnCours.Donnees.Apports.SystemeProteique.MAT < 0.92 * EtapeEnCours.Donnees.Besoins.SystemeProteique.MAT Or
                       EtapeEnCours.Donnees.Apports.SystemeProteique.MAT > 1.08 * EtapeEnCours.Donnees.Besoins.SystemeProteique.MAT Then
                        If Not ChargementCalcul AndAlso Not silence Then
                            GestionMessages.AfficheAvertissementUFL()
                        End If
                    End If
            End Select
            ' Nutrients 128 and 126 are compared with maximums computed from equations. Those
            ' equations come from the production indicators fetched with code pairs 20/21 and
            ' 23/24.
            Dim E_NC As NutrimentCalcul = EtapeEnCours.Donnees.ListeNutrimentsEtapeEnCours.Where(Function(nutr As NutrimentCalcul) nutr.Code_nutriment = 128).Select(Function(nutr As NutrimentCalcul) nutr).SingleOrDefault
            Dim TOX_NC As NutrimentCalcul = EtapeEnCours.Donnees.ListeNutrimentsEtapeEnCours.Where(Function(nutr As NutrimentCalcul) nutr.Code_nutriment = 126).Select(Function(nutr As NutrimentCalcul) nutr).SingleOrDefault
            If Not IsNothing(E_NC) Or Not IsNothing(TOX_NC) Then
                Dim E_IP As IndicateurProduction = IndicateurProductionRepository.GetElement(Code_production, Code_race, 20, Code_phase, 21)
                Dim TOX_IP As IndicateurProduction = IndicateurProductionRepository.GetElement(Code_production, Code_race, 23, Code_phase, 24)

                If Not IsNothing(TOX_IP) Or Not IsNothing(E_IP) Then
                    ' The equation variables must be filled from the current corrections and
                    ' criteria before any equation is evaluated.
                    EtapeEnCours.Donnees.RemplirVariableEquationIndicateurs(Me.CorrectionViewModel.CorrectionsCalcul, Me.CriteresViewModel.criteresProduction)
                    Dim tox_max As Single = 0
                    Dim e_max As Single = 0

                    Dim tox_str As String = ""
                    Dim e_str As String = ""

                    If Not IsNothing(TOX_IP) Then
                        tox_str = TOX_IP.Max3

                    End If
                    If Not IsNothing(E_IP) Then
                        e_str = E_IP.Max3

                    End If

                    ' ERREUR_EVAL is reset before each evaluation. Each result is assigned by
                    ' matching the equation string against the two sources, and the first matching
                    ' case wins.
                    For Each eq As String In {tox_str, e_str}

                        ERREUR_EVAL = False
                        Dim v As Single = VariableEquationViewModel.EvalueEquation(eq, EtapeEnCours.Donnees.VariableEquationViewModel.ListeVariablesIndicateurs)

                        Select Case eq
                            Case tox_str
                                tox_max = v
                            Case e_str
                                e_max = v
                        End Select
                    Next

                    ' The warning is raised if either nutrient exceeds its maximum. A missing
                    ' nutrient is ignored, and a maximum whose indicator is missing stays 0.
                    Dim test2 As Boolean = False
                    If Not IsNothing(E_NC) Then
                        If E_NC.Valeur > e_max Then
                            test2 = True
                        End If
                    End If
                    If Not IsNothing(TOX_NC) Then
                        If TOX_NC.Valeur > tox_max Then
                            test2 = True
                        End If
                    End If

                    If test2 Then
                        If Not ChargementCalcul AndAlso Not silence Then
                            GestionMessages.AfficheAvertissementMGR()
                        End If

                    End If

                End If

            End If

            ' The previous step is set only when the complementation step succeeded.
            If calcul_complementations Then
                SetEtapePrecedent()
            End If

            If Not ChargementCalcul AndAlso Not silence Then

                ' The view is refreshed with this ration, and it decides whether the gap between
                ' target and predicted performance is large enough to report.
                Dim view As New ProductionPermiseView
                view.Rafraichit(Me, False)

                If view.VerifierAffichageMessage() Then
                    FunctionsApplication.MsgBox(TraitementChaines.Traduire("La différence entre la performance objectif et la performance prédite est trop importante, corrigez votre objectif pour affiner la prédiction.", False, False, ""), MsgBoxStyle.OkOnly, Nothing)

                End If
            End If

        Catch ex As Exception

            EcritLog(ex.Message)
            EnvoieLog(True, False)

        End Try

        Return True

    End Function

    ''' <summary>
    ''' Totals the dry matter and raw quantities over the cumulative product list. The totals are
    ''' written only into the first BilanRation entry, and nothing is written when the list is
    ''' missing or empty.
    ''' </summary>
    Public Sub RemplitBilanContenuRation()

        Logger.EcritFunctionName(System.reflection.MethodBase.GetCurrentMethod())

        Dim msk As Single = 0
        Dim mbk As Single = 0

        For Each prodcalc As ProduitCalcul In EtapeEnCours.Donnees.ListeProduitCumulee
            msk += Val(prodcalc.Quantite_MS)
            mbk += Val(prodcalc.Quantite_MB)
        Next

        If Not IsNothing(BilanRation) AndAlso BilanRation.Count > 0 Then
            BilanRation.ElementAt(0).QuantiteMS = msk
            BilanRation.ElementAt(0).QuantiteMB = mbk
        End If

    End Sub

    ''' <summary>
    ''' Returns False when there is no current step, data or cumulative list. Then, in order, it
    ''' requires raw quantities, limits unquantified products to two, and completes their
    ''' percentages. Each rejection shows a message unless ChargementCalcul is True.
    ''' </summary>
    Public Function VerifieCoherenceRation() As Boolean

        Logger.EcritFunctionName(System.reflection.MethodBase.GetCurrentMethod())

        Dim i As Integer = 0

        Dim code_produit1 As Integer = 0
        Dim pourcent1 As Single = 0

        Dim code_produit2 As Integer = 0
        Dim pourcent2 As Single = 0

        Dim code_groupe_produit1 As Integer = 0
        Dim code_groupe_produit2 As Integer = 0

        If IsNothing(EtapeEnCours) Then
            Return False
        End If

        If IsNothing(EtapeEnCours.Donnees) Then
            Return False
        End If

        If IsNothing(EtapeEnCours.Donnees.ListeProduitCumulee) Then
            Return False
        End If

        'Vérifie si les quantités sont renseignées et si 2 qtés ne sont pas renseignées (en ms) alors on vérifie que 2 pourcentages
        'ne sont pas renseignés
        For Each prodcalc As ProduitCalcul In EtapeEnCours.Donnees.ListeProduitCumulee
            Dim produit As Integer = prodcalc.Code_produit
            If IsNothing(prodcalc.ProduitX) Then
                prodcalc.ProduitX = ProduitViewModel.GetElementByCode(produit, -1, -1)
            End If

            ' A product that is not an MSFI type must have a raw quantity, and the first one
            ' missing it stops the check. Products that cannot be found are not checked.
            If Not IsNothing(prodcalc.ProduitX) Then
                If prodcalc.ProduitX.EstUnTypeMSFI = False And IsNothing(prodcalc.Quantite_MB) Then
                    If Not ChargementCalcul Then
                        FunctionsApplication.MsgBox(prodcalc.ProduitX.Nom & " : " & TraitementChaines.Traduire("La quantité doit être renseignée !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                    End If
                    Return False
                End If
            End If
        Next

        ' Remembers the code, percentage and group of the products that have no dry-matter
        ' quantity. A third or later one overwrites the second slot, but any count above 2 is
        ' rejected anyway.
        For Each prodcalc As ProduitCalcul In EtapeEnCours.Donnees.ListeProduitCumulee
            If IsNothing(prodcalc.Quantite_MS) Then
                If code_produit1 = 0 Then
                    code_produit1 = Val(prodcalc.Code_produit)
                    pourcent1 = Val(prodcalc.Pourcentage)
                    code_groupe_produit1 = Val(prodcalc.Code_groupe_produit)
                Else
                    code_produit2 = Val(prodcalc.Code_produit)
                    pourcent2 = Val(prodcalc.Pourcentage)
                    code_groupe_produit2 = Val(prodcalc.Code_groupe_produit)
                End If
                i += 1
            End If
        Next

        If i > 2 Then
            If Not ChargementCalcul Then
                FunctionsApplication.MsgBox(TraitementChaines.Traduire("2 constituants au plus peuvent ne pas être renseignés !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            End If
            Return False
        ElseIf i = 2 Then
            ' With exactly two such products, at least one percentage must be given. If both are
            ' given, they must add up to 100.
            If pourcent1 = 0 And pourcent2 = 0 Then
                If Not ChargementCalcul Then
                    FunctionsApplication.MsgBox(TraitementChaines.Traduire("Vous devez indiquer les pourcentages des deux produits non renseignés !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                End If
                Return False
            ElseIf pourcent1 <> 0 And pourcent2 <> 0 Then
                If (pourcent1 + pourcent2 <> 100) Then
                    If Not ChargementCalcul Then
                        FunctionsApplication.MsgBox(TraitementChaines.Traduire("Le pourcentage des deux produits non renseignés ne fait pas 100 !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                    End If
                    Return False
                End If
            End If
            ' The missing percentage is set to the complement of the other one. For example,
            ' percentages of 30 and 0 become 30 and 70. The new value is also written to the
            ' product found by its product and group codes.
            If pourcent1 = 0 Then
                pourcent1 = 100 - pourcent2

                Dim prodCalcul = EtapeEnCours.Donnees.ListeProduitCumulee.
                                      Where(Function(prod)
                                                Return prod.Code_produit = code_produit1 And prod.Code_groupe_produit = code_groupe_produit1
                                            End Function).
                                            Select(Function(prod) prod).
                                            SingleOrDefault

                ' The new value is stored on the list item itself, so later calculations see the
                ' completed percentage.
                prodCalcul.Pourcentage = 100 - pourcent2

            Else
                ' This branch also runs when both percentages were given and add up to 100. In
                ' that case it rewrites pourcent2 with the value it already had.
                pourcent2 = 100 - pourcent1

                Dim prodCalcul = EtapeEnCours.Donnees.ListeProduitCumulee.
                                      Where(Function(prod)
                                                Return prod.Code_produit = code_produit2 And prod.Code_groupe_produit = code_groupe_produit2
                                            End Function).
                                            Select(Function(prod) prod).
                                            SingleOrDefault

                prodCalcul.Pourcentage = 100 - pourcent1

            End If


            ' Catches a complement of 0. For example, 100 and 0 gives pourcent2 = 0 and is
            ' rejected, even though the product's percentage has already been written.
            If pourcent1 = 0 Or pourcent2 = 0 Then
                If Not ChargementCalcul Then
                    FunctionsApplication.MsgBox(TraitementChaines.Traduire("Vous ne pouvez choisir un des deux pourcentages égal à 0 !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                End If

                Return False
            End If
        End If

        ' A count of 0 or 1 passes without any percentage check.
        Return True

    End Function
#End Region

End Class
