' Builds two lists of weekly ration tables for one calculation, and saves row comments.
' RemplirTableauLactationBL derives six weekly capacities from the calculation's PL and PV
' criteria. It then spreads each non-type-3 transition over weeks 1 to 6 while tallying what those
' rows use per week. Next it gives the type-3 transitions what is left of each week's capacity,
' split by the Ms shares from CalculeMSTotal and CalculPourcentageCI. Weeks 1–4 go to the MB list,
' weeks 5–6 plus a total column to the lactation list, and both lists are sorted back into input
' order; ChargeTableaux picks the column count matching that total.
Imports LansaTro.Itineraires

Public Class BrebisAllaitanteViewModel
    Inherits ITKViewModel

    ''' <summary>
    ''' Renvoie la MS totale des transitions de type 3 démarrées au plus tard à la semaine donnée
    ''' </summary>
    Function CalculeMSTotal(semaine As Integer, listeTransitionITK As List(Of TransitionITK)) As Single

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Starts at 0, so an empty list, or one where no type-3 transition has started, yields 0;
        ' CalculPourcentageCI turns that into a 0 percentage instead of dividing.
        CalculeMSTotal = 0


        For Each transition In listeTransitionITK

            ' A transition counts once its start week is at or before semaine: with starts 1, 3
            ' and 7 and semaine 4, only the first two Ms values are added. Other types are ignored
            ' whatever their start.
            If transition.Type_transition = 3 And Not (transition.Demarrage_transition > semaine) Then
                CalculeMSTotal = CalculeMSTotal + transition.Ms
            End If

        Next

    End Function


    ''' <summary>
    ''' Calcule le pourcentage de la Ration du produit
    ''' </summary>
    Function CalculPourcentageCI(msTotalCI As Single, codeProd As Integer, listeProduits As IList)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Only the first item whose product code matches is used, later duplicates are ignored,
        ' and no match gives 0. Each item must convert to ITKBrebisLaitiere or the assignment
        ' below throws.
        Dim nbProd As Integer = listeProduits.Count

        For i As Integer = 0 To nbProd - 1

            Dim ITKProd As ITKBrebisLaitiere = listeProduits(i)
            Dim transition As TransitionITK = ITKProd.GetItem()
            If transition.Code_produit = codeProd Then

                If msTotalCI <> 0 Then
                    ' This product's Ms as a percentage of the week's total: Ms 1.2 against a
                    ' total of 4 gives 30. The function declares no return type, so callers
                    ' receive an Object.
                    Return (transition.Ms * 100) / msTotalCI
                Else
                    Return 0
                End If

            End If
        Next
        Return 0

    End Function


    ''' <summary>
    ''' Rempli les tableaux de lactations
    ''' </summary>
    Sub RemplirTableauLactationBL(listeTransitionITK As List(Of TransitionITK), calculLactation As Calcul,
                                  ByRef listeTableauMB As List(Of TableauRation),
                                  ByRef listeTableauLactation As List(Of TableauRation),
                                  listeProduits As IList, estBrebisLaitieres As Boolean)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim produitTransition As New ProduitTransitionChevre()

        Dim QuantiteMSUFL As Single
        Dim tableauCIBrebis As New TableauRation()
        Dim tableauTransitionITK As New TableauRation()

        ' One running total per slot. The first pass adds what non-type-3 rows use in week j at
        ' slot j+1, and the second pass subtracts it from that week's capacity. Only slots 2 to 7
        ' are reached.
        Dim rationConsommeeSemainePrecedente As New List(Of Single)()

        Try
            For i As Integer = 1 To 12
                rationConsommeeSemainePrecedente.Add(0)
            Next

            ' Criteria 2 and 3 for the calculation's level, production, race, calculation and
            ' phase give PL and PV, the only inputs of the capacity list below.
            produitTransition.PL = ITKViewModel.RenvoieValeurCritere(calculLactation.Code_niveau, calculLactation.Code_production, 2, calculLactation.Code_race, calculLactation.Code_calcul, calculLactation.Code_phase)
            produitTransition.PV = ITKViewModel.RenvoieValeurCritere(calculLactation.Code_niveau, calculLactation.Code_production, 3, calculLactation.Code_race, calculLactation.Code_calcul, calculLactation.Code_phase)

            produitTransition.listeCI = New List(Of Single)()
            ' listeCI holds one capacity per week, indexed by week minus one. Weeks 1 to 4 use 2 %
            ' of PV, so PV 70 gives 1.4 for each of them.
            For i As Integer = 0 To 3
                produitTransition.listeCI.Add(0.02 * produitTransition.PV)
            Next

            ' Weeks 5 and 6 come from PL instead: race 2 has its own formula, and every other race
            ' code shares 0.65·PL+1.38, so PL 2 gives 2.68 outside race 2.
            For i As Integer = 4 To 5
                If calculLactation.Code_race = 1 Then
                    produitTransition.listeCI.Add((0.65 * produitTransition.PL + 1.38))
                ElseIf calculLactation.Code_race = 2 Then
                    produitTransition.listeCI.Add((0.51 * produitTransition.PL + 2.06) * 1.16 * 0.93)
                ElseIf calculLactation.Code_race = 3 Then
                    produitTransition.listeCI.Add((0.65 * produitTransition.PL + 1.38))
                Else
                    produitTransition.listeCI.Add((0.65 * produitTransition.PL + 1.38))
                End If
            Next

            ' When this calculation has a stored action of code 1 for the base user and region,
            ' all six capacities rise by 4 %, so 2.68 becomes about 2.79. This has to happen
            ' before either pass reads listeCI.
            If db.CalculActionCalcul.Any(Function(calActCal) calActCal.Code_calcul = calculLactation.Code_calcul And calActCal.Code_user = CODE_TECHNICIEN_BASE And calActCal.Code_region_user = CODE_REGION_BASE And calActCal.Code_action_calcul = 1) Then
                For i As Integer = 0 To produitTransition.listeCI.Count - 1
                    produitTransition.listeCI(i) = produitTransition.listeCI(i) * 1.04
                Next
            End If


            ' The ByRef lists are replaced rather than cleared, so from here on the caller's
            ' variables hold these new lists, even if a later step throws.
            listeTableauLactation = New List(Of TableauRation)
            listeTableauMB = New List(Of TableauRation)
            Dim index As Integer = 0


            'Remplir les Tableaux des Produits Sac selon les semaines
            For Each transition In listeTransitionITK

                ' index counts every transition, type 3 included. Ordre therefore records each
                ' row's position in listeTransitionITK, which lets the final sort interleave rows
                ' from both passes in input order.
                index = index + 1
                If Not transition.Type_transition = 3 Then

                    Dim Code_Prod As Integer = transition.Code_produit
                    ' SingleOrDefault means a missing row gives 0 here instead of throwing. Several
                    ' rows still throw, and the catch below then abandons the rest of both tables.
                    Dim MSTotalCalcul As Single = Val((From item In db.QuantiteCalcul Where item.Code_calcul = calculLactation.Code_calcul And item.Code_user = CODE_TECHNICIEN_BASE And item.Code_region_user = CODE_REGION_BASE And item.Code_produit = Code_Prod Select item.Quantite_MB).SingleOrDefault())

                    ' j is the week, 1 to 6. Weeks 1–4 fill tableauCIBrebis and weeks 5–6 fill
                    ' tableauTransitionITK, giving one pair of tables per transition.
                    For j As Integer = 1 To 6

                        Dim pourcentageMB As Single
                        Dim MsCIBrebis, MsCIBrebisPartie As Single

                        ' pourcentageMB only feeds type-1 rows in week 6: with Pourcentage_mb 40
                        ' it is 70, halfway to 100, or 100 when Fin_transition is 1.
                        Select Case j
                            Case 1, 2, 3, 4
                                pourcentageMB = transition.Pourcentage_mb + ((transition.Pourcentage_mb / 4) * (j - 1))
                            Case 5
                                pourcentageMB = transition.Pourcentage_mb
                            Case 6
                                pourcentageMB = transition.Pourcentage_mb + ((100 - transition.Pourcentage_mb) / 2) * (j - 5)
                                If transition.Fin_transition = 1 Then
                                    pourcentageMB = 100
                                End If
                            Case 7
                                pourcentageMB = 100
                        End Select

                        MsCIBrebis = produitTransition.listeCI(j - 1)

                        Dim Pourcentage_MS_ITK As Single
                        ' A product with no stored quantity gives a total of 0, and the percentage
                        ' is then 0 so nothing is divided by zero.
                        If MSTotalCalcul = 0 Then
                            Pourcentage_MS_ITK = 0
                        Else
                            Pourcentage_MS_ITK = 100.0F * transition.Ms / MSTotalCalcul
                        End If

                        ' Reset every week, so a week before the start week leaves 0, writes no
                        ' cell and adds nothing to the consumed total.
                        MsCIBrebisPartie = 0
                        If ((transition.Demarrage_transition) <= j) Then

                            Select Case transition.Type_transition
                                Case 1
                                    Select Case j
                                        Case 1
                                            MsCIBrebisPartie = (transition.Pourcentage_debut * MSTotalCalcul) / 100
                                        Case 2, 3, 4
                                            ' Weeks 2–4 move linearly from Pourcentage_debut
                                            ' toward Pourcentage_mb of the total. With total 10,
                                            ' debut 20, mb 60 and start week 1, week 2 gives 3,
                                            ' week 4 gives 5 and week 5 jumps to 6. The divisor
                                            ' 4-(start-1) is at least 1 here, since this branch
                                            ' needs start ≤ j ≤ 4.
                                            MsCIBrebisPartie = ((transition.Pourcentage_mb - transition.Pourcentage_debut) * MSTotalCalcul) / 100 * (j - transition.Demarrage_transition) / (4 - (transition.Demarrage_transition - 1)) + (transition.Pourcentage_debut * MSTotalCalcul) / 100
                                        Case 5
                                            MsCIBrebisPartie = (transition.Pourcentage_mb * MSTotalCalcul) / 100
                                        Case 6, 7
                                            MsCIBrebisPartie = pourcentageMB * MSTotalCalcul / 100
                                    End Select
                                Case 2
                                    ' Type 2 takes the whole stored quantity in every week from
                                    ' its start.
                                    MsCIBrebisPartie = MSTotalCalcul
                            End Select

                            If j < 5 Then
                                Select Case j
                                    Case 1
                                        tableauCIBrebis.Quantite1 = Arrondi(MsCIBrebisPartie)
                                    Case 2
                                        tableauCIBrebis.Quantite2 = Arrondi(MsCIBrebisPartie)
                                    Case 3
                                        tableauCIBrebis.Quantite3 = Arrondi(MsCIBrebisPartie)
                                    Case 4
                                        tableauCIBrebis.Quantite4 = Arrondi(MsCIBrebisPartie)
                                End Select
                                tableauCIBrebis.Code_produit = Code_Prod
                                tableauCIBrebis.Produit = transition.ProduitX
                            Else
                                Select Case j
                                    Case 5
                                        tableauTransitionITK.Quantite1 = Arrondi(MsCIBrebisPartie)
                                    Case 6
                                        tableauTransitionITK.Quantite2 = Arrondi(MsCIBrebisPartie)
                                End Select
                                tableauTransitionITK.Code_produit = Code_Prod
                                tableauTransitionITK.Produit = transition.ProduitX
                            End If

                            ' Adds this row's use to week j as MsCIBrebisPartie × Ms / total: 5 ×
                            ' 2 / 10 = 1 for week 4, which the second pass later deducts from that
                            ' week's capacity.
                            rationConsommeeSemainePrecedente(j + 1) = rationConsommeeSemainePrecedente(j + 1) + ((MsCIBrebisPartie * Pourcentage_MS_ITK) / 100)
                        End If


                        ' Any nonzero week puts the full stored quantity in the total column:
                        ' Quantite4 when estBrebisLaitieres, otherwise Quantite3, matching the
                        ' column count ChargeTableaux asks for.
                        If Not MsCIBrebisPartie = 0 Then
                            QuantiteMSUFL = MSTotalCalcul
                            If estBrebisLaitieres Then
                                tableauTransitionITK.Quantite4 = Arrondi(QuantiteMSUFL)
                            Else
                                tableauTransitionITK.Quantite3 = Arrondi(QuantiteMSUFL)
                            End If

                            tableauTransitionITK.Produit = transition.ProduitX

                        End If

                    Next

                    tableauTransitionITK.Ordre = index
                    tableauCIBrebis.Ordre = index

                    listeTableauLactation.Add(tableauTransitionITK)
                    listeTableauMB.Add(tableauCIBrebis)

                    ' New instances are needed because the lists hold these objects; reusing them
                    ' would make the added rows share state.
                    tableauTransitionITK = New TableauRation()
                    tableauCIBrebis = New TableauRation()

                End If

            Next

            '<<<<<<<<<<<<<<<< Variables >>>>>>>>>>>>>>>>>>>>
            Dim semaine As Integer = 6
            Dim pourcentageMB1 As Single

            Dim msTotalCI As Single = CalculeMSTotal(semaine, listeTransitionITK) ' Ms Total de la CI

            '<<<<<<<<<<<<<<<< ITK Lactation >>>>>>>>>>>>>>>>>>>>

            'Remplir les Tableaux des Produits Lactation selon les semaines

            index = 0
            For Each transition In listeTransitionITK

                index = index + 1

                ' Only type-3 rows here, after all other rows have filled
                ' rationConsommeeSemainePrecedente, so each week's used total is complete before
                ' the remainder is shared out.
                If transition.Type_transition = 3 Then

                    Dim Code_Prod As Integer = transition.Code_produit

                    ' Same lookup as in the first pass, here as Double. It feeds the total column
                    ' and the Ms percentage used to scale the result.
                    Dim MSTotalCalcul As Double = Val((From item In db.QuantiteCalcul Where item.Code_calcul = calculLactation.Code_calcul And item.Code_user = CODE_TECHNICIEN_BASE And item.Code_region_user = CODE_REGION_BASE And item.Code_produit = Code_Prod Select item.Quantite_MB).SingleOrDefault())

                    For j As Integer = 1 To 6

                        If j < 5 Then
                            pourcentageMB1 = transition.Pourcentage_mb / (4 - (transition.Demarrage_transition - 1)) * (j - 1) + transition.Pourcentage_mb
                        Else
                            pourcentageMB1 = (100 - transition.Pourcentage_mb) / 2 * (j - 5) + transition.Pourcentage_mb
                        End If

                        ' Counts only type-3 Ms started by week j: with two type-3 products of Ms
                        ' 2 starting in weeks 1 and 5, msTotalCI is 2 in weeks 1–4 and 4 from week
                        ' 5.
                        msTotalCI = CalculeMSTotal(j, listeTransitionITK) ' Ms Total de la CI pour chaque semaine
                        Dim msCILact As Single = produitTransition.listeCI(j - 1)

                        Dim pourcentageCI As Object = CalculPourcentageCI(msTotalCI, transition.Code_produit, listeProduits) ' Pourcentage de la CI (en fonction de la Semaine) de Produit Sac


                        Dim Pourcentage_MS_ITK As Single
                        If MSTotalCalcul = 0 Then
                            Pourcentage_MS_ITK = 0
                        Else
                            Pourcentage_MS_ITK = 100.0F * transition.Ms / MSTotalCalcul
                        End If

                        Dim QuantiteLactationMatiereSec As Single
                        QuantiteLactationMatiereSec = 0

                        If transition.Demarrage_transition <= j And transition.Type_transition = 3 Then
                            ' The week's remaining capacity times this product's share: capacity
                            ' 2.68, used 0.68 and share 50 give 1.0. pourcentageCI is an Object,
                            ' so this product is resolved at run time.
                            QuantiteLactationMatiereSec = ((msCILact - rationConsommeeSemainePrecedente(j + 1)) * pourcentageCI) / 100

                            If Not Pourcentage_MS_ITK = 0 Then
                                ' Rescales by the product's Ms percentage of its stored quantity:
                                ' 1.0 with Pourcentage_MS_ITK 25 becomes 4.0. When that percentage
                                ' is 0, the unscaled value is kept.
                                QuantiteLactationMatiereSec = (QuantiteLactationMatiereSec / Pourcentage_MS_ITK) * 100
                            End If

                            If j < 5 Then
                                Select Case j
                                    Case 1
                                        tableauCIBrebis.Quantite1 = Arrondi(QuantiteLactationMatiereSec)
                                    Case 2
                                        tableauCIBrebis.Quantite2 = Arrondi(QuantiteLactationMatiereSec)
                                    Case 3
                                        tableauCIBrebis.Quantite3 = Arrondi(QuantiteLactationMatiereSec)
                                    Case 4
                                        tableauCIBrebis.Quantite4 = Arrondi(QuantiteLactationMatiereSec)
                                End Select
                                tableauCIBrebis.Code_produit = Code_Prod
                                tableauCIBrebis.Produit = transition.ProduitX
                            Else
                                Select Case j
                                    Case 5
                                        tableauTransitionITK.Quantite1 = Arrondi(QuantiteLactationMatiereSec)
                                    Case 6
                                        tableauTransitionITK.Quantite2 = Arrondi(QuantiteLactationMatiereSec)
                                End Select

                                tableauTransitionITK.Code_produit = Code_Prod
                                tableauTransitionITK.Produit = transition.ProduitX
                            End If
                        End If

                        Dim QuantiteMSUFLL As Single

                        ' As in the first pass, a nonzero week writes the stored quantity to the
                        ' column chosen by estBrebisLaitieres.
                        If Not QuantiteLactationMatiereSec = 0 Then
                            QuantiteMSUFLL = MSTotalCalcul
                            If estBrebisLaitieres Then
                                tableauTransitionITK.Quantite4 = Arrondi(QuantiteMSUFLL)
                            Else
                                tableauTransitionITK.Quantite3 = Arrondi(QuantiteMSUFLL)
                            End If


                        End If
                    Next


                    tableauTransitionITK.Ordre = index
                    tableauCIBrebis.Ordre = index

                    listeTableauLactation.Add(tableauTransitionITK)
                    listeTableauMB.Add(tableauCIBrebis)


                    tableauTransitionITK = New TableauRation()
                    tableauCIBrebis = New TableauRation()

                End If
            Next

            ' OrderBy keeps equal keys in order and the indexes are unique, so rows return to the
            ' order of listeTransitionITK, with type-3 rows at their own positions.
            listeTableauMB = listeTableauMB.OrderBy(Function(tableau) tableau.Ordre).ToList()
            listeTableauLactation = listeTableauLactation.OrderBy(Function(tableau) tableau.Ordre).ToList()
        Catch ex As Exception
            ' A failure skips the sort above, so rows already added stay in pass order.
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try


    End Sub


    ''' <summary>
    ''' Ajouter un commentaire à l'Itk si l'utilisateur rentre un commentaire dans le tableau ITK
    ''' </summary>
    Sub AjouterCommentaireSevrageITK(listeTableLactation As List(Of TableauRation))

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        For Each produit In listeTableLactation

            ' Each row gets a new comment keyed to the current ITK, its product and the base user
            ' and region; it is only queued when Sevrage has text.
            Dim commentaire As New CommentaireSevrageITK() With {.Code_user = CODE_TECHNICIEN_BASE, .Code_region_user = CODE_REGION_BASE, .Code_ITK = ITKEnCours.Code_itk, .Code_produit = produit.Code_produit}

            ' In Visual Basic a Nothing string equals "", so rows with no Sevrage are skipped
            ' along with empty ones.
            If Not produit.Sevrage = "" Then

                commentaire.Texte_commentaire = produit.Sevrage
                commentaire.Statut = 1
                db.CommentaireSevrageITK.InsertOnSubmit(commentaire)

            End If


            ' SubmitChanges runs once per row, including rows that queued nothing. A failure is
            ' logged and passed to DiscardInsertsAndDeletes, and the loop goes on with the next
            ' row.
            Try
                db.SubmitChanges()
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                DiscardInsertsAndDeletes()
            End Try

        Next

    End Sub

    ''' <summary>
    ''' The dairy-ewe tables are saved with 4 columns, the suckler-ewe lactation table with 3.
    ''' </summary>
    Public Overloads Function ChargeTableaux(codeEtape As Integer, noTableau As Integer, estBrebisLaitieres As Boolean) As List(Of TableauRation)
        ' Passes the column count to the base overload; 4 and 3 match Quantite4 and Quantite3,
        ' where RemplirTableauLactationBL writes the stored quantity.
        Return ChargeTableaux(codeEtape, noTableau, If(estBrebisLaitieres, 4, 3))
    End Function

End Class
