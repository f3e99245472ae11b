' Builds two weekly ration tables from a list of ITK transitions, one for weeks 1-6
' (listeTableauPreparation) and one for weeks 7-12 (listeTableauMBauPic). It first computes a
' twelve-slot intake capacity (CI) curve from criterion values. Transitions of type other than 3
' are then filled from their own percentages, and each adds its dry-matter contribution to a
' shared twelve-slot running total. Type 3 transitions must be processed after that, because they
' split what remains of each week's CI, using CalculeMSTotal and CalculPourcentageCI to get each
' product's share.
Imports System.Data.Linq
Imports Abstractions.ExceptionHandling
Imports System.Data.Linq.SqlClient

Public Class ChevreLaitiereViewModel
    Inherits ITKViewModel

    ''' <summary>
    ''' Both ByRef lists are replaced, not appended to. Each transition gives one row per period:
    ''' period 1 goes to listeTableauPreparation and period 2 to listeTableauMBauPic. Week slots are
    ''' indexed (numPeriode - 1) * 6 + numSemaine - 1, so period 2 week 3 is slot 8.
    ''' </summary>
    Public Sub RemplirTableauPreparation(ByVal listeTransitionITK As List(Of TransitionITK), ByVal calculLactation As Calcul, ByRef listeTableauPreparation As List(Of TableauRation), ByRef listeTableauMBauPic As List(Of TableauRation), ByVal listeProduits As IList)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim prodTrans As New ProduitTransitionChevre
        Dim tableauRation As New TableauRation
        Dim codeProduit As Integer

        Dim pourcentageMS As Single
        Dim pourcentageMS2 As Single
        ' Per-slot dry matter already supplied by non-type-3 transitions; the second pass
        ' subtracts it from the CI.
        Dim listeCumuleTecorOrPrecedentCIQuot As New Generic.List(Of Single)
        Dim qtiteMbInit As Single
        Dim pourcentageMB As Single
        'Calcul des variables nécessaires au calcul des CI pour chaque jour

        Dim emplacement As Integer = 1
        ' Adds exactly twelve zeros, for emplacement 1 through 12, so every slot index 0-11 exists
        ' before it is read or written.
        Do
            listeCumuleTecorOrPrecedentCIQuot.Add(0)
            emplacement += 1
        Loop While emplacement <= 12
        ' Criterion codes 2, 3, 4, 5 and 13 are read with the same level, production, race, calcul
        ' and phase keys.
        prodTrans.PL = RenvoieValeurCritere(calculLactation.Code_niveau, calculLactation.Code_production,
                                            2, calculLactation.Code_race, calculLactation.Code_calcul, calculLactation.Code_phase)
        prodTrans.PV = RenvoieValeurCritere(calculLactation.Code_niveau, calculLactation.Code_production,
                                            3, calculLactation.Code_race, calculLactation.Code_calcul, calculLactation.Code_phase)
        prodTrans.TP = RenvoieValeurCritere(calculLactation.Code_niveau, calculLactation.Code_production,
                                            4, calculLactation.Code_race, calculLactation.Code_calcul, calculLactation.Code_phase)
        prodTrans.TB = RenvoieValeurCritere(calculLactation.Code_niveau, calculLactation.Code_production,
                                            5, calculLactation.Code_race, calculLactation.Code_calcul, calculLactation.Code_phase)
        prodTrans.MML = RenvoieValeurCritere(calculLactation.Code_niveau, calculLactation.Code_production,
                                             13, calculLactation.Code_race, calculLactation.Code_calcul, calculLactation.Code_phase)
        prodTrans.OnTientCompteDeLaDispersion = ProductionViewModel.GetElementByCode(6).Dispersion
        prodTrans.DispersionElevee = calculLactation.Dispersion_elevee
        ' PL0 is only set here when dispersion is taken into account; otherwise this method leaves
        ' it untouched. With PL = 3 it becomes 3.774, or 4.161 when dispersion is high.
        If prodTrans.OnTientCompteDeLaDispersion Then
            If Not prodTrans.DispersionElevee Then
                prodTrans.PL0 = 1.258 * prodTrans.PL
            Else : prodTrans.PL0 = 1.387 * prodTrans.PL
            End If
        End If
        'Calcul des CI selon le stade ITK
        prodTrans.listeCI = New List(Of Single)
        'Stade ITK 1-4
        For j As Integer = 0 To 5
            ' Slots 0-5 (period 1) all get the same CI; with PV = 60 each is 1.4.
            prodTrans.listeCI.Add(0.5 + 0.015 * prodTrans.PV)
        Next
        'Stade 5-12
        For j As Integer = 6 To 11
            ' Sml runs 1 to 6 for slots 6-11. The factor 0.5 + 0.5 * (1 - e^(-0.6 * Sml)) rises
            ' from about 0.726 at Sml 1 to about 0.986 at Sml 6.
            prodTrans.Sml = j - 5
            ' With PV 60, TB 35 and TP 31 the corrections vanish and the base is 2.4 + 0.32 * (PL0
            ' - 3). With PL0 = 4 that gives 2.72, times 0.726, which is about 1.97 in week 1 of
            ' period 2.
            Dim calculCimb = ((2.4 + 0.015 * (prodTrans.PV - 60) + 0.32 * ((prodTrans.PL0 * (0.4 + 0.0055 * (prodTrans.TB - 35) + 0.0033 * (prodTrans.TP - 31))) / 0.4 - 3)) * (0.5 + 0.5 * (1 - Math.Exp(-0.6 * (prodTrans.Sml)))))
            prodTrans.listeCI.Add(calculCimb)
        Next
        Dim ensCalculActionCalcul = From calActCal In db.CalculActionCalcul
                                  Where calActCal.Code_calcul = calculLactation.Code_calcul And calActCal.Code_user = CODE_TECHNICIEN_BASE And calActCal.Code_region_user = CODE_REGION_BASE And calActCal.Code_action_calcul = 1
                                  Select calActCal
        ' If a row with action code 1 exists for this calcul and the base technician and region,
        ' all twelve CI values are raised by 4%.
        If ensCalculActionCalcul.ToList.Any Then
            For compt As Integer = 0 To prodTrans.listeCI.Count - 1
                prodTrans.listeCI(compt) = prodTrans.listeCI(compt) * (1.04)
            Next
        End If
        'Calcul de la MS total souhaitée pour la première semaine
        pourcentageMS = CalculeMSTotal(1, listeTransitionITK)
        listeTableauPreparation = New List(Of TableauRation)
        listeTableauMBauPic = New List(Of TableauRation)
        ' Loaded once into memory and reused for every transition in the first pass.
        Dim ensQuantiteCalcul = (From quanCal In db.QuantiteCalcul
                                 Where quanCal.Code_calcul = calculLactation.Code_calcul And quanCal.Code_user = CODE_TECHNICIEN_BASE And quanCal.Code_region_user = CODE_REGION_BASE).ToList
        For Each tr As TransitionITK In listeTransitionITK
            If tr.Type_transition <> 3 Then
                'On récupere le pourcentagde de matiere brute en fonction du produit
                codeProduit = tr.Code_produit
                Dim numSemaine As Integer
                Dim numPeriode As Integer
                Dim qtiteMB As Single
                ' SingleOrDefault throws if the product has more than one quantity row for this
                ' calcul.
                Dim qtiteMBZ As Double = Val((From quanCal In ensQuantiteCalcul
                                              Where quanCal.Code_produit = codeProduit
                                              Select quanCal.Quantite_MB).SingleOrDefault)
                ' qtiteMBInit is declared outside the loop, so when qtiteMBZ is zero it keeps the
                ' previous transition's value.
                If qtiteMBZ <> 0 Then
                    qtiteMBInit = 100 * tr.Ms / qtiteMBZ
                End If
                Dim temp As Double? = tr.Pourcentage_mb

                Dim tempValue As Double? = temp * qtiteMBZ

                Dim aAfficher = tempValue / 100
                pourcentageMB = aAfficher
                Dim TachePrecedenteFin As Integer
                ' Attribution des quantités MB par jour
                For numPeriode = 1 To 2
                    For numSemaine = 1 To 6
                        ' In period 1 a week is filled only from Demarrage_transition onward; with
                        ' a start of 3, weeks 3-6 are filled. In period 2 every week is filled.
                        ' Weeks that are skipped leave their Quantite field unset.
                        If (tr.Demarrage_transition - 1) < numSemaine Or numPeriode = 2 Then
                            qtiteMB = 0
                            Select Case tr.Type_transition
                                Case 1
                                    'Tache 1
                                    If numPeriode = 1 Then
                                        ' The start week gets Pourcentage_debut percent of
                                        ' qtiteMBZ, for example 20% of 10 = 2.
                                        If numSemaine = tr.Demarrage_transition Then
                                            Dim temp2 As Double? = tr.Pourcentage_debut
                                            Dim monodouble As Double? = temp2

                                            Dim tempvalue2 As Double? = temp2 * qtiteMBZ
                                            Dim aAfficher2 = tempvalue2 / 100
                                            monodouble = aAfficher2
                                            qtiteMB = monodouble
                                        Else
                                            Dim temp3 As Double? = tr.Pourcentage_mb
                                            Dim monodouble2 As Double? = temp3

                                            Dim tempvalue3 As Double? = temp3 * qtiteMBZ

                                            Dim aAfficher3 = tempvalue3 / 100
                                            monodouble2 = aAfficher3

                                            Dim temp4 As Double? = tr.Pourcentage_debut
                                            Dim monodouble3 As Double? = temp4 'Pourcentage de MB
                                            Dim tempvalue4 As Double? = temp4 * qtiteMBZ
                                            Dim aAfficher2 As Double? = tempvalue4 / 100
                                            monodouble3 = aAfficher2
                                            'On téléchargement de la quantité de matiere brute nécessaire 
                                            'pour la phase de tache 1 avec comme paramètre les données de la tâche 2
                                            Dim variable = (monodouble2 - monodouble3)
                                            ' Linear ramp from the debut amount toward the
                                            ' Pourcentage_mb amount, reaching it at week 7. With
                                            ' debut 20, mb 80, Z 10 and start 2, week 4 gives (8 -
                                            ' 2) * 2 / 5 + 2 = 4.4. Week 7 minus the start is
                                            ' never zero here, because a start of 7 fills no
                                            ' period 1 week.
                                            Dim variable2 = (numSemaine - tr.Demarrage_transition)
                                            Dim variable3 = variable * variable2
                                            Dim variable4 = 7 - tr.Demarrage_transition
                                            Dim variable5 = variable3 / variable4
                                            Dim temp7 As Double? = tr.Pourcentage_debut
                                            Dim monodouble4 As Double? = temp7
                                            Dim tempvalue5 As Double? = temp7 * qtiteMBZ
                                            Dim aAfficher4 = tempvalue5 / 100
                                            monodouble4 = aAfficher4


                                            'On retourne à la taché 2
                                            Dim variable6 = variable5 + monodouble4
                                            qtiteMB = variable6
                                        End If
                                    Else
                                        ' For period 2, each week adds a step of CInt((100 -
                                        ' Pourcentage_mb) / Fin_transition) percentage points,
                                        ' capped at 100. With mb 80 and Fin 4 the step is 5, so
                                        ' week 1 is 85% and week 6 is capped at 100%.
                                        Dim variable7 = 100 - tr.Pourcentage_mb
                                        Dim variable8 = variable7 / tr.Fin_transition
                                        TachePrecedenteFin = CInt(variable8)
                                        Dim variable9 = tr.Pourcentage_mb
                                        Dim variable10 = numSemaine * TachePrecedenteFin
                                        Dim variable11 = variable9 + variable10
                                        pourcentageMS2 = variable11
                                        If pourcentageMS2 > 100 Then
                                            pourcentageMS2 = 100
                                        End If
                                        qtiteMB = (pourcentageMS2 * qtiteMBZ) / 100
                                    End If
                                ' Type 2 uses the full stored MB quantity in every filled week.
                                ' Types other than 1, 2 and 3 get 0 but still produce rows.
                                Case 2
                                    'Tache 2
                                    qtiteMB = qtiteMBZ
                            End Select
                            ' qtiteMB * qtiteMBInit / 100 equals qtiteMB * Ms / qtiteMBZ, which
                            ' turns the MB amount into dry matter. With Z 10, Ms 3.5 and qtiteMB
                            ' 4.4 this adds 1.54. The sum is added before the negative clamp
                            ' below, so a negative amount lowers the running total.
                            listeCumuleTecorOrPrecedentCIQuot((numPeriode - 1) * 6 + numSemaine - 1) = Math.Round(listeCumuleTecorOrPrecedentCIQuot((numPeriode - 1) * 6 + numSemaine - 1) + qtiteMB * qtiteMBInit / 100, 2)
                            If qtiteMB < 0 Then
                                qtiteMB = 0
                            End If
                            tableauRation.Code_produit = tr.Code_produit
                            ' Single throws unless exactly one product has this code; unlike the
                            ' second pass, this query does not filter by user or region.
                            tableauRation.Produit = (From tableProd In db.Produit Where tableProd.Code_produit = tableauRation.Code_produit).Single
                            Select Case numSemaine
                                Case 1
                                    tableauRation.Quantite1 = Arrondi(qtiteMB)
                                Case 2
                                    tableauRation.Quantite2 = Arrondi(qtiteMB)
                                Case 3
                                    tableauRation.Quantite3 = Arrondi(qtiteMB)
                                Case 4
                                    tableauRation.Quantite4 = Arrondi(qtiteMB)
                                Case 5
                                    tableauRation.Quantite5 = Arrondi(qtiteMB)
                                Case 6
                                    tableauRation.Quantite6 = Arrondi(qtiteMB)
                            End Select
                        End If
                    Next
                    ' A fresh TableauRation is created after each period so that rows never share
                    ' an instance.
                    If numPeriode = 1 Then
                        listeTableauPreparation.Add(tableauRation)
                        tableauRation = New TableauRation
                    Else
                        listeTableauMBauPic.Add(tableauRation)
                        tableauRation = New TableauRation
                    End If
                Next
            End If
        Next
        ' Dans un second temps, on attribue les quantités de MS pour chaque série d'aliments
        For Each tr In listeTransitionITK
            codeProduit = tr.Code_produit

            If tr.Type_transition = 3 Then
                ' Queried directly from db for each transition, with the same single-row rule as
                ' the first pass.
                Dim monodouble4Z = (From quanCal In db.QuantiteCalcul
                                    Where quanCal.Code_calcul = calculLactation.Code_calcul And quanCal.Code_user = CODE_TECHNICIEN_BASE And quanCal.Code_region_user = CODE_REGION_BASE And quanCal.Code_produit = codeProduit
                                    Select quanCal.Quantite_MB).SingleOrDefault
                Dim monodouble4 As Double = Val(monodouble4Z)
                Dim qtiteMB As Single
                Dim quantiteMS As Single
                For numPeriode As Integer = 1 To 2
                    For numSemaine As Integer = 1 To 6
                        If numPeriode = 1 Then
                            ' In period 1 the total counts only type 3 transitions started by this
                            ' week. Period 2 always uses the week 6 total.
                            pourcentageMS = CalculeMSTotal(numSemaine, listeTransitionITK)
                        Else
                            pourcentageMS = CalculeMSTotal(6, listeTransitionITK)
                        End If
                        ' This product's share, in percent, of that dry-matter total.
                        Dim pourcentage = CalculPourcentageCI(pourcentageMS, codeProduit, listeProduits)
                        Dim ci = Math.Round(prodTrans.listeCI((numPeriode - 1) * 6 + numSemaine - 1), 2)
                        Dim calculOk As Boolean = True
                        ' A zero stored MB writes 0 into every week for this product.
                        If monodouble4 <> 0 Then
                            qtiteMBInit = 100 * tr.Ms / monodouble4
                            ' Weeks before the start in period 1 set calculOk to False and stay
                            ' unset. In this pass Type_transition is always 3, so period 2 always
                            ' computes.
                            If tr.Demarrage_transition <= numSemaine Or (numPeriode = 2 And tr.Type_transition = 3) Then
                                ' Remaining CI times the share gives dry matter. For example, CI
                                ' 1.97 minus a running total of 1.54 gives 0.43, and a 50% share
                                ' gives 0.215. Dividing by qtiteMBInit = 35 (Ms 35, Z 100) and
                                ' multiplying by 100 gives an MB quantity of about 0.614.
                                quantiteMS = ((ci - listeCumuleTecorOrPrecedentCIQuot((numPeriode - 1) * 6 + numSemaine - 1)) * pourcentage) / 100
                                If qtiteMBInit <> 0 Then
                                    qtiteMB = Math.Round((quantiteMS / qtiteMBInit) * 100, 3)
                                Else
                                    qtiteMB = quantiteMS
                                End If
                                ' The last week of period 2 is forced to the stored MB quantity,
                                ' whatever the computed value.
                                If numPeriode = 2 And numSemaine = 6 Then
                                    qtiteMB = monodouble4
                                End If
                                ' Checked after the override, so a negative dry-matter result
                                ' zeroes week 6 as well.
                                If quantiteMS < 0 Then qtiteMB = 0
                            Else
                                calculOk = False
                            End If
                        Else
                            qtiteMB = 0
                        End If
                        If calculOk = True Then
                            tableauRation.Code_produit = tr.Code_produit
                            tableauRation.Produit = (From tableProd In db.Produit Where tableProd.Code_produit = tableauRation.Code_produit And tableProd.Code_user = CODE_TECHNICIEN_BASE And tableProd.Code_region_user = CODE_REGION_BASE).Single
                            Select Case numSemaine
                                Case 1
                                    tableauRation.Quantite1 = Arrondi(qtiteMB)
                                Case 2
                                    tableauRation.Quantite2 = Arrondi(qtiteMB)
                                Case 3
                                    tableauRation.Quantite3 = Arrondi(qtiteMB)
                                Case 4
                                    tableauRation.Quantite4 = Arrondi(qtiteMB)
                                Case 5
                                    tableauRation.Quantite5 = Arrondi(qtiteMB)
                                Case 6
                                    tableauRation.Quantite6 = Arrondi(qtiteMB)
                            End Select
                        End If
                    Next
                    If numPeriode = 1 Then
                        listeTableauPreparation.Add(tableauRation)
                        tableauRation = New TableauRation
                    Else
                        listeTableauMBauPic.Add(tableauRation)
                        tableauRation = New TableauRation
                    End If
                Next
            End If
        Next

        ' Both outputs become new lists ordered by product name; OrderBy keeps the insertion order
        ' for equal names.
        listeTableauPreparation = listeTableauPreparation.OrderBy(Function(ByVal ration) ration.Produit.Nom).ToList
        listeTableauMBauPic = listeTableauMBauPic.OrderBy(Function(ByVal ration) ration.Produit.Nom).ToList
    End Sub

    ''' <summary>
    ''' Sums Ms over type 3 transitions that have started by the given week, and returns 0 if none
    ''' have. With Ms 30 starting in week 1 and Ms 20 starting in week 4, week 3 gives 30 and week 5
    ''' gives 50.
    ''' </summary>
    Function CalculeMSTotal(ByVal semaine As Integer, ByVal listeTransitionITK As List(Of TransitionITK)) As Single
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim pourcentage As Single = 0
        For Each tr As TransitionITK In listeTransitionITK
            If tr.Type_transition = 3 And tr.Demarrage_transition <= semaine Then
                pourcentage += tr.Ms
            End If
        Next
        Return pourcentage
    End Function

    ''' <summary>
    ''' Has no declared return type, so it returns Object. Each listeProduits item is cast to
    ''' Itineraires.ITKChevreLaitiere and its GetItem transition is compared by product code. The
    ''' first match returns Ms * 100 / msTotalCI, for example 20 * 100 / 50 = 40. A zero total or no
    ''' match returns 0.
    ''' </summary>
    Function CalculPourcentageCI(ByVal msTotalCI As Single, ByVal codeProd As Integer, ByVal listeProduits As IList)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        For compteurProduitSelectionne As Integer = 0 To listeProduits.Count - 1
            Dim icui As Itineraires.ITKChevreLaitiere = listeProduits.Item(compteurProduitSelectionne)
            Dim transition As TransitionITK = icui.GetItem
            If transition.Code_produit = codeProd Then
                If msTotalCI <> 0 Then
                    Return transition.Ms * 100.0F / msTotalCI
                Else
                    Return 0
                End If
            End If
        Next
        Return 0
    End Function

End Class
