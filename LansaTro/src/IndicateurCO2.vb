''' <summary>
''' Estimates CO2 per unit of production for the ration. A first pass over the cumulated products
''' sums each product's dry quantity times its nutrient-60 value. A second pass builds the
''' dry-matter total and the type-2 share, which feed a quadratic, and fixed terms chosen by
''' production code are added. The sum is divided by GMQPermise for codes 20 and 52, otherwise by
''' LaitUFL, and CO2 stays 0 when that divisor is 0.
''' </summary>
Public Class IndicateurCO2
    Inherits CalculeIndicateur
    Private _co2 As Single
    Public Property CO2() As Single
        Get
            Return _co2
        End Get
        Set(ByVal value As Single)
            _co2 = value
        End Set
    End Property


    Public Overrides Sub Calculer(ByVal dtoIndicateurs As dtoIndicateurs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim quotientRuminoC2 As Single = 0
        Dim DMRejet As Single = dtoIndicateurs.criteresEnCours.PctPrimip
        Dim CoefTechnique As Single
        Dim DMIngérée As Single
        Dim fmultipli As Single
        Dim P1 As Single = 0
        Dim DM As Single = 0
        Dim DMDF As Single
        Dim MOI As Single
        Dim CO2IngérES As Single
        Dim CO2FERMENTESENERGIE As Single
        Dim CO2PROD As Single
        Dim GMQBande As Single
        Dim CO2DGD As Single
        Dim PROD As Single
        Dim laitUFL As Single = dtoIndicateurs.LaitUFL
        Dim CO2PROPRO As Single
        Dim CO2SAILIES As Single, CO2TRANSFORMATION As Single, CO2FABRICATION As Single
        For Each produitCalcul As ProduitCalcul In dtoIndicateurs.ListeProduitCumulee

            If Not IsNothing(produitCalcul.ProduitX) Then
                If Not produitCalcul.ProduitX.Code_categorie = 8 Then

                    Dim nutriments = From nutriment In dtoIndicateurs.ListeNutrimentsRationEnCours
                                Where nutriment.Code_nutriment = 60 And nutriment.Code_produit = produitCalcul.Code_produit
                                 Select nutriment.ValeurMS
                    ' SingleOrDefault gives 0 when the product has no nutrient-60 row and throws
                    ' if it has more than one.
                    Dim nutrimentMS As Single = nutriments.SingleOrDefault
                    quotientRuminoC2 = quotientRuminoC2 + Val(produitCalcul.Quantite_MS) * nutrimentMS



                End If
            End If

        Next

        For Each produitCalcul As ProduitCalcul In dtoIndicateurs.ListeProduitCumulee
            If Not IsNothing(produitCalcul.Quantite_MS) Then
                If Not IsNothing(produitCalcul.ProduitX) Then

                    Dim codeCategorie As Integer = produitCalcul.ProduitX.Code_categorie
                    ' A missing category is looked up by code and stored back on the product
                    ' itself, so later reads of that product reuse it.
                    If IsNothing(produitCalcul.ProduitX.CategorieX) Then produitCalcul.ProduitX.CategorieX = CategorieViewModel.GetElementByCode(codeCategorie)
                    If Not IsNothing(produitCalcul.ProduitX.CategorieX) Then
                        If Not produitCalcul.ProduitX.Code_categorie = 8 Then
                            ' Type-2 products add their fresh quantity to P1 and 0.85 of it to DM;
                            ' other categories add their dry quantity; category 8 is left out, as
                            ' in the first loop.
                            If produitCalcul.ProduitX.CategorieX.Code_type_categorie = 2 Then
                                P1 = P1 + Val(produitCalcul.Quantite_MB)
                                DM = DM + Val(produitCalcul.Quantite_MB) * 0.85
                            Else
                                DM = DM + Val(produitCalcul.Quantite_MS)
                            End If


                        End If
                    End If
                End If

            End If
        Next
        ' Percent of dry matter from type-2 products. Example: P1 10, DM 20 gives 42.5. An empty
        ' ration gives 0.
        If DM = 0 Then DMDF = 0 Else DMDF = P1 * 0.85 / DM * 100

        MOI = DM

        ' Example for the other codes: DMDF 0 and MOI 20 give 17.14 × 20 × 25 / 1000 = 8.57.
        If (dtoIndicateurs.codeProduction = 20 Or dtoIndicateurs.codeProduction = 52) Then


            CO2FERMENTESENERGIE = (21.49 + 0.199 * DMDF - (0.00253 * DMDF * DMDF)) * MOI * 25 / 1000
        Else
            CO2FERMENTESENERGIE = (17.14 + 0.166 * DMDF - (0.00264 * DMDF * DMDF)) * MOI * 25 / 1000

        End If

        ' Production codes not listed here leave both fixed terms at 0.
        Select Case dtoIndicateurs.codeProduction
            Case 2, 3, 4, 51
                CO2TRANSFORMATION = 4.22
                CO2FABRICATION = 8.08 * DMRejet / 100
            Case 6, 7, 8, 53
                CO2TRANSFORMATION = 0.65
                CO2FABRICATION = 0.92 * DMRejet / 100
            Case 20, 52
                CO2TRANSFORMATION = 2.3
                ' For codes 20 and 52 the fabrication term depends only on the race: the three
                ' listed races take 2.4, all others 11.8.
                If {Declarations.CodesRaces.Holstein, Declarations.CodesRaces.Normande, Declarations.CodesRaces.CroisesLaitiers}.Contains(dtoIndicateurs.codeRace) Then
                    CO2FABRICATION = 2.4
                Else
                    CO2FABRICATION = 11.8
                End If
        End Select

        CO2PROD = 0
        ' Read from GMQPermise, not from the dto's GMQBande field.
        GMQBande = Val(dtoIndicateurs.GMQPermise)

        If dtoIndicateurs.codeProduction = 20 Or dtoIndicateurs.codeProduction = 52 Then
            PROD = GMQBande
            If Not PROD = 0 Then CO2PROD = (quotientRuminoC2 + CO2FERMENTESENERGIE + CO2TRANSFORMATION + CO2FABRICATION) / PROD
        Else


            If Not laitUFL = 0 Then
                ' Only these four production codes scale the total by 0.85.
                If {Declarations.CodesProductions.VLDL, Declarations.CodesProductions.VLML, Declarations.CodesProductions.VLFL, Declarations.CodesProductions.VLRobot}.Contains(dtoIndicateurs.codeProduction) Then
                    fmultipli = 0.85
                Else
                    fmultipli = 1
                End If
                CO2PROD = (quotientRuminoC2 + CO2FERMENTESENERGIE + CO2TRANSFORMATION + CO2FABRICATION) * fmultipli / laitUFL
            End If

        End If

        Me.CO2 = CO2PROD


    End Sub

End Class
