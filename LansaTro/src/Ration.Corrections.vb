Imports System.Data.Linq.SqlClient
Imports System.Xml.Serialization

Partial Public Class Ration
    Inherits Calcul
    Implements IDisposable

    'deb ration 2.0
    ''' <summary>
    ''' Ajoute la liste PNC pour le niveau calcul donnee
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RemplitListeIndicateursEconomiques(Optional donnees As DonneesCalcul = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        If IsNothing(donnees) Then
            'Cas ou on calcule pour la bonne etape courante
            donnees = EtapeEnCours.Donnees
            IndicateurEconomiqueViewModel.RemplitListeIndicateursEconomiques(donnees)
        Else
            'Cas ou on calcule pour l'etape precedente (niveau de calcul)
            'On doit dabord mettre en cache la liste des indicateur pour ne pas l'ecraser
            'puis mettre le resultat du calcul dans la liste temporaire IndicateurEconomiqueViewModel.ListeIndicateurEconomique_niveau
            donnees.IndicateursEconomiquesDonneesViewModel.ListeIndicateurEconomique = FunctionsApplication.CloneListe(Of CalculLigneIndicateurEconomique)(IndicateurEconomiqueViewModel.ListeIndicateurEconomique)

            ' The list was cloned just above, so filling it for the previous step leaves the
            ' current step's list untouched.
            donnees.IndicateursEconomiquesDonneesViewModel.RemplitListeIndicateursEconomiques(donnees)
        End If

    End Sub

    ''' <summary>
    ''' Ajoute Les indicateurs avec les bonnes valeurs
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RemplitListeIndicateurs()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Dim rapportMSFIsurMSTI As Single = Me.CriteresViewModel.criteresProduction.RapportMSFIMSTI
        Dim donneesEnCours As DonneesCalcul = Me.EtapeEnCours.Donnees
        'Ajoute la liste PNC pour le niveau calcul donnee
        IndicateurViewModel.RemplitListeIndicateurs(EtapeEnCours, PrixLitre, Me.CorrectionViewModel)

        Besoin_msti = donneesEnCours.Besoins.MSTI
        ' The ratio is a percentage. For example, a need of 20 with a ratio of 60 gives a
        ' dry-matter forage need of 12.
        Besoin_msfi = donneesEnCours.Besoins.MSTI * rapportMSFIsurMSTI / 100
    End Sub

    ''' <summary>
    ''' Ajoute Les variables de l equation avec les bonnes valeurs
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RemplitListeVariablesEquation(Optional donneesEnCours As DonneesCalcul = Nothing, Optional niveau As Single = 0)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        ' With no data given, the current step is used.
        If IsNothing(donneesEnCours) Then donneesEnCours = Me.EtapeEnCours.Donnees
        ' Code 31 selects phosphorus and code 33 selects calcium, matching RenvoieCoeffPCaOpti.
        Dim coeffPMaitreien As Single = Me.RenvoieCarPCa(31, donneesEnCours)
        Dim coeffCaMaitreien As Single = Me.RenvoieCarPCa(33, donneesEnCours)
        donneesEnCours.RemplitListeVariablesEquation(Me.CorrectionViewModel.CorrectionsCalcul, Me.CriteresViewModel.criteresProduction, niveau, Me.Code_production, coeffPMaitreien, coeffCaMaitreien, Code_phase)
    End Sub

    ''' <summary>
    ''' Corrige les apports en fonction du niveau
    ''' Apres avoir corrige les apports il faut faire un calcul d'apport.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CorrigerApports(Optional donneesEnCours As DonneesCalcul = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        If IsNothing(donneesEnCours) Then
            donneesEnCours = Me.EtapeEnCours.Donnees
        End If
        CalculeApportsRation.CorrigerApports(donneesEnCours, Me.CriteresViewModel.criteresProduction, Me.CorrectionViewModel.CorrectionsCalcul)

    End Sub

    ''' <summary>
    '''     Corrige les besoins.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CorrigerBesoins(donneesEnCours As DonneesCalcul, Optional niveau As Single = 0, Optional calculLigne As Boolean = False)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Dim deltaBesoinsMSTI, deltaBesoinsMSTIViandee, deltaBesoinsMSTIEncombrement, deltaBesoinsMSTIEncombrementLiquide, indicateurRisqueAcidogene As Single
        Dim spMtsi As Single

        'Recuperation du rapport msfi/msti
        Dim rapportMSFIsurMSTI As Single = Me.CriteresViewModel.criteresProduction.RapportMSFIMSTI

        'recuperation des criteres d'elevages
        Dim _chv As CalculCritereElevage = (From crit In Me.CriteresViewModel.ListeCalculCritereElevage
                Where crit.Code_critere_elevage = 2
                Select crit).SingleOrDefault()


        Dim valChv As Single
        ' A missing criterion or a zero value falls back to 20. Since only values above 20 correct
        ' the need, this means no correction.
        If (IsNothing(_chv) OrElse Val(_chv.Valeur) = 0) Then
            valChv = 20
        Else
            valChv = _chv.Valeur
        End If

        ' The flag is reset on every call, so a recalculation of needs only follows adjustments
        ' made in this call.
        donneesEnCours.ApresAjustement = False
        'Correction sur la viandee
        If Me.CorrectionViewModel.CorrectionsCalcul.CIIngestibilite Then
            deltaBesoinsMSTIViandee = ControleIngestibiliteRation(donneesEnCours)
            If deltaBesoinsMSTIViandee <> 0 And EtapeEnCours.Donnees.Apports.MSTI <> 0 Then
                donneesEnCours.ApresAjustement = True
                ' The ingestibility delta is an absolute amount, so it becomes a ratio over total
                ' dry-matter supply. For example, a delta of 2 on a supply of 20 raises the need
                ' by 10%. The guard above keeps the divisor non-zero.
                Besoin_msti = donneesEnCours.Besoins.MSTI * (1 + deltaBesoinsMSTIViandee / EtapeEnCours.Donnees.Apports.MSTI)
                donneesEnCours.Besoins.MSTI = Besoin_msti

            End If
        End If

        'Correction de l'encombrement
        If (EtapeEnCours.Donnees.Apports.MSTI <> 0) Then
            If (Code_production = 1 Or Code_production = 2 Or Code_production = 3 Or Code_production = 4 Or Code_production = 51) Then
                ' This is the concentrate share as a percentage of total dry-matter supply. Only
                ' the production codes listed above get this correction.
                spMtsi = donneesEnCours.Apports.Concentres / EtapeEnCours.Donnees.Apports.MSTI * 100
                If (spMtsi > 35) Then
                    donneesEnCours.ApresAjustement = True
                    If (spMtsi > 60) Then
                        deltaBesoinsMSTIEncombrement = 0.1 ' corrections sur le besoin MSTI
                    Else
                        ' The increase grows linearly above 35%. For example, 50% gives (50 - 35)
                        ' * 0.004 = 0.06, a 6% rise. At 60% the formula reaches 0.1, so the cap
                        ' joins it without a step.
                        deltaBesoinsMSTIEncombrement = (spMtsi - 35) * 0.004
                    End If
                    Besoin_msti = donneesEnCours.Besoins.MSTI * (1 + deltaBesoinsMSTIEncombrement)
                    donneesEnCours.Besoins.MSTI = Besoin_msti
                End If
            End If
        End If

        'Correction suivant Chv
        If (valChv > 20) Then
            donneesEnCours.ApresAjustement = True
            ' Each point above 20 lowers the need by 0.5922%. For example, a value of 30 gives a
            ' factor of 1 - 10 * 0.005922 = 0.94078.
            Besoin_msti = donneesEnCours.Besoins.MSTI * (1 - (valChv - 20) * 0.005922)
            donneesEnCours.Besoins.MSTI = Besoin_msti
        End If

        If Code_production = 1 Or Code_production = 2 Or Code_production = 3 Or Code_production = 4 Or Code_production = 51 Then
            'Correction sur encombrement liquide
            deltaBesoinsMSTIEncombrementLiquide = RenvoieLiquideRation()
            If deltaBesoinsMSTIEncombrementLiquide <> 0 Then
                ' The liquid amount is added directly to the need rather than applied as a factor.
                Besoin_msti = donneesEnCours.Besoins.MSTI + deltaBesoinsMSTIEncombrementLiquide
                donneesEnCours.ApresAjustement = True
                donneesEnCours.Besoins.MSTI = Besoin_msti
            End If
        End If

        If Me.CorrectionViewModel.CorrectionsCalcul.CiGpH Then
            'Correction sur le Gph
            deltaBesoinsMSTI = GetIndicateurGpH()
            indicateurRisqueAcidogene = GetIndicateurRisqueAcidogene()
            ' The Icownic setting decides which indicator gates the correction: the GpH value when
            ' it is False, the acidogenic risk when it is True. A zero value for the active
            ' indicator skips the correction.
            If (deltaBesoinsMSTI <> 0 And Declarations.GestionInterfaces.ApplicationJalveLio.Icownic = False) Or (indicateurRisqueAcidogene <> 0 And Declarations.GestionInterfaces.ApplicationJalveLio.Icownic = True) Then
                Select Case Code_production
                    Case 2, 3, 4, 51
                        If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic = True Then
                            donneesEnCours.ApresAjustement = True
                            ' The condition above ensures the acidogenic risk is non-zero here, so
                            ' the division cannot fail.
                            Besoin_msti = donneesEnCours.Besoins.MSTI * 1 / indicateurRisqueAcidogene / 6.3
                            donneesEnCours.Besoins.MSTI = Besoin_msti
                        Else
                            donneesEnCours.ApresAjustement = True
                            ' A GpH of 6.4 leaves the need unchanged. Lower values reduce it in
                            ' proportion.
                            Besoin_msti = donneesEnCours.Besoins.MSTI * deltaBesoinsMSTI / 6.4
                            donneesEnCours.Besoins.MSTI = Besoin_msti
                        End If
                    Case 20, 26, 28, 52
                        If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic = True Then
                            ' A risk above 1/6 makes 1 / risk less than 6, so the factor below is
                            ' under 1. For example, a risk of 0.2 gives 1 + (5 - 6) * 0.3 = 0.7.
                            If indicateurRisqueAcidogene > 1 / 6 And indicateurRisqueAcidogene <> 0 Then
                                donneesEnCours.ApresAjustement = True
                                Besoin_msti = donneesEnCours.Besoins.MSTI * (1 + (1 / indicateurRisqueAcidogene - 6) * 0.3)
                                donneesEnCours.Besoins.MSTI = Besoin_msti
                            End If
                        Else
                            If deltaBesoinsMSTI < 6.1 Then
                                donneesEnCours.ApresAjustement = True
                                ' Only a GpH below 6.1 reduces the need. For example, 5.9 gives 1
                                ' + (-0.2) * 0.3 = 0.94.
                                Besoin_msti = donneesEnCours.Besoins.MSTI * (1 + (deltaBesoinsMSTI - 6.1) * 0.3)
                                donneesEnCours.Besoins.MSTI = Besoin_msti
                            End If
                        End If
                End Select
            End If
        End If
        ' The dry-matter forage need is derived only after every total dry-matter correction
        ' above. Moving this line earlier would leave it out of step with the corrected need.
        donneesEnCours.Besoins.MSFI = donneesEnCours.Besoins.MSTI * rapportMSFIsurMSTI / 100
        
        'M€j le besoin a appliquer si pas cristalsystem dans CalculeApportsRation
        EtapeEnCours.Donnees.Besoins.MSTIApresCorrectionCS = EtapeEnCours.Donnees.Besoins.MSTI
        'recalcul les besoins si jamais il y a eu un ajustement pour l'ingestibilitee
        'et/ou la production laitiere
        If donneesEnCours.ApresAjustement = True Then CalculeBesoins(donneesEnCours, False, 0, False)
        ' This runs after the needs recalculation so that it works on the corrected needs. The
        ' corrected PMS is computed last so it can be checked against them.
        If (Me.CorrectionViewModel.CorrectionsCalcul.MprcMPIc) Then
            CalculeMPRcMPIc(donneesEnCours)
        End If
        CalculePMSCorrige(donneesEnCours) 'ici cela permet de vérifier si nécessaire que le pms Corrigé n'a pas été trop ajusté
    End Sub

    ''' <summary>
    ''' Corrige les apports et besoins
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CorrigerApportsBesoins()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        ' Level de correction
        CorrigerApports()

        'Correction du besoin
        CorrigerBesoins(Me.EtapeEnCours.Donnees)

    End Sub

    ''' <summary>
    ''' Calcule le pms corrige
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CalculePMSCorrige(ByVal donneesEnCours As DonneesCalcul)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        CalculeApportsRation.CalculePMSCorrige(donneesEnCours, Me.CriteresViewModel.criteresProduction, ProductionX, Me.CorrectionViewModel.CorrectionsCalcul)
    End Sub


    ''' <summary>
    ''' Renvoie l'encombrement liquide de la ration
    ''' </summary>
    ''' <returns>l'encombrement liquide</returns>
    ''' <remarks></remarks>
    Public Function RenvoieLiquideRation() As Single
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Dim encombrementLiquide As Single = 0

        For Each produitCalcul As ProduitCalcul In EtapeEnCours.Donnees.ListeProduitCumulee
            Dim codeProduit As Integer = produitCalcul.Code_produit

            ' The product is loaded on first use and cached on the item. Items whose code is not
            ' found are skipped.
            If (IsNothing(produitCalcul.ProduitX)) Then produitCalcul.ProduitX = ProduitViewModel.GetElementByCode(codeProduit, -1, -1)
            If Not IsNothing(produitCalcul.ProduitX) Then
                ' Only category 11 products count towards the liquid amount. Their dry-matter
                ' quantities are summed.
                If produitCalcul.ProduitX.Code_categorie = 11 Then
                    encombrementLiquide += Val(produitCalcul.Quantite_MS)
                End If
            End If
        Next
        Return encombrementLiquide
    End Function


    ''' <summary>
    ''' Ajoute les coefficients pour les besoin Ca et P optimises
    ''' </summary>
    ''' <param name="donneesEnCours"></param>
    ''' <remarks></remarks>
    Public Sub AmelioreCalculBesoinPCaCristalSystem(ByVal donneesEnCours As DonneesCalcul)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        'init ppas opti et ca pas opti pour sauvegarder les besoin avec le pca standard
        donneesEnCours.Besoins.PPasOpti = donneesEnCours.Besoins.P
        donneesEnCours.Besoins.CaPasOpti = donneesEnCours.Besoins.Ca

        If (Me.CorrectionViewModel.CorrectionsCalcul.CristalSystem AndAlso Me.CorrectionViewModel.CorrectionsCalcul.PCaOpti) Then
            'Multiplie les besoins P et Ca par colf corrige
            donneesEnCours.Besoins.P = donneesEnCours.Besoins.P * RenvoieCoeffPCaOpti(Me.ProductionX.Code_atelier, Me.Code_production, 31)
            donneesEnCours.Besoins.Ca = donneesEnCours.Besoins.Ca * RenvoieCoeffPCaOpti(Me.ProductionX.Code_atelier, Me.Code_production, 33)
        End If
    End Sub


    ''' <summary>
    ''' Renvoie le coefficient de correction associe au PCa Optimise
    ''' </summary>
    ''' <param name="codeAtelier">le code atelier </param>
    ''' <param name="codeProduction">le code Production</param>
    ''' <param name="codeNutriment">Le code nutriment</param>
    ''' <returns>Renvoi le coefficient</returns>
    ''' <remarks>il serait intéressant de mettre ces valeurs en constante</remarks>
    Public Shared Function RenvoieCoeffPCaOpti(ByVal codeAtelier As Integer, ByVal codeProduction As Integer, ByVal codeNutriment As Integer) As Single
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        ' Both coefficients default to 1, so a workshop or production code not listed leaves the
        ' needs unchanged.
        Dim crP As Single = 1
        Dim crCa As Single = 1

        Select Case codeAtelier
            ' Under workshop 1, any production code other than those listed also keeps the factor
            ' of 1.
            Case 1  'code atelier = 1
                Select Case codeProduction
                    Case 1
                        crP = 1.2 'corrige P
                        crCa = 1.05 'corrige Ca
                    Case 2
                        crP = 1.115 'corrige P
                        crCa = 1.25 'corrige Ca
                    Case 3, 4, 51
                        crP = 1.1 'corrige P
                        crCa = 1.13 'corrige Ca
                End Select
            Case 5
                crP = 1.6 'corrige P
                crCa = 1.75 'corrige Ca

            Case 4, 7, 15
                crP = 1.5 'corrige P
                crCa = 1.5 'corrige Ca

            Case 2, 3
                crP = 1.4 'corrige P
                Select Case codeProduction
                    Case 20, 26
                        crCa = 1.4
                    Case Else
                        crCa = 1.5 'corrige Ca
                End Select

            Case 6

                crP = 1.4 'corrige P
                crCa = 1.5 'corrige Ca

        End Select

        ' Any nutrient code other than 31 returns the Ca coefficient.
        If (codeNutriment = 31) Then
            'Si corrige P
            Return crP
        Else
            'Si corrige Ca
            Return crCa
        End If
    End Function


    ''' <summary>
    ''' corrections sur le besoin MSTI
    ''' </summary>
    ''' <param name="donneesEnCours"></param>
    ''' <returns>delta des besoins MSTI Viandee</returns>
    ''' <remarks></remarks>
    Private Function ControleIngestibiliteRation(ByVal donneesEnCours As DonneesCalcul) As Single

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        Dim quantite_MSFI As Single
        Dim somme As Single
        Dim deltaIngesti As Single
        Dim sommeKi As Single
        Dim ingesti As Single

        ''Calculs Besoins en MSTI
        ''recuperation Quantite_MS_MSFI
        For Each produitCalcul As ProduitCalcul In donneesEnCours.ListeProduitCumulee
            Dim codeProduit As Integer = produitCalcul.Code_produit

            ' The product is loaded on first use and kept on the item. An unknown code leaves it
            ' Nothing, and the item is then ignored.
            If (IsNothing(produitCalcul.ProduitX)) Then produitCalcul.ProduitX = ProduitViewModel.GetElementByCode(codeProduit, -1, -1)
            If Not IsNothing(produitCalcul.ProduitX) Then
                If produitCalcul.ProduitX.EstUnTypeMSFI() Then 'Grain moulu / Grain entier
                    quantite_MSFI += Val(produitCalcul.Quantite_MS)
                End If
            End If
        Next

        ''corrections sur le besoin MSTI
        If Not quantite_MSFI = 0 Then
            For Each produitCalcul As ProduitCalcul In donneesEnCours.ListeProduitCumulee
                If (Not IsNothing(produitCalcul.ProduitX) AndAlso produitCalcul.ProduitX.EstUnTypeMSFI()) Then ' s'il s'agit d'un mf
                    If (Not (IsNothing(produitCalcul.ProduitCalculInfoX.IngestibiliteX))) Then
                        ingesti = produitCalcul.ProduitCalculInfoX.IngestibiliteX.Valeur
                    Else
                        ingesti = produitCalcul.ProduitX.IngestibiliteX.Valeur ' l'ingestibilite de la viandee
                    End If
                    ' Each forage's ingestibility is weighted by its share of the forage dry
                    ' matter. For example, 6 and 4 units with ingestibility 1.0 and 1.2 give a sum
                    ' of 0.6 + 0.48 = 1.08.
                    deltaIngesti = ingesti * Val(produitCalcul.Quantite_MS) / quantite_MSFI
                    sommeKi = sommeKi + deltaIngesti
                End If
            Next
        End If

        ' Multiplying by the total turns the weighted mean back into a sum of ingestibility times
        ' quantity. In the example above, 1.08 * 10 = 10.8. With no forage in the ration, this
        ' returns 0 and no correction is made.
        somme = sommeKi * quantite_MSFI

        Return somme
    End Function

End Class
