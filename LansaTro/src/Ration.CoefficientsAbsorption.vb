' Supplies per-nutrient coefficients and a litter weight to the ration calculation, and refreshes
' nutrient rows from a parent ration. RenvoieCAR is the entry point for coefficients. It passes
' codes 31 and 33 to RenvoieCarPCa, which reads the current step's nutrient list in DonneesCalcul.
' It derives code 57 from the value of nutrient 42 and the workshop code. RenvoiePoidsPortee reads
' the PoidsPortee table through Db. ChargerListeNutrimentsRationFinEngraissement needs
' RationParent and both rations' product and nutrient lists to be loaded first.
Imports System.Reflection
Imports Torvoro.CalculValeurNutriment

Partial Public Class Ration
    Inherits Calcul
    Implements IDisposable

#Region "Lists Collections Local Variables"

    ''' <summary>
    ''' Starts from a fixed default: 0.7 for code 31, 0.45 for 33 and 0.7 for any other code. It
    ''' replaces that with a ratio only when the matching intake in Apports is nonzero. Other codes
    ''' leave PACa at 0, so they always return 0.7.
    ''' </summary>
    Public Shared Function RenvoieCarPCa(codeNutriment As Integer, donneesEnCours As DonneesCalcul) As Single
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        Dim CAR As Single
        Dim PACa As Single = 0

        Select Case codeNutriment

            Case 31 'P
                CAR = 0.7
                PACa = donneesEnCours.Apports.P

            Case 33 'Ca
                CAR = 0.45
                PACa = donneesEnCours.Apports.Ca
            Case Else : CAR = 0.7

        End Select


        If PACa <> 0 Then
            Select Case codeNutriment

                Case 31 'P
                    ' For code 31 the result is nutrient 32's value divided by nutrient 31's
                    ' value. SingleOrDefault throws if either code appears more than once in the
                    ' list.
                    Dim quantiteLys As Single = Val((From nutr In donneesEnCours.ListeNutrimentsEtapeEnCours
                                           Where nutr.Code_nutriment = 32
                                           Select nutr.Valeur).SingleOrDefault)
                    Dim quantitePhy As Single = Val((From nutr In donneesEnCours.ListeNutrimentsEtapeEnCours
                                           Where nutr.Code_nutriment = 31
                                           Select nutr.Valeur).SingleOrDefault)


                    ' A zero denominator gives 0, not the 0.7 default. Code 33 below follows the
                    ' same pattern with nutrient 39 over nutrient 33.
                    If quantitePhy <> 0 Then
                        CAR = quantiteLys / quantitePhy
                    Else
                        CAR = 0
                    End If

                Case 33 'Ca
                    Dim quantiteThr As Single = Val((From nutr In donneesEnCours.ListeNutrimentsEtapeEnCours
                                           Where nutr.Code_nutriment = 39
                                           Select nutr.Valeur).SingleOrDefault)
                    Dim quantiteCa As Single = Val((From nutr In donneesEnCours.ListeNutrimentsEtapeEnCours
                                           Where nutr.Code_nutriment = 33
                                           Select nutr.Valeur).SingleOrDefault)
                    If quantiteCa <> 0 Then
                        CAR = quantiteThr / quantiteCa
                    Else
                        CAR = 0
                    End If
            End Select

        End If

        Return CAR

    End Function

    ''' <summary>
    ''' The defaults set by the first Select are overwritten in every branch of the second one.
    ''' Codes 31 and 33 return before codeAtelier is read, and unhandled codes give 1.
    ''' </summary>
    Public Shared Function RenvoieCAR(codeNutriment As Integer, donneesEnCours As DonneesCalcul, codeAtelier As Integer) As Single

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        Dim CAR As Single

        Select Case codeNutriment

            Case 31 'P
                CAR = 0.7
            Case 33 'Ca
                CAR = 0.45
            Case Else : CAR = 1
        End Select


        Select Case codeNutriment
            Case 31, 33 : Return RenvoieCarPCa(codeNutriment, donneesEnCours)

            Case 42
                CAR = 0.9

            Case 57

                ' Code 57 turns nutrient 42's value into a linear formula chosen by codeAtelier. A
                ' value of 20 gives 33.6 - 5.8 = 27.8 for workshops 1, 2, 3 and 6, and 55.1 - 8.2
                ' = 46.9 for 4, 5 and 7. Any other workshop returns the raw value.
                CAR = Val((From nutr In donneesEnCours.ListeNutrimentsEtapeEnCours
                           Where nutr.Code_nutriment = 42
                           Select nutr.Valeur).SingleOrDefault)

                Select Case codeAtelier
                    Case 1, 2, 3, 6
                        CAR = 33.6 - (0.29 * CAR)
                    Case 4, 5, 7
                        CAR = 55.1 - (0.41 * CAR)
                End Select
            Case Else : CAR = 1

        End Select

        Return CAR
    End Function


    Public Function RenvoiePoidsPortee(nbAgneaux As Single, PV As Single) As Single


        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        Dim poidsPorteeRetourne As Single
        Dim poidsPorteeDefaut As Single

        Dim listPoidsPortee = Db.PoidsPortee.Select(Function(poids) poids).ToList

        ' This exact lookup sits outside the Try, so duplicate rows for one (nbAgneaux, PV) pair
        ' throw to the caller. A matching row that holds 0 is treated as missing.
        poidsPorteeDefaut = Val((From pp In listPoidsPortee
                                 Where pp.Nb_agneaux = nbAgneaux And pp.Poids = PV
                                 Select pp.Poids_portee).SingleOrDefault)
        If poidsPorteeDefaut = 0 Then

            ' If PV or nbAgneaux lies outside the table, the nearest edge of the table is used.
            ' With an empty table, Min or Max throws and the empty Catch then returns 0.
            Try
                ' These four bounds are the nearest grid values at or below and at or above each
                ' input. When an input equals a grid value, both of its bounds equal it.
                Dim poidsMIN As Single = (From pp In listPoidsPortee
                                          Where pp.Poids <= PV
                                          Select pp.Poids).DefaultIfEmpty(listPoidsPortee.Min(Function(pp) pp.Poids)).Max


                Dim poidsMAX As Single = (From pp In listPoidsPortee
                                          Where pp.Poids >= PV
                                          Select pp.Poids).DefaultIfEmpty(listPoidsPortee.Max(Function(pp) pp.Poids)).Min

                Dim nbMIN As Single = (From pp In listPoidsPortee
                                       Where pp.Nb_agneaux <= nbAgneaux
                                       Select pp.Nb_agneaux).DefaultIfEmpty(listPoidsPortee.Min(Function(pp) pp.Nb_agneaux)).Max
                Dim nbMAX As Single = (From pp In listPoidsPortee
                                       Where pp.Nb_agneaux >= nbAgneaux
                                       Select pp.Nb_agneaux).DefaultIfEmpty(listPoidsPortee.Max(Function(pp) pp.Nb_agneaux)).Min

                ' Corners are read by exact match. A duplicate corner row throws inside the Try,
                ' which leaves the result at 0.
                Dim nb6Kg As Single = (From pp In listPoidsPortee
                                       Where pp.Poids = poidsMAX And pp.Nb_agneaux = nbMIN
                                        Select pp.Poids_portee).SingleOrDefault
                Dim nb4Kg As Single = (From pp In listPoidsPortee
                                       Where pp.Poids = poidsMIN And pp.Nb_agneaux = nbMIN
                                       Select pp.Poids_portee).SingleOrDefault
                Dim nb6KgNb8 As Single = (From pp In listPoidsPortee
                                          Where pp.Poids = poidsMAX And pp.Nb_agneaux = nbMAX
                                          Select pp.Poids_portee).SingleOrDefault
                Dim nb4KgNb8 As Single = (From pp In listPoidsPortee
                                          Where pp.Poids = poidsMIN And pp.Nb_agneaux = nbMAX
                                          Select pp.Poids_portee).SingleOrDefault


                ' Interpolates along weight at nbMIN (PA8) and nbMAX (PB8), then along lamb count,
                ' with fixed steps of 10 and 0.5. Take weights 40/50 and counts 1/1.5, with
                ' corners 4 and 5 at count 1 and 6 and 7 at count 1.5. For PV 45 and nbAgneaux
                ' 1.25, PA8 = 4 + 0.1*5 = 4.5 and PB8 = 6.5, so the result is 4.5 + 4*0.25 = 5.5.
                Dim PA8 As Single = nb4Kg + (((nb6Kg - nb4Kg) / 10) * (PV - poidsMIN))
                Dim PB8 As Single = nb4KgNb8 + (((nb6KgNb8 - nb4KgNb8) / 10) * (PV - poidsMIN))
                poidsPorteeDefaut = PA8 + (((PB8 - PA8) / (0.5)) * (nbAgneaux - nbMIN))
            Catch : End Try

        End If

        poidsPorteeRetourne = poidsPorteeDefaut
        Return poidsPorteeRetourne


    End Function
    ''' <summary>
    ''' Charge la liste des nutriments de la ration de fin d'engraissement
    ''' </summary>
    Public Sub ChargerListeNutrimentsRationFinEngraissement()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' Collects each product code found in both this ration and RationParent, once only. Exit
        ' For stops the inner scan at the first match.
        Dim listeProduitsParentCharges As New List(Of Integer)
        For Each produit In ListeAllProduits
            If Not listeProduitsParentCharges.Contains(produit.Code_produit) Then
                For Each produitParent In RationParent.ListeAllProduits
                    If Not listeProduitsParentCharges.Contains(produitParent.Code_produit) Then
                        If produitParent.Code_produit = produit.Code_produit Then
                            listeProduitsParentCharges.Add(produitParent.Code_produit) : Exit For
                        End If
                    End If
                Next
            End If
        Next

        For Each codeProduit In listeProduitsParentCharges
            ' Removing before adding leaves each shared product with only the parent's rows,
            ' cloned, in both lists. Products the parent lacks keep their own rows.
            ListeNutrimentsEnCours.RemoveAll(Function(nutr) nutr.Code_produit = codeProduit)
            ListeNutrimentsSansMinerauxCalcul.RemoveAll(Function(nutr) nutr.Code_produit = codeProduit)

            Dim listeTemp = (From nut In RationParent.ListeNutrimentsEnCours
                             Where nut.Code_produit = codeProduit
                             Select nut).ToList

            ListeNutrimentsEnCours.AddRange(FunctionsApplication.CloneListe(listeTemp))

            Dim liste1 = (From nut In RationParent.ListeNutrimentsSansMinerauxCalcul
                          Where nut.Code_produit = codeProduit
                          Select nut).ToList

            ListeNutrimentsSansMinerauxCalcul.AddRange(FunctionsApplication.CloneListe(liste1))
        Next
    End Sub

#End Region

End Class
