Imports System.Deployment.Application
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Windows.Threading
Partial Public Class Ration
    Inherits Calcul
    Implements IDisposable

    ''' <summary>
    ''' Fills the need (bes), supply (app) and per-product values (valDos) for the two targets
    ''' chosen by MethodeCalculEquilibre. Target 1 goes to the *1 outputs and target 2 to the *2
    ''' outputs.
    ''' </summary>
    Public Sub RenvoieApportBesoinPourCalculEquilibre(
                        ByRef bes1 As Single,
                        ByRef bes2 As Single,
                        ByRef app1 As Single,
                        ByRef app2 As Single,
                        ByRef valDos1 As Single,
                        ByRef valDos2 As Single,
                        ByVal produit1 As ProduitCalcul,
                        Optional ByRef valDos11 As Single = 0,
                        Optional ByRef valDos21 As Single = 0,
                        Optional ByVal produit2 As produitCalcul = Nothing,
                        Optional donneesEnCours As DonneesCalcul = Nothing)


        Logger.EcritFunctionName((MethodBase.GetCurrentMethod()))

        ' Without explicit data, the current step's data are used.
        If IsNothing(donneesEnCours) Then donneesEnCours = Etapeencours.donnees

        ' If MethodeCalculEquilibre matches no case, every ByRef output keeps its incoming value.
        Select Case MethodeCalculEquilibre

            Case Declarations.OptionCouverture.UFL_MAT

                bes1 = donneesEnCours.Besoins.Ufl
                app1 = donneesEnCours.Apports.Ufl
                ' SingleOrDefault gives 0 when produit1 has no entry in ListeNutrimentsEnCours and
                ' throws when it has more than one. Products are matched by reference.
                valDos1 = (From nutr In ListeNutrimentsEnCours Where nutr.Produit Is produit1  Select nutr.ValeurMS).SingleOrDefault
                ' Without produit2, valDos11 and valDos21 keep the caller's values.
                If Not IsNothing(produit2) Then
                    valDos11 = (From nutr In ListeNutrimentsEnCours Where nutr.Produit Is produit2 Select nutr.ValeurMS).SingleOrDefault
                End If

                Select Case CorrectionViewModel.CorrectionsCalcul.SystemeProteique
                    Case SystemeProteique.MAEff
                        ' The need side reads MaEff67 while the supply side reads MaEff; PMS
                        ' follows the same pattern.
                        bes2 = donneesEnCours.Besoins.SystemeProteique.MaEff67
                        app2 = donneesEnCours.Apports.SystemeProteique.MaEff
                        valDos2 = (From nutr In ListeNutrimentsEnCours Where nutr.Produit Is produit1 Select nutr.ValeurMS).SingleOrDefault
                        If Not IsNothing(produit2) Then
                            valDos21 = (From nutr In ListeNutrimentsEnCours Where nutr.Produit Is produit2 Select nutr.ValeurMS).SingleOrDefault
                        End If
                    Case SystemeProteique.PMS
                        bes2 = donneesEnCours.Besoins.SystemeProteique.PMS67
                        app2 = donneesEnCours.Apports.SystemeProteique.PMS
                        valDos2 = (From nutr In ListeNutrimentsEnCours Where nutr.Produit Is produit1 Select nutr.ValeurMS).SingleOrDefault
                        If Not IsNothing(produit2) Then
                            valDos21 = (From nutr In ListeNutrimentsEnCours Where nutr.Produit Is produit2 Select nutr.ValeurMS).SingleOrDefault
                        End If

                    Case SystemeProteique.MAT
                        bes2 = donneesEnCours.Besoins.SystemeProteique.Mat
                        app2 = donneesEnCours.Apports.SystemeProteique.Mat
                        valDos2 = (From nutr In ListeNutrimentsEnCours Where nutr.Produit Is produit1 Select nutr.ValeurMS).SingleOrDefault
                        If Not IsNothing(produit2) Then
                            valDos21 = (From nutr In ListeNutrimentsEnCours Where nutr.Produit Is produit2 Select nutr.ValeurMS).SingleOrDefault
                        End If
                End Select


            Case Declarations.OptionCouverture.UFL_PDIN
                bes1 = donneesEnCours.Besoins.Ufl
                app1 = donneesEnCours.Apports.Ufl
                valDos1 = (From nutr In ListeNutrimentsEnCours Where nutr.Produit Is produit1 Select nutr.ValeurMS).SingleOrDefault
                If Not IsNothing(produit2) Then
                    valDos11 = (From nutr In ListeNutrimentsEnCours Where nutr.Produit Is produit2 Select nutr.ValeurMS).SingleOrDefault
                End If
                bes2 = donneesEnCours.Besoins.SystemeProteique.Pdin
                app2 = donneesEnCours.Apports.SystemeProteique.Pdin
                valDos2 = (From nutr In ListeNutrimentsEnCours Where nutr.Produit Is produit1 Select nutr.ValeurMS).SingleOrDefault
                If Not IsNothing(produit2) Then
                    valDos21 = (From nutr In ListeNutrimentsEnCours Where nutr.Produit Is produit2 Select nutr.ValeurMS).SingleOrDefault
                End If

            Case Declarations.OptionCouverture.UFL_PDIE
                bes1 = donneesEnCours.Besoins.Ufl
                app1 = donneesEnCours.Apports.Ufl
                valDos1 = (From nutr In ListeNutrimentsEnCours Where nutr.Produit Is produit1 Select nutr.ValeurMS).SingleOrDefault
                If Not IsNothing(produit2) Then
                    valDos11 = (From nutr In ListeNutrimentsEnCours Where nutr.Produit Is produit2 Select nutr.ValeurMS).SingleOrDefault
                End If

                bes2 = donneesEnCours.Besoins.SystemeProteique.Pdie
                app2 = donneesEnCours.Apports.SystemeProteique.Pdie
                valDos2 = (From nutr In ListeNutrimentsEnCours Where nutr.Produit Is produit1 Select nutr.ValeurMS).SingleOrDefault
                If Not IsNothing(produit2) Then
                    valDos21 = (From nutr In ListeNutrimentsEnCours Where nutr.Produit Is produit2 Select nutr.ValeurMS).SingleOrDefault
                End If


            Case Declarations.OptionCouverture.PDIN_PDIE
                bes1 = donneesEnCours.Besoins.SystemeProteique.Pdin
                app1 = donneesEnCours.Apports.SystemeProteique.Pdin
                valDos1 = (From nutr In ListeNutrimentsEnCours Where nutr.Produit Is produit1 Select nutr.ValeurMS).SingleOrDefault
                If Not IsNothing(produit2) Then
                    valDos11 = (From nutr In ListeNutrimentsEnCours Where nutr.Produit Is produit2 Select nutr.ValeurMS).SingleOrDefault
                End If

                bes2 = donneesEnCours.Besoins.SystemeProteique.Pdie
                app2 = donneesEnCours.Apports.SystemeProteique.Pdie
                valDos2 = (From nutr In ListeNutrimentsEnCours Where nutr.Produit Is produit1 Select nutr.ValeurMS).SingleOrDefault
                If Not IsNothing(produit2) Then
                    valDos21 = (From nutr In ListeNutrimentsEnCours Where nutr.Produit Is produit2 Select nutr.ValeurMS).SingleOrDefault
                End If
        End Select

    End Sub



    ''' <summary>
    ''' Calcule la quantité à apporter avec un seul produit et indique si c'est possible
    ''' </summary>
    Public Shared Function CouvrirAvecUnProduit(ByRef qte1 As Single, bes1 As Single, bes2 As Single, app1 As Single, app2 As Single, coeffBes1 As Single, coeffBes2 As Single) As Boolean
        Logger.EcritFunctionName((MethodBase.GetCurrentMethod()))

        qte1 = 0
        ' Returns False only when both targets are already in strict surplus.
        If bes1 - app1 < 0 And bes2 - app2 < 0 Then Return False

        ' With both coefficients set, the larger quantity is kept so that both needs are covered.
        ' Example: shortfalls 2 and 300 with coefficients 0.5 and 100 give 4 and 3, so 4 is kept.
        If coeffBes1 <> 0 And coeffBes2 <> 0 Then
            qte1 = (bes1 - app1) / coeffBes1
            Dim qte1bis = (bes2 - app2) / coeffBes2
            If qte1bis > qte1 Then qte1 = qte1bis
        Else
            If coeffBes1 <> 0 Then qte1 = (bes1 - app1) / coeffBes1
            If coeffBes2 <> 0 Then qte1 = (bes2 - app2) / coeffBes2
        End If
        ' Any nonzero quantity, negative included, counts as a result. Zero coefficients on both
        ' targets leave 0 and return False.
        If qte1 <> 0 Then
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Calcule les quantités à apporter avec deux produits et indique si c'est possible
    ''' </summary>
    Public Shared Function CouvrirAvecDeuxProduits(ByRef qte1 As Single, ByRef qte2 As Single, bes1 As Single, bes2 As Single, app1 As Single, app2 As Single, coeffBes1Prod1 As Single, coeffBes1Prod2 As Single, coeffBes2Prod1 As Single, coeffBes2Prod2 As Single) As Boolean
        Logger.EcritFunctionName((MethodBase.GetCurrentMethod()))


        qte1 = 0
        qte2 = 0
        ' Supply strictly above both needs means nothing to add: success with zero quantities. An
        ' exact match on either target still goes through the solve.
        If app1 > bes1 And app2 > bes2 Then Return True

        '------------------------Degré de liberté 1------------------------------
        If coeffBes1Prod1 <> 0 Then
            ' Degree of freedom 1 solves c11*q1 + c12*q2 = bes1 - app1 and c21*q1 + c22*q2 = bes2
            ' - app2 (c11 = coeffBes1Prod1, c12 = coeffBes1Prod2, c21 = coeffBes2Prod1, c22 =
            ' coeffBes2Prod2) by eliminating q1 through the first equation. Example: c11 = 1, c12
            ' = 0.5, c21 = 50, c22 = 200 and shortfalls 3 and 400 give a divisor of 200 - 0.5*50/1
            ' = 175, q2 = (400 - 50*3)/175 ≈ 1.43, then q1 = 3 - 0.5*1.43 ≈ 2.29.
            If coeffBes2Prod2 - coeffBes1Prod2 * coeffBes2Prod1 / coeffBes1Prod1 <> 0 Then
                qte2 = (bes2 - app2 - coeffBes2Prod1 * (bes1 - app1) / coeffBes1Prod1) / (coeffBes2Prod2 - coeffBes1Prod2 * coeffBes2Prod1 / coeffBes1Prod1)
            End If
        End If
        ' A negative product 2 is clamped to zero before back-substitution, so q1 then has to
        ' cover target 1 by itself.
        If qte2 < 0 Then qte2 = 0

        If coeffBes1Prod1 <> 0 Then qte1 = (bes1 - app1 - coeffBes1Prod2 * qte2) / coeffBes1Prod1

        'Si indice de replétion recommande un produit avec quantité négative
        'Alors on change de degré de liberté
        If qte1 < 0 Then
            ' A negative product 1 is dropped and product 2 alone covers target 1. Target 2 is
            ' only looked at again in the residual check below.
            qte1 = 0
            If coeffBes1Prod2 <> 0 Then qte2 = (bes1 - app1) / coeffBes1Prod2
        End If

        ' Each target may stay short by at most 0.01 in its own unit. A larger gap on either
        ' target restarts with degree of freedom 2, which eliminates q1 through the second
        ' equation instead. The degree 2 result is returned without repeating this check.
        If qte1 * coeffBes1Prod1 + qte2 * coeffBes1Prod2 + app1 - bes1 < -0.01 Or qte1 * coeffBes2Prod1 + qte2 * coeffBes2Prod2 + app2 - bes2 < -0.01 Then
            'il reste des besoins non satisfaits : changement de degré de liberté

            'si l'un des produits apporte bcp d eproteine soluble, l'indice de replétion peut recommander un apport total de cet aliment superieur au besoin en protéine
            'donc le calcul fait plus haut confduit à une quantité nulle car on ne teste que l'astuce 1 
            'on recommence le calcul avec l'autre astuce
            'degré de liberté 2
            qte1 = 0
            qte2 = 0
            If coeffBes2Prod1 <> 0 Then
                If coeffBes1Prod2 - coeffBes2Prod2 * coeffBes1Prod1 / coeffBes2Prod1 <> 0 Then
                    qte2 = (bes1 - app1 - coeffBes1Prod1 * (bes2 - app2) / coeffBes2Prod1) / (coeffBes1Prod2 - coeffBes2Prod2 * coeffBes1Prod1 / coeffBes2Prod1)
                End If
            End If
            If qte2 < 0 Then qte2 = 0

            If coeffBes2Prod1 <> 0 Then qte1 = (bes2 - app2 - coeffBes2Prod2 * qte2) / coeffBes2Prod1
            'Si indice de replétion recommande un produit avec quantité négative
            'Alors on change de degré de liberté
            If qte1 < 0 Then
                qte1 = 0
                If coeffBes2Prod2 <> 0 Then qte2 = (bes2 - app2) / coeffBes2Prod2
            End If
        End If
        'Si pas de solution avec deux produits, on choisi le produit avec lequel le calcul donne une quantité non nulle
        'Et on complette avec du MS
        'Si les deux produits sont possibles, la fonction principale choisit parmi ces deux cas, le plus economique
        If qte1 = 0 And qte2 = 0 Then
            If Not CouvrirAvecUnProduit(qte1, bes1, bes2, app1, app2, coeffBes1Prod1, coeffBes2Prod1) Then
                If Not CouvrirAvecUnProduit(qte2, bes1, bes2, app1, app2, coeffBes1Prod2, coeffBes2Prod2) Then
                    Return False
                Else
                    Return True
                End If
            Else
                Return True
            End If
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Same two-equation solve as CouvrirAvecDeuxProduits, but on surpluses (app - bes): the
    ''' quantities are what must be taken away.
    ''' </summary>
    Public Shared Function DiminuerAvecDeuxProduits(ByRef qte1 As Single, ByRef qte2 As Single, bes1 As Single, bes2 As Single, app1 As Single, app2 As Single, coeffBes1Prod1 As Single, coeffBes1Prod2 As Single, coeffBes2Prod1 As Single, coeffBes2Prod2 As Single) As Boolean
        Logger.EcritFunctionName((MethodBase.GetCurrentMethod()))

        qte1 = 0
        qte2 = 0
        ' When neither surplus reaches 0.05, nothing is removed and the call succeeds with zero
        ' quantities.
        If app1 - bes1 < 0.05 And app2 - bes2 < 0.05 Then Return True

        '------------------------Degré de liberté 1------------------------------
        If coeffBes1Prod1 <> 0 Then
            If coeffBes2Prod2 - coeffBes1Prod2 * coeffBes2Prod1 / coeffBes1Prod1 <> 0 Then
                qte2 = (app2 - bes2 - coeffBes2Prod1 * (app1 - bes1) / coeffBes1Prod1) / (coeffBes2Prod2 - coeffBes1Prod2 * coeffBes2Prod1 / coeffBes1Prod1)
            End If
        End If
        If qte2 < 0 Then qte2 = 0

        '------------------------Lever ambiguité degré de liberté------------------------------
        If coeffBes1Prod1 <> 0 Then qte1 = (app1 - bes1 - coeffBes1Prod2 * qte2) / coeffBes1Prod1

        'Si indice de replétion recommande un produit avec quantité négative
        'Alors on change de degré de liberté
        If qte1 < 0 Then
            qte1 = 0
            If coeffBes1Prod2 <> 0 Then qte2 = (app1 - bes1) / coeffBes1Prod2
        End If


        ' The reduction may fall short of either surplus by at most 0.01 before degree of freedom
        ' 2 is tried.
        If qte1 * coeffBes1Prod1 + qte2 * coeffBes1Prod2 + bes1 - app1 < -0.01 Or qte1 * coeffBes2Prod1 + qte2 * coeffBes2Prod2 + bes2 - app2 < -0.01 Then
            'il reste des besoins non satisfaits : changement de degré de liberté

            'si l'un des produits apporte bcp d'proteine soluble, l'indice de replétion peut recommander un apport total de cet aliment superieur au besoin en protéine
            'donc le calcul fait plus haut confduit à une quantité nulle car on ne teste que l'astuce 1 
            'on recommence le calcul avec l'autre astuce
            'degré de liberté 2
            qte1 = 0
            qte2 = 0
            If coeffBes2Prod1 <> 0 Then
                If coeffBes1Prod2 - coeffBes2Prod2 * coeffBes1Prod1 / coeffBes2Prod1 <> 0 Then
                    qte2 = (app1 - bes1 - coeffBes1Prod1 * (app2 - bes2) / coeffBes2Prod1) / (coeffBes1Prod2 - coeffBes2Prod2 * coeffBes1Prod1 / coeffBes2Prod1)
                End If
            End If
            If qte2 < 0 Then qte2 = 0

            If coeffBes2Prod1 <> 0 Then qte1 = (app2 - bes2 - coeffBes2Prod2 * qte2) / coeffBes2Prod1
            'Si indice de replétion recommande un produit avec quantité négative
            'Alors on change de degré de liberté
            If qte1 < 0 Then
                qte1 = 0
                If coeffBes2Prod2 <> 0 Then qte2 = (app2 - bes2) / coeffBes2Prod2
            End If
        End If
        'Si pas de solution avec deux produits, on choisi le produit avec lequel le calcul donne une quantité non nulle
        'Et on complette avec du MS
        'Si les deux produits sont possibles, la fonction principale choisit parmi ces deux cas, le plus economique
        If qte1 = 0 And qte2 = 0 Then
            ' Same one-product fallback as when covering, with needs and supplies swapped so that
            ' the surpluses are reduced.
            If Not CouvrirAvecUnProduit(qte1, app1, app2, bes1, bes2, coeffBes1Prod1, coeffBes2Prod1) Then
                If Not CouvrirAvecUnProduit(qte2, app1, app2, bes1, bes2, coeffBes1Prod2, coeffBes2Prod2) Then
                    Return False
                Else
                    Return True
                End If
            Else
                Return True
            End If
        Else
            Return True
        End If

    End Function

#Region "Vérificateurs"

    Function VerifieTableauCI() As Boolean
        Logger.EcritFunctionName((MethodBase.GetCurrentMethod()))

        ' No table at Niveau_maximum_complementation gives Nothing and the check passes. More than
        ' one such table throws.
        Dim lignesTableauCI = (From tableau As TableauComplementation In [EtapeEnCours].TableauCI Where tableau.NiveauEnCours.Valeur = Niveau_maximum_complementation Select tableau).SingleOrDefault
        Dim nbreProduitSansQuantite As Integer

        If Not IsNothing(lignesTableauCI) Then
            For Each produit As produitcalcul In lignesTableauCI.NiveauEnCours.Donnees.ListeProduitCalcul
                ' Only a Nothing quantity counts as blank. A quantity of zero is filled in.
                If IsNothing(produit.Quantite_MS) Then
                    nbreProduitSansQuantite += 1
                End If
            Next
        End If

        ' At most two blank columns are accepted. lignesTableauCI cannot be Nothing here, because
        ' the count only grows inside the loop over it.
        If nbreProduitSansQuantite > 2 Then
            FunctionsApplication.MsgBox(TraitementChaines.Traduire("Ligne ", False, False, "") & lignesTableauCI.NiveauEnCours.Valeur & " : " & TraitementChaines.Traduire("Seules deux colonnes peuvent être laissées vides, renseignez les autres !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Return False
        Else
            Return True
        End If

    End Function


#End Region

End Class
