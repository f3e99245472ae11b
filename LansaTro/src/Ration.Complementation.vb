' Fills in the ration calculation's complementation step by opening a new stage as a copy of the
' current one, then setting Quantite_MB for the one or two cumulated products that still lack
' Quantite_MS. The goal is for the summed Quantite_MS of MSFI-type products to reach the MSFI
' requirement. A first estimate divides the shortfall by the products' nutrient 1 value, then
' RecalculApportsBesoins and a short correction loop move the total towards the target. State
' passes through EtapeEnCours, which SetEtapeSuivant and SetEtapePrecedent move, and through
' ListeNutrimentsEnCours.
Imports Torvoro.Sandiwin.CalculRation
Imports System.Xml.Serialization

Partial Public Class Ration
    Inherits Calcul
    Implements IDisposable

#Region "Methodes"

    ''' <summary>
    ''' Returns True when one or two cumulated products have no Quantite_MS and their Quantite_MB
    ''' has been solved. Otherwise it steps back to the previous stage and returns False. The target
    ''' is Besoins.MSFI, compared with the summed Quantite_MS of every cumulated product whose
    ''' ProduitX.EstUnTypeMSFI() is true.
    ''' </summary>
    Public Function CalculeComplementationEtape4() As Boolean
        Dim CalculOK As Boolean

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim nbProdMSFI As Integer = 0
        Dim CodeProduit1 As Integer = 0
        Dim CodeProduit2 As Integer = 0
        Dim CodeGroupeProduit1 As Integer = 0
        Dim CodeGroupeProduit2 As Integer = 0
        Dim Pourcentage1 As Single = 0
        Dim Pourcentage2 As Single = 0
        Dim qMB1 As Single
        Dim MSFITotal As Single = 0
        Dim etapeTempo As EtapeCalcul

        ' Pushes the cumulated quantities onto the calculation products with the same Code_produit
        ' before the stage is copied, so the new stage starts from them; products with no match
        ' are left unchanged.
        For Each produit As ProduitCalcul In EtapeEnCours.Donnees.ListeProduitCumulee
            Dim produitCp As ProduitCalcul = produit
            Dim produitTempo = (From prod In EtapeEnCours.Donnees.ListeProduitCalcul Where prod.Code_produit = produitCp.Code_produit).FirstOrDefault
            If Not IsNothing(produitTempo) Then
                produitTempo.Quantite_MS = produitCp.Quantite_MS
                produitTempo.Quantite_MB = produitCp.Quantite_MB
            End If
        Next

        ' Keeps a handle on the finished stage, because after SetEtapeSuivant EtapeEnCours refers
        ' to the new one. etapeTempo is then the only source for the copies, the unset-product
        ' scan and the first requirement read.
        etapeTempo = EtapeEnCours

        SetEtapeSuivant()
        EtapeEnCours.Donnees.ListeProduitCalcul = New List(Of ProduitCalcul)

        ' Each product is copied into a new ProduitCalcul, so later quantity changes land on the
        ' new stage only; list order is kept, which the IndexOf lookup below relies on.
        For Each produit As ProduitCalcul In etapeTempo.Donnees.ListeProduitCalcul
            Dim produitTempo As New ProduitCalcul
            produitTempo.CopyFrom(produit)
            EtapeEnCours.Donnees.ListeProduitCalcul.Add(produitTempo)
        Next

        EtapeEnCours.Donnees.ListeProduitCumulee = New List(Of ProduitCalcul)

        For Each produit As ProduitCalcul In etapeTempo.Donnees.ListeProduitCumulee
            Dim produitTempo As New ProduitCalcul
            produitTempo.CopyFrom(produit)
            EtapeEnCours.Donnees.ListeProduitCumulee.Add(produitTempo)
        Next

        RecalculeTout()

        ' Products without Quantite_MS are the ones to solve. The first sets product 1, any later
        ' one overwrites product 2, and the count picks the branch below; a third unset product
        ' makes the count 3 and the method fails.
        For Each produit In etapeTempo.Donnees.ListeProduitCumulee
            If IsNothing(produit.Quantite_MS) Then
                If CodeProduit1 = 0 Then
                    CodeProduit1 = produit.Code_produit
                    Pourcentage1 = Val(produit.Pourcentage)
                    CodeGroupeProduit1 = produit.Code_groupe_produit
                Else
                    CodeProduit2 = produit.Code_produit
                    Pourcentage2 = Val(produit.Pourcentage)
                    CodeGroupeProduit2 = produit.Code_groupe_produit
                End If
                nbProdMSFI += 1
            End If

            ' Clears, on the new stage's copy (same position in its list), the percentage of
            ' products whose quantity is already set; the previous stage keeps its own.
            If Not IsNothing(produit.Quantite_MS) And Not IsNothing(produit.Pourcentage) Then
                EtapeEnCours.Donnees.ListeProduitCumulee(etapeTempo.Donnees.ListeProduitCumulee.IndexOf(produit)).Pourcentage = Nothing
            End If
        Next

        If nbProdMSFI = 1 Or nbProdMSFI = 2 Then
            If nbProdMSFI = 2 Then
                ' Aggregate is seeded with MSFITotal, so it must be 0 here; the later resets to 0
                ' before each sum exist for the same reason.
                MSFITotal = EtapeEnCours.Donnees.ListeProduitCumulee.Where(Function(item) item.ProduitX.EstUnTypeMSFI()).Aggregate(MSFITotal, Function(current, item) current + Val(item.Quantite_MS))

                Dim produitMB1 = (From prod In EtapeEnCours.Donnees.ListeProduitCumulee Where prod.Code_produit = CodeProduit1).FirstOrDefault
                Dim produitMB2 = (From prod In EtapeEnCours.Donnees.ListeProduitCumulee Where prod.Code_produit = CodeProduit2).FirstOrDefault

                Dim nutrimentMB1 = (From nutr In ListeNutrimentsEnCours Where nutr.CodeProduit = CodeProduit1 And nutr.CodeNutriment = 1).FirstOrDefault
                Dim valeurMB1 As Single = 0
                If Not IsNothing(nutrimentMB1) Then
                    valeurMB1 = nutrimentMB1.Valeur
                End If

                Dim nutrimentMB2 = (From nutr In ListeNutrimentsEnCours Where nutr.CodeProduit = CodeProduit2 And nutr.CodeNutriment = 1).FirstOrDefault
                Dim valeurMB2 As Single = 0
                If Not IsNothing(nutrimentMB2) Then
                    valeurMB2 = nutrimentMB2.Valeur
                End If

                ' Percentage-weighted nutrient 1 value of the two-product mix; for example, values
                ' 30 and 35 at 60% and 40% give (1800 + 1400) / 100 = 32.
                Dim valeurProteineMBTotale = (valeurMB1 * Pourcentage1 + valeurMB2 * Pourcentage2) / 100

                ' Quantity of mix needed to close the shortfall, floored at 0. For example, a
                ' shortfall of 320 at a value of 32 gives 1000, split as 600 and 400. A mix with
                ' no dry-matter value (nutrient 1) cannot close the shortfall: 0.
                qMB1 = If(valeurProteineMBTotale <> 0, Math.Max((Val(etapeTempo.Donnees.Besoins.MSFI) - Val(MSFITotal)) * 100 / valeurProteineMBTotale, 0), 0)
                produitMB1.Quantite_MB = qMB1 * Pourcentage1 / 100
                produitMB2.Quantite_MB = qMB1 * Pourcentage2 / 100

                ' Recomputes contributions so each product's Quantite_MS reflects the new
                ' Quantite_MB before the total is summed again.
                RecalculApportsBesoins()
                MSFITotal = 0

                MSFITotal = EtapeEnCours.Donnees.ListeProduitCumulee.Where(Function(item) item.ProduitX.EstUnTypeMSFI()).Aggregate(MSFITotal, Function(current, item) current + Val(item.Quantite_MS))

                Dim iter As Integer = 1
                ' Refines at most four times (iter 1 to 4) while the total is more than 0.1 from
                ' the requirement. Each pass adds the remaining gap converted by the same mix
                ' value; for example, a gap of 3.2 at 32 adds 10, split 6 and 4. Math.Max keeps
                ' each quantity at or above 0 when a pass overshoots. The first estimate reads the
                ' requirement from etapeTempo, the loop from the new stage.
                While Math.Abs(MSFITotal - EtapeEnCours.Donnees.Besoins.MSFI) > 0.1 And iter < 5
                    qMB1 = If(valeurProteineMBTotale <> 0, (Val(EtapeEnCours.Donnees.Besoins.MSFI) - Val(MSFITotal)) * 100 / valeurProteineMBTotale, 0)
                    produitMB1.Quantite_MB = Math.Max(Val(produitMB1.Quantite_MB) + qMB1 * Pourcentage1 / 100, 0)
                    produitMB2.Quantite_MB = Math.Max(Val(produitMB2.Quantite_MB) + qMB1 * Pourcentage2 / 100, 0)
                    RecalculApportsBesoins()
                    MSFITotal = 0
                    MSFITotal = EtapeEnCours.Donnees.ListeProduitCumulee.Where(Function(item) item.ProduitX.EstUnTypeMSFI()).Aggregate(MSFITotal, Function(current, item) current + Val(item.Quantite_MS))
                    iter += + 1
                End While
                ' Full recalculation once the quantities are final.
                RecalculeTout()
                CalculOK = True

            Else
                ' Same solve for a single product: its own nutrient 1 value replaces the weighted
                ' mix value, and the whole quantity goes to it.
                MSFITotal = EtapeEnCours.Donnees.ListeProduitCumulee.Where(Function(item) item.ProduitX.EstUnTypeMSFI()).Aggregate(MSFITotal, Function(current, item) current + Val(item.Quantite_MS))

                Dim produitMB = (From prod In EtapeEnCours.Donnees.ListeProduitCumulee Where prod.Code_produit = CodeProduit1).FirstOrDefault
                Dim nutrProteine = (From nutr In ListeNutrimentsEnCours Where nutr.CodeProduit = CodeProduit1 And nutr.CodeNutriment = 1).FirstOrDefault
                Dim valeurProteine As Single = 0
                If Not IsNothing(nutrProteine) Then
                    valeurProteine = nutrProteine.Valeur
                End If
                Dim valeurProteineMB As Single = valeurProteine

                ' Single product: for example, a shortfall of 50 at a value of 25 gives 200.
                ' A product with no dry-matter value (nutrient 1) cannot close the shortfall: 0.
                qMB1 = If(valeurProteineMB <> 0, Math.Max((Val(etapeTempo.Donnees.Besoins.MSFI) - Val(MSFITotal)) * 100 / valeurProteineMB, 0), 0)
                produitMB.Quantite_MB = qMB1

                RecalculApportsBesoins()

                MSFITotal = 0
                MSFITotal = EtapeEnCours.Donnees.ListeProduitCumulee.Where(Function(item) item.ProduitX.EstUnTypeMSFI()).Aggregate(MSFITotal, Function(current, item) current + Val(item.Quantite_MS))

                Dim iter As Integer = 1
                ' Same bounded refinement as the two-product branch, with the whole correction
                ' applied to the single product.
                While Math.Abs(MSFITotal - EtapeEnCours.Donnees.Besoins.MSFI) > 0.1 And iter < 5
                    qMB1 = If(valeurProteineMB <> 0, (Val(EtapeEnCours.Donnees.Besoins.MSFI) - Val(MSFITotal)) * 100 / valeurProteineMB, 0)
                    produitMB.Quantite_MB = Math.Max(Val(produitMB.Quantite_MB) + qMB1, 0)

                    RecalculApportsBesoins()
                    MSFITotal = 0

                    MSFITotal = EtapeEnCours.Donnees.ListeProduitCumulee.Where(Function(item) item.ProduitX.EstUnTypeMSFI()).Aggregate(MSFITotal, Function(current, item) current + Val(item.Quantite_MS))
                    iter += + 1
                End While
                RecalculeTout()
                CalculOK = True
            End If
        Else
            ' With no unset product or more than two, steps back from the stage opened above and
            ' reports failure.
            SetEtapePrecedent()
            CalculOK = False
        End If

        Return CalculOK
    End Function

#End Region

End Class
