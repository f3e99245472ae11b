''' <summary>
''' Builds heifer-rearing ration tables from stored ration calculations, reading only quantity and
''' product rows tied to the base technician and region codes. InitialiserListeRation fetches
''' candidate calculations for the breeder of the ITK in progress, and the two table builders take
''' Calcul objects like those it returns. RemplirTableau6MoisFin places two calculations side by
''' side per product, while RemplirTableauVelageDebut scales one calculation's quantities across up
''' to five ages using a growth chart and the adult live weight. Each method logs its entry, and on
''' an exception it logs the error and returns Nothing instead of throwing.
''' </summary>
Public Class GenisseDElevageViewModel
    Inherits ITKViewModel

    ''' <summary>
    ''' Criterion code for the adult live weight, looked up first on the calculation itself.
    ''' </summary>
    Private Const CODE_CRITERE_POIDS_VIF As Integer = 3
    ''' <summary>
    ''' Level code that selects which growth chart rows give the weight for each month.
    ''' </summary>
    Private Const CODE_NIVEAU As Integer = 22


    Public Sub New()

    End Sub

    ' ***************************************************************************************************
    ' FONCTION POUR RECUPERER LA LISTE DES CALCULS DES RATIONS POUR LES DIFFERENTS PRODUITS ET CATEGORIES 
    ' ***************************************************************************************************

    Public Function InitialiserListeRation(ByVal listeCodesProduction As List(Of Integer), ByVal codeRace As Integer, ByVal codeNiveauMin As Integer, ByVal codeNiveauMax As Integer) As List(Of Calcul)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim listeCalcul As List(Of Calcul)
            ' The level range bounds and race are passed through unchanged; only the breeder comes
            ' from the ITK in progress.
            listeCalcul = CalculRepository.GetListeCalculsITK(ITKEnCours.Code_eleveur, listeCodesProduction, codeRace, codeNiveauMin, codeNiveauMax)
            Return listeCalcul
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    Public Function RemplirTableau6MoisFin(ByVal calDebut As Calcul, ByVal calFin As Calcul) As List(Of TableauRation)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' A missing calculation is replaced by an empty Calcul so the queries below can read
            ' its Code_calcul without a null reference.
            If IsNothing(calDebut) Then calDebut = New Calcul()
            If IsNothing(calFin) Then calFin = New Calcul()
            Dim listeQuantiteDebut = (From calProd In db.QuantiteCalcul Where calProd.Code_calcul = calDebut.Code_calcul And calProd.Code_user = CODE_TECHNICIEN_BASE And calProd.Code_region_user = CODE_REGION_BASE Select calProd.Code_produit)
            Dim listeQuantiteFin = (From calProd In db.QuantiteCalcul Where calProd.Code_calcul = calFin.Code_calcul And calProd.Code_user = CODE_TECHNICIEN_BASE And calProd.Code_region_user = CODE_REGION_BASE Select calProd.Code_produit)
            ' Union removes duplicates, so a product used in both calculations appears once in the
            ' code list.
            Dim listeProduit As New List(Of Integer)
            listeProduit = listeProduit.Union(listeQuantiteDebut).ToList()
            listeProduit = listeProduit.Union(listeQuantiteFin).ToList()

            ' Left join of each listed product to its quantity in the start calculation;
            ' DefaultIfEmpty keeps products that only the end calculation uses.
            Dim queryProduit = From prod In db.Produit.Where(Function(prod) listeProduit.Contains(prod.Code_produit) And prod.Code_user = CODE_TECHNICIEN_BASE And prod.Code_region_user = CODE_REGION_BASE)
                         From cal1 In db.QuantiteCalcul.Where(Function(cal1) cal1.Code_user = CODE_TECHNICIEN_BASE And cal1.Code_region_user = CODE_REGION_BASE And cal1.Code_produit = prod.Code_produit And Not IsNothing(calDebut) AndAlso cal1.Code_calcul = calDebut.Code_calcul) _
                         .DefaultIfEmpty()
            ' Second left join, to the end calculation; the nullable casts let the missing side
            ' give a null quantity, so Quantite1 holds the start amount and Quantite2 the end
            ' amount.
            Dim query = From prod In queryProduit _
                        From cal2 In db.QuantiteCalcul.Where(Function(cal2) cal2.Code_user = CODE_TECHNICIEN_BASE And cal2.Code_region_user = CODE_REGION_BASE And cal2.Code_produit = prod.prod.Code_produit And Not IsNothing(calFin) AndAlso cal2.Code_calcul = calFin.Code_calcul) _
                        .DefaultIfEmpty() _
                        Select New TableauRation() With
                                    {.Code_produit = prod.prod.Code_produit, _
                                    .Produit = prod.prod, _
                                    .Quantite1 = CType(prod.cal1.Quantite_MB, Nullable(Of Single)), _
                                    .Quantite2 = CType(cal2.Quantite_MB, Nullable(Of Single))}

            ' Distinct collapses identical rows produced by the two joins.
            Return query.Distinct.ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function


    Public Function RemplirTableauVelageDebut(ByVal calculVelage As Calcul, ByVal ageReference As Integer, ByVal pasProgression As Integer, ByVal ageMin As Integer, ByVal ageMax As Integer) As List(Of TableauRation)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' The whole table is built only inside this branch; otherwise execution falls through
            ' to the final Return Nothing.
            If Not IsNothing(pasProgression) And Not IsNothing(ageReference) Then
                Dim quanTot As Single
                Dim poidAdulte As Single

                'Récupération de la valeur du critere poids vif adulte
                'Recherche valeur critere Produit
                Dim valeurCriterePoids As Nullable(Of Single) = CalculCritereRepository.GetValeurCritere(CODE_CRITERE_POIDS_VIF, calculVelage.Code_calcul, -1, -1)

                ' Lookup order for the adult weight is the calculation's own criterion, then the
                ' breeder's production criterion, then the production reference value.
                If Not IsNothing(valeurCriterePoids) Then
                    poidAdulte = valeurCriterePoids
                Else
                    'recherche dans les critere reference margegenisse 
                    Dim listeCriteresReference As List(Of CritereProductionReference) = CritereProductionReferenceRepository.ChargerListeCriteresReference(calculVelage.Code_production)
                    ' The literal 3 is the same criterion code as CODE_CRITERE_POIDS_VIF; level,
                    ' race and phase come from the calculation.
                    Dim valeurCritereEleveur As Nullable(Of Single) = CritereProductionEleveurRepository.ChargerValeurCritereEleveur(calculVelage.Code_production, 0, calculVelage.Code_niveau, calculVelage.Code_race, calculVelage.Code_eleveur, 3, calculVelage.Code_phase)
                    If Not IsNothing(valeurCritereEleveur) Then
                        poidAdulte = valeurCritereEleveur
                    Else
                        poidAdulte = GestionDonnees.RenvoieCritereProductionReference(listeCriteresReference, 3, calculVelage.Code_production, calculVelage.Code_niveau, calculVelage.Code_race, 0, calculVelage.Code_phase)
                    End If
                End If

                'requete pour récupéérer tous les produits du calcul
                Dim listeProduitVelage = From quantCalcul In db.QuantiteCalcul.Where(Function(quantCalcul) quantCalcul.Code_calcul = calculVelage.Code_calcul And quantCalcul.Code_user = CODE_TECHNICIEN_BASE And quantCalcul.Code_region_user = CODE_REGION_BASE) _
                                  Select quantCalcul
                'tri du resultat par nom de produit
                Dim queryProduitVelage = listeProduitVelage.OrderBy(Function(quantCalcul) quantCalcul.ProduitX.Nom)

                If Not IsNothing(queryProduitVelage) Then
                    Dim listeRation As New List(Of TableauRation)

                    ' One table row per product of the calculation, in product name order.
                    For Each unProduit As QuantiteCalcul In queryProduitVelage
                        ' Counts only ages that pass the range filter, so it picks the next free
                        ' quantity column rather than following indiceProgression.
                        Dim indiceMois As Integer = 1
                        Dim indiceProgression As Integer
                        Dim uneLigneRation As New TableauRation With {.Code_produit = unProduit.Code_produit, .Produit = unProduit.ProduitX}
                        ' Five ages centred on ageReference; for example reference 12, step 3 and
                        ' range 8 to 20 give 6, 9, 12, 15, 18, where 6 is dropped, so 9 to 18 fill
                        ' Quantite1 to Quantite4 and Quantite5 stays unset.
                        For indiceProgression = -2 To 2
                            Dim ageRation As Integer
                            ageRation = ageReference + (indiceProgression * pasProgression)
                            If ageRation >= ageMin And ageRation <= ageMax Then

                                ' First throws when the chart has no row for this month at
                                ' CODE_NIVEAU; the catch then discards the whole table and the
                                ' method returns Nothing.
                                Dim poidsAbaque = (From abaq In db.AbaqueCroissance Where abaq.Code_niveau = CODE_NIVEAU And abaq.Mois = ageRation Select abaq.Poids).First
                                Dim coeffMaturite As Single
                                Dim demiPoidsVelage As Single

                                ' Maturity coefficient by adult weight band: 250 to under 350
                                ' gives 1.09, under 450 gives 1.2, under 550 gives 1.33, 550 and
                                ' above gives 1.5; below 250 the factor is simply 1.
                                If poidAdulte >= 250 Then
                                    If poidAdulte < 350 Then
                                        coeffMaturite = 1.09
                                    ElseIf poidAdulte < 450 Then
                                        coeffMaturite = 1.2
                                    ElseIf poidAdulte < 550 Then
                                        coeffMaturite = 1.33
                                    Else
                                        coeffMaturite = 1.5
                                    End If

                                    ' Factor is coeff × (1 − (chart weight − 200) × 8.33 / 10000);
                                    ' for adult 500 and chart 300 this is 1.33 × (1 − 0.0833) ≈
                                    ' 1.2192.
                                    Dim result As Nullable(Of Double) = coeffMaturite * (1 - ((((CType((poidsAbaque - 200), Nullable(Of [Single])) * 8.33) / 10000))))
                                    demiPoidsVelage = CType(result, Single)
                                Else
                                    demiPoidsVelage = 1
                                End If


                                ' Chart weight as a share of adult weight, scaled by the factor;
                                ' with the example above 300 / 500 × 1.2192 ≈ 0.7315, which then
                                ' multiplies the product's Quantite_MB.
                                quanTot = poidsAbaque / poidAdulte * demiPoidsVelage

                                ' Writes the scaled quantity into the column for this retained
                                ' age; a sixth retained age is impossible since only five ages are
                                ' tried.
                                Select Case indiceMois
                                    Case 1
                                        uneLigneRation.Quantite1 = unProduit.Quantite_MB * quanTot
                                    Case 2
                                        uneLigneRation.Quantite2 = unProduit.Quantite_MB * quanTot
                                    Case 3
                                        uneLigneRation.Quantite3 = unProduit.Quantite_MB * quanTot
                                    Case 4
                                        uneLigneRation.Quantite4 = unProduit.Quantite_MB * quanTot
                                    Case 5
                                        uneLigneRation.Quantite5 = unProduit.Quantite_MB * quanTot
                                End Select
                                indiceMois = indiceMois + 1
                            End If
                        Next
                        ' The row is added even when no age passed the filter, in which case none
                        ' of its quantities are set.
                        listeRation.Add(uneLigneRation)
                    Next

                    Return listeRation.ToList
                End If
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
        ' Reached after a caught exception or when the branch at the start of the Try is not
        ' taken.
        Return Nothing
    End Function

End Class
