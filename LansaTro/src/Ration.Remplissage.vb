' Prepares a Ration for saving and loads its selection data. RemplitQuantitesPourSauvegarde
' re-selects the current step from ListeEtapesCalcul and calls RecalculeTout. It then rebuilds the
' product quantity, nutrient, indicator, economic indicator and supply/requirement lists, in that
' order. The recap step is 4.5 when COURT_CIRCUIT or RationBiPhase is set and 6 otherwise, and
' both the nutrient fill and the supply/requirement fill pick it this way. The criteria loaders
' keep their lists in CriteresViewModel and reload only when a list is missing or empty, or when a
' reload is forced.
Imports LansaTro.CalculRationProduits


Partial Public Class Ration
    Inherits Calcul
    Implements IDisposable
#Region "Declarations"
    'Determine si on est en mode chargement d'un histo ou d'un nouveau calcul
    'permet de savoir si on est sur la RA
#End Region
#Region "Properties"
#End Region
#Region "Méthodes sauvegarde"
#Region "Sauvegarde quantités"
    ''' <summary>
    ''' Remplit les calcul quantité en utilisant la liste des produits
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RemplitQuantitesPourSauvegarde()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' EtapeEnCours must already be set. Only its number is kept, so that the current step can
        ' be replaced by the instance with the same number from ListeEtapesCalcul.
        Dim numeroEtapeEnCours As Single = EtapeEnCours.Numero
        'on met cette propriété à true pour ne pas qu'un quelquonque mise à jour soit effectuée lancée par un bouton
        SauvegardeEnCours = True
        ' SingleOrDefault leaves EtapeEnCours as Nothing when no step has that number, and throws
        ' if two steps share it. The flag is lowered right after, so only this reassignment runs
        ' with it raised.
        EtapeEnCours = (From etape In ListeEtapesCalcul
                                                   Where etape.Numero = numeroEtapeEnCours
                                                   Select etape).SingleOrDefault
        SauvegardeEnCours = False

        ' Recalculation runs before any list is filled, so every list below is built from the same
        ' freshly computed step data.
        RecalculeTout()

        RemplitListeQuantiteCalcul()
        RemplitListeNutrimentsCalcul()
        RemplitListeIndicateursCalcul()
        IndicateurEconomiqueViewModel.RemplitListeIndicateursEconomiquesCalcul(ListeEtapesCalcul, RationBiPhase, EcranRationAlternative)
        RemplitListeApportBesoin()

    End Sub

    ''' <summary>
    ''' Rebuilds ListeQuantiteCalcul with one record per product code, summing that product's
    ''' quantities over the steps it appears in.
    ''' </summary>
    Sub RemplitListeQuantiteCalcul()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ListeQuantiteCalcul = New List(Of QuantiteCalcul)
        Dim listeCodeProduitEtape As New List(Of Integer)
        Dim quantiteCourante As QuantiteCalcul
        For Each etape In ListeEtapesCalcul
            ' Only steps 4.5, 5.5 and 6 contribute quantities; products of all other steps are
            ' ignored.
            If etape.Numero = 4.5 OrElse etape.Numero = 5.5 OrElse etape.Numero = 6 Then
                For Each produit In etape.Donnees.ListeProduitCalcul
                    ' Val turns the stored quantities into numbers, and a value it cannot read
                    ' counts as 0. A product is kept when either Quantite_MS or Quantite_MB is
                    ' positive.
                    If Val(produit.Quantite_MS) > 0 OrElse Val(produit.Quantite_MB) > 0 Then
                        If Not listeCodeProduitEtape.Contains(produit.Code_produit) Then
                            ' The first time a product code is seen, the record takes its codes,
                            ' ingestibility and order number from this step's product. Later
                            ' occurrences only add quantities, so those fields always come from
                            ' the first step listed.
                            Dim quantiteCalc As QuantiteCalcul = New QuantiteCalcul With {.Code_calcul = Code_calcul,
                                                                                           .Code_produit = produit.Code_produit,
                                                                                          .Code_user = CODE_TECHNICIEN_BASE,
                                                                                          .Code_region_user = CODE_REGION_BASE,
                                                                                          .ProduitX = produit.ProduitX,
                                                                                          .Quantite_MS = Val(produit.Quantite_MS),
                                                                                          .Quantite_MB = Val(produit.Quantite_MB),
                                                                                          .Code_ingestibilite = produit.ProduitCalculInfoX.Code_ingestibilite,
                                                                                          .Ingestibilite = produit.ProduitCalculInfoX.Ingestibilite,
                                                                                          .No_ordre = produit.Numero_ordre
                                                                                           }

                            quantiteCourante = quantiteCalc
                            ListeQuantiteCalcul.Add(quantiteCourante)
                            listeCodeProduitEtape.Add(quantiteCourante.Code_produit)
                        Else
                            'on ajoute la quantité de ce produit à quantiteCalc
                            quantiteCourante = (From prod In ListeQuantiteCalcul
                                    Where prod.Code_produit = produit.Code_produit
                                Select prod).SingleOrDefault()
                            ' Example: a product with Quantite_MS 3 in step 4.5 and 2 in step 6
                            ' ends up as one record with Quantite_MS 5. The lookup finds the
                            ' record because its code was added to both lists together.
                            quantiteCourante.Quantite_MS = quantiteCourante.Quantite_MS + Val(produit.Quantite_MS)
                            quantiteCourante.Quantite_MB = quantiteCourante.Quantite_MB + Val(produit.Quantite_MB)
                        End If
                    End If
                Next
            End If
        Next
    End Sub

#End Region
#Region "SauvegardeNutriment"
    ''' <summary>
    ''' Rebuilds ListeNutrimentsCalcul from the nutrients of the recap step only.
    ''' </summary>
    Sub RemplitListeNutrimentsCalcul()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'prend l'étape correspondant au récapitulatif
        Dim etapeNutriment As EtapeCalcul
        Dim nutrimentCopie As NutrimentCalcul
        ' Or evaluates both flags. Either one being set makes step 4.5 the recap; otherwise step 6
        ' is used. The chosen step must exist in ListeEtapesCalcul, since its Donnees is read
        ' without a check.
        If COURT_CIRCUIT Or RationBiPhase Then
            etapeNutriment = (From etape In ListeEtapesCalcul
                             Where etape.Numero = 4.5
                            Select etape).SingleOrDefault()
        Else
            etapeNutriment = (From etape In ListeEtapesCalcul
                             Where etape.Numero = 6
                            Select etape).SingleOrDefault()
        End If
        ' The list is recreated on each call, so nutrients from an earlier save are not carried
        ' over.
        ListeNutrimentsCalcul = New List(Of NutrimentCalcul)
        For Each nutrimentOfEtape In etapeNutriment.Donnees.ListeNutrimentsEtapeEnCours
            ' Each nutrient is copied into a new NutrimentCalcul, so the saved list holds its own
            ' objects rather than the step's instances.
            nutrimentCopie = New NutrimentCalcul
            nutrimentCopie.CopyFrom(nutrimentOfEtape)
            ListeNutrimentsCalcul.Add(nutrimentCopie)
        Next
    End Sub
#End Region
#End Region
#Region "Méthodes selection ration"
    'quand sur ecran correction ration
    Friend Sub InitialiserCorrections()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' ChargerListeCorrections takes no arguments, so the option and production codes are set
        ' on the view model before it runs. Reading Code_production.Value requires Code_production
        ' to hold a value.
        CorrectionViewModel.Code_option_calcul = Code_option_calcul
        CorrectionViewModel.Code_production = Code_production.Value
        CorrectionViewModel.ChargerListeCorrections()
    End Sub
    ''' <summary>
    ''' Charge la liste des criteres. Focntionne en se connectant à la bdd pour récupéere les valeurs par défaut
    ''' MAJ des criteres pour pouvoir avoir les critères actualisés dans la ration après les calculs.
    ''' charger detemrine si on charge nécessairement
    ''' </summary>
    ''' <param name="charger"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function ChargerCriteres(Optional ByVal charger As Boolean = False) As List(Of CalculCritere)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' OrElse keeps the Count test from running on a missing list. Passing charger = True
        ' forces a reload even when the list is filled; otherwise the list already held is
        ' returned unchanged.
        If ((IsNothing(CriteresViewModel.ListeCalculCritere) OrElse CriteresViewModel.ListeCalculCritere.Count = 0) Or charger) Then _
                                 CriteresViewModel.ChargerCriteres(ChargementCalcul, PeriodeEngraissementViewModel, CritereTypeRationChoisi, RationBiPhase)
        Return CriteresViewModel.ListeCalculCritere
    End Function
    ''' <summary>
    ''' Uses the same reload rule as ChargerCriteres. It returns True only when the economic
    ''' criteria were reloaded and recomputed, and False when the existing list was kept.
    ''' </summary>
    Friend Function ChargerCriteresEconomiques(Optional ByVal charger As Boolean = False) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If ((IsNothing(CriteresViewModel.ListeCalculCritereEconomique) OrElse CriteresViewModel.ListeCalculCritereEconomique.Count = 0) Or charger) Then
            CriteresViewModel.ChargerCriteresEconomiques(ChargementCalcul, PeriodeEngraissementViewModel)
            ' The computation runs after loading, so it works on the freshly loaded economic
            ' criteria.
            CriteresViewModel.CalculCritereEconomique()
            Return True
        End If
        Return False

    End Function
    Friend Function ChargerCriteresElevage(Optional ByVal charger As Boolean = False) As List(Of CalculCritereElevage)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Uses the same reload rule. After a reload, CalculCritereElevage runs on the new list
        ' before that list is returned.
        If ((IsNothing(CriteresViewModel.ListeCalculCritereElevage) OrElse CriteresViewModel.ListeCalculCritereElevage.Count = 0) Or charger) Then
            CriteresViewModel.ChargerCriteresElevage(ChargementCalcul)
            CriteresViewModel.CalculCritereElevage()
        End If
        Return CriteresViewModel.ListeCalculCritereElevage
    End Function
    Sub ChargerPeriodesEngraissement(ByVal rationUnique As Boolean)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Errors while loading periods are logged and not rethrown, so callers carry on with
        ' whatever PeriodeEngraissementViewModel already holds. GMQ_bande goes through Val, so
        ' unreadable text is passed as 0.
        Try
            PeriodeEngraissementViewModel.ChargerListePeriodes(Me, rationUnique, ChargementCalcul, Val(GMQ_bande))
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

    End Sub
#End Region
#Region "Indicateurs de la ration"
    ''' <summary>
    ''' Récupère l'objet nutriment du récap en fonction du code de l'indicateur
    ''' </summary>
    ''' <param name="indicateur"></param>
    ''' <param name="donnees"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetValeurIndicateurByCodeNutriment(ByVal indicateur As IndicateurCalcul, ByVal donnees As DonneesCalcul) As Single?
        ' Maps an indicator code to a single nutrient code and returns that nutrient's Valeur from
        ' ListeNutrimentsEtapeEnCours. SingleOrDefault gives the default of Valeur when the
        ' nutrient is absent, and throws if the nutrient appears twice.
        Select Case indicateur.Code_indicateur

            Case 1
                Return (From nutr In donnees.ListeNutrimentsEtapeEnCours
                                        Where nutr.Code_nutriment = 23
                                        Select nutr.Valeur).SingleOrDefault()
            Case 2
                Return (From nutr In donnees.ListeNutrimentsEtapeEnCours
                                        Where nutr.Code_nutriment = 99
                                        Select nutr.Valeur).SingleOrDefault()
            Case 3
                Return (From nutr In donnees.ListeNutrimentsEtapeEnCours
                                                         Where nutr.Code_nutriment = 98
                                                         Select nutr.Valeur).SingleOrDefault()
            Case 4
                Return (From nutr In donnees.ListeNutrimentsEtapeEnCours
                                                            Where nutr.Code_nutriment = 6
                                                            Select nutr.Valeur).SingleOrDefault()
            Case 5
                Return (From nutr In donnees.ListeNutrimentsEtapeEnCours
                                                            Where nutr.Code_nutriment = 7
                                                            Select nutr.Valeur).SingleOrDefault()
            Case 6
                Return (From nutr In donnees.ListeNutrimentsEtapeEnCours
                           Where nutr.Code_nutriment = 81
                           Select nutr.Valeur).SingleOrDefault()
            Case 7
                Return (From nutr In donnees.ListeNutrimentsEtapeEnCours
                           Where nutr.Code_nutriment = 82
                           Select nutr.Valeur).SingleOrDefault()

            ' Indicators 20 and 21 read the same nutrient, as do indicators 23 and 24 below.
            Case 20, 21
                Return (From nutr In donnees.ListeNutrimentsEtapeEnCours
                           Where nutr.Code_nutriment = 126
                           Select nutr.Valeur).SingleOrDefault()
            Case 22
                Return (From nutr In donnees.ListeNutrimentsEtapeEnCours
                           Where nutr.Code_nutriment = 127
                           Select nutr.Valeur).SingleOrDefault()
            Case 23, 24
                Return (From nutr In donnees.ListeNutrimentsEtapeEnCours
                           Where nutr.Code_nutriment = 128
                           Select nutr.Valeur).SingleOrDefault()
            Case 25
                Return (From nutr In donnees.ListeNutrimentsEtapeEnCours
                           Where nutr.Code_nutriment = 129
                           Select nutr.Valeur).SingleOrDefault()

            ' Any indicator code not listed gives Nothing instead of a value.
            Case Else
                Return Nothing
        End Select
    End Function
#Region "Méthodes conversion et remplissage des criteres/besoins/apports"
#Region "Web service"
    ''' <summary>
    ''' Remplit la liste des apport/besoins pour toutes les étapes pour le web service
    ''' </summary>
    ''' <remarks></remarks>
    Sub RemplitListeApportBesoin()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim etapeRecap As EtapeCalcul
        ' The recap step is chosen by the same rule as in RemplitListeNutrimentsCalcul, so saved
        ' nutrients and saved supplies/requirements come from the same step.
        If COURT_CIRCUIT Or RationBiPhase Then
            etapeRecap = (From etape In ListeEtapesCalcul
                            Where etape.Numero = 4.5
                       Select etape).SingleOrDefault
        Else
            etapeRecap = (From etape In ListeEtapesCalcul
                            Where etape.Numero = 6
                       Select etape).SingleOrDefault
        End If

        ' RemplitApportsBesoinsEtape only appends to this list, so without this reset records from
        ' an earlier save would remain.
        ListeApportBesoinASauvegarder = New List(Of CalculApportBesoin)

        'remplissage de la liste pour les besoins et apports robot et ration
        For Each etape In ListeEtapesCalcul
            Select Case etape.Numero
                Case 4.5, 6
                    ' And binds tighter than Or, so the test reads: either flag set and step 4.5,
                    ' or neither flag set and step 6. Only the recap step is written, at level 0
                    ' and not as robot. Example: with RationBiPhase set, step 6 is skipped and
                    ' step 4.5 is saved.
                    If ((COURT_CIRCUIT Or RationBiPhase) And etape.Numero = 4.5 Or (Not COURT_CIRCUIT And Not RationBiPhase And etape.Numero = 6)) Then RemplitApportsBesoinsEtape(etapeRecap.Donnees, etapeRecap.Code_etape_calcul, 0, False)
                Case 7, 8
                    'remplit la liste pour les différents niveaux de CI
                    Dim listeCodeCI As New List(Of Integer)
                    ' Each CI level that has at least one product is saved under its own level
                    ' code, with robot = False. Level -8 is left out.
                    For Each ci In etape.ListeNiveauCI
                        'voir si niveau CI déjà
                        If ci.Donnees.ListeProduitCalcul.Count > 0 Then
                            If Not listeCodeCI.Contains(ci.Code_niveau_CI) Then
                                If ci.Code_niveau_CI <> -8 Then 'on ne rempli pas le besoin/apport pour la part régie : donnees b3 ie vide
                                    RemplitApportsBesoinsEtape(ci.Donnees, etape.Code_etape_calcul, ci.Code_niveau_CI, False)
                                End If
                            End If
                        End If
                    Next

                    'remplit la liste pour les besoins robot
                    If Not IsNothing(etape.ListeNiveauCINbJours) AndAlso etape.ListeNiveauCINbJours.Count > 0 Then
                        ' When the per-day list is filled, indexes 0 to 4 are read, so it must
                        ' hold at least five entries. Each day that has products is saved with
                        ' robot = True and its own level code.
                        For i As Integer = 0 To 4
                            If etape.ListeNiveauCINbJours(i).Donnees.ListeProduitCalcul.Count > 0 Then
                                'on rempli pour l'étape de répartition 2 chaque jour du robot
                                RemplitApportsBesoinsEtape(etape.ListeNiveauCINbJours(i).Donnees, etape.Code_etape_calcul, etape.ListeNiveauCINbJours(i).Code_niveau_CI, True)
                            End If
                        Next
                    End If

            End Select
        Next
    End Sub
    ''' <summary>
    ''' Appends one record for each of five nutrient groups, each stamped with codeEtape, niveau and
    ''' robot. A sixth record is added when the protein system is not unique. Example: a call with
    ''' codeEtape 12 and a unique protein system adds five records, and the P and Ca records have no
    ''' requirement.
    ''' </summary>
    Sub RemplitApportsBesoinsEtape(donnees As DonneesCalcul, codeEtape As Integer, niveau As Single, robot As Boolean)
        Dim calculAB As CalculApportBesoin
        For nutriment = 1 To 5
            calculAB = New CalculApportBesoin
            Select Case nutriment
                Case 1
                    calculAB.Code_nutriment = 1
                    calculAB.Apport = donnees.Apports.MSTI
                    calculAB.Besoin = donnees.Besoins.MSTI
                Case 2
                    ' The UFL code comes from the corrections instead of being fixed like codes 1,
                    ' 31 and 33.
                    calculAB.Code_nutriment = CorrectionViewModel.CorrectionsCalcul.RenvoieCodeUFL()
                    calculAB.Apport = donnees.Apports.UFL
                    calculAB.Besoin = donnees.Besoins.UFL
                Case 3

                    ' When j = 0, calculAB is filled from the first protein value. When j = 1, a
                    ' separate record is built for the second value, but only if the protein
                    ' system is not unique. That second record is added inside the loop, so it
                    ' lands in the list before calculAB, which is added after the Select.
                    For j = 0 To 1
                        If j = 0 Then
                            calculAB.Code_nutriment = CorrectionViewModel.CorrectionsCalcul.RenvoieCodeMAT()(j)
                            ' Only the supply's protein system is tested. When it is missing, both
                            ' Apport and Besoin keep their defaults. The supply takes its value
                            ' from the calculation array and the requirement from the display
                            ' array, at the same index.
                            If Not IsNothing(donnees.Apports.SystemeProteique) Then
                                calculAB.Apport = donnees.Apports.SystemeProteique.GetSystemeProteiqueCalcul()(j)
                                calculAB.Besoin = donnees.Besoins.SystemeProteique.GetSystemeProteiqueAffichage()(j)
                            End If
                        Else
                            If Not CorrectionViewModel.CorrectionsCalcul.SystemeProteiqueUnique Then
                                Dim calculMAT As New CalculApportBesoin
                                calculMAT.Code_nutriment = CorrectionViewModel.CorrectionsCalcul.RenvoieCodeMAT()(j)
                                ' This record is stamped here because it does not pass through the
                                ' common stamping after the Select.
                                calculMAT.Code_etape_calcul = codeEtape
                                calculMAT.Niveau = niveau
                                calculMAT.Robot = robot
                                If Not IsNothing(donnees.Apports.SystemeProteique) Then
                                    calculMAT.Apport = donnees.Apports.SystemeProteique.GetSystemeProteiqueCalcul()(j)
                                    calculMAT.Besoin = donnees.Besoins.SystemeProteique.GetSystemeProteiqueAffichage()(j)
                                End If
                                ListeApportBesoinASauvegarder.Add(calculMAT)

                            End If
                        End If
                    Next


                Case 4
                    calculAB.Code_nutriment = 31
                    calculAB.Apport = donnees.Apports.P
                    ' For step codes 11 and above, only the supply is saved and the P requirement
                    ' is set to Nothing. Example: codeEtape 10 saves both values, while codeEtape
                    ' 11 saves only Apport.
                    If codeEtape < 11 Then
                        calculAB.Besoin = donnees.Besoins.P
                    Else
                        calculAB.Besoin = Nothing
                    End If

                Case 5
                    calculAB.Code_nutriment = 33
                    calculAB.Apport = donnees.Apports.Ca
                    ' The same cutoff at step code 11 applies to the Ca requirement.
                    If codeEtape < 11 Then
                        calculAB.Besoin = donnees.Besoins.Ca
                    Else
                        calculAB.Besoin = Nothing
                    End If

            End Select
            ' Every record built in the Select is stamped with the step, level and robot flag
            ' before it is appended.
            calculAB.Code_etape_calcul = codeEtape
            calculAB.Niveau = niveau
            calculAB.Robot = robot
            ListeApportBesoinASauvegarder.Add(calculAB)
        Next
    End Sub

#End Region
#End Region
#End Region

End Class
