' Holds the shared steps of the CO2 impact calculation and leaves the production-specific parts to
' subclasses. Enteric methane runs from a CH4 yield per kg of MOD, through CH4_gkg_MS and a daily
' amount, to a production-based value. The concentrate step scans the ration nutrients and stores
' two totals in ImpactConcentresRation and ImpactRation. Subclasses provide DtoCO2 and
' ConvertirImpactRation, and may override hooks that return 0 here.
Namespace Rations.Indicateurs.Model
    Public MustInherit Class IndicateurCO2Production
#Region "Propriétés"
        Friend MustOverride ReadOnly Property DtoCO2() As dtoIndicateurs
#Region "Concentrés"
        Public Overridable Property ImpactConcentresRation As Double = 0
#End Region
#Region "Etapes simples"
        Public Overridable Property ImpactRation As Double = 0
#End Region
#End Region
#Region "Méthodes"
#Region "Etapes globales"
        ''' <summary>
        ''' Each result feeds the next one, ending in CalculerCH4_Production_jour, which returns 0
        ''' here unless a subclass overrides it.
        ''' </summary>
        Friend Function CalculerEtapesImpactMethaneEnterique() As Double
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            Dim CH4_gkg_MOD As Double = CalculerCH4_gkg_MOD()
            Dim MOD_kg As Double = CalculerMOD_kg()
            Dim EffetMG_CH4 As Double = CalculerEffetMG_CH4()
            Dim CH4_gkg_MS As Double = CalculerCH4_gkg_MS(CH4_gkg_MOD, MOD_kg, EffetMG_CH4)
            Dim CH4_g_jour As Double = CalculerCH4_g_jour(CH4_gkg_MS)
            Return CalculerCH4_Production_jour(CH4_g_jour)
        End Function
        ''' <summary>
        ''' All three steps return 0 in this class, so the small-ruminant impact stays 0 unless a
        ''' subclass overrides them.
        ''' </summary>
        Friend Function CalculerEtapesImpactPetit() As Double
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            Dim ImpactPetitCH4 As Double = CalculerImpactPetitCH4()
            Dim ImpactPetitRation As Double = CalculerImpactPetitRation()
            Return CalculerImpactPetitKgL(ImpactPetitCH4, ImpactPetitRation)
        End Function
        Public Sub CalculerEtapesImpactConcetresRation()
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            CalculerImpactProduits()
        End Sub
        ''' <summary>
        ''' Only nutrient rows with code 60 count. Each one is matched to every product row with the
        ''' same Code_produit, so a repeated product code adds twice. A product without ProduitX, or
        ''' whose ProduitX is an MSFI type, adds Quantite_MS × ValeurMS to the ration total only.
        ''' Any other product adds that amount to the concentrate total and adds Quantite_MB ×
        ''' ValeurMB to the ration total.
        ''' </summary>
        Friend Overridable Sub CalculerImpactProduits()
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            Dim ListeProduitsUsages As List(Of ProduitCalcul)
            Dim ListeNutrimentsRationEnCours As List(Of NutrimentsRationEnCours)
            ListeProduitsUsages = DtoCO2.ListeProduitCumulee
            ListeNutrimentsRationEnCours = DtoCO2.ListeNutrimentsRationEnCours

            Dim ValeurMSConcentre As Double = 0
            Dim ValeurMBSansCerealesConcentre As Double = 0
            For Each nutriRation As NutrimentsRationEnCours In ListeNutrimentsRationEnCours
                If nutriRation.Code_nutriment = 60 Then
                    For Each produitUtilise As ProduitCalcul In ListeProduitsUsages
                        If produitUtilise.Code_produit = nutriRation.Code_produit Then
                            If IsNothing(produitUtilise.ProduitX) Then
                                ValeurMBSansCerealesConcentre += Val(produitUtilise.Quantite_MS) * nutriRation.ValeurMS
                            Else
                                If produitUtilise.ProduitX.EstUnTypeMSFI() Then
                                    ValeurMBSansCerealesConcentre += Val(produitUtilise.Quantite_MS) * nutriRation.ValeurMS
                                Else
                                    ValeurMSConcentre += Val(produitUtilise.Quantite_MS) * nutriRation.ValeurMS
                                    ValeurMBSansCerealesConcentre += Val(produitUtilise.Quantite_MB) * nutriRation.ValeurMB
                                End If
                            End If

                        End If
                    Next
                End If
            Next

            ' Both totals pass through the subclass conversion, so their scale depends on the gain
            ' figure that subclass divides by.
            Me.ImpactConcentresRation = ConvertirImpactRation(ValeurMSConcentre)
            Me.ImpactRation = ConvertirImpactRation(ValeurMBSansCerealesConcentre)
        End Sub

        ''' <summary>
        ''' A plain sum; for example 4.0 + 0 + 2.5 gives 6.5.
        ''' </summary>
        Friend Overridable Function CalculerEtapesIndicateurGlobal(ByVal ImpactMethaneEnterique As Double, ByVal ImpactPetit As Double, ImpactRation As Double) As Double
            Return ImpactMethaneEnterique + ImpactPetit + ImpactRation
        End Function
#Region "Méthane Entérique"
        ''' <summary>
        ''' MSTI as a percentage of PV: MSTI 10 with PV 500 gives 2. A zero or non-numeric PV gives
        ''' 0.
        ''' </summary>
        Friend Overridable Function CalculerNI() As Double
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            Dim Resultat As Double
            If Val(Me.DtoCO2.criteresEnCours.PV) = 0 Then
                Resultat = 0
            Else
                Resultat = DtoCO2.apportsEnCours.MSTI / DtoCO2.criteresEnCours.PV * 100
            End If
            Return Resultat
        End Function
        ''' <summary>
        ''' A quadratic in NI and CC with a cross term. Example with NI 2 and CC 0.5: 45.42 − 13.32
        ''' + 3 + 9.825 − 8.75 − 2.69 = 33.485. The result is held in a Single before being returned
        ''' as a Double.
        ''' </summary>
        Friend Overridable Function CalculerCH4_gkg_MOD() As Double
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            Dim CC As Double = Val(DtoCO2.apportsEnCours.CC)
            Dim NI = CalculerNI()
            Dim CH4_gkg_MOD As Single = 45.42 - (6.66 * NI) + (0.75 * NI * NI) + (19.65 * CC) - (35.0 * CC * CC) - (2.69 * NI * CC)
            Return CH4_gkg_MOD
        End Function
        ''' <summary>
        ''' valeurMMSansMineral is divided by 1000 and DMO_ration by 100. For example, 80 and 70
        ''' give (1 − 0.08) × 0.7 = 0.644.
        ''' </summary>
        Friend Overridable Function CalculerMOD_kg() As Double
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            Dim MOD_kg As Single
            MOD_kg = (1 - (DtoCO2.apportsEnCours.valeurMMSansMineral / 10 / 100)) * DtoCO2.apportsEnCours.DMO_ration / 100
            Return MOD_kg
        End Function
        ''' <summary>
        ''' Each unit of MG above 20 subtracts 0.075, so MG 30 gives −0.75. An MG of 20 or less has
        ''' no effect.
        ''' </summary>
        Friend Overridable Function CalculerEffetMG_CH4() As Double
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            Dim EffetMG_CH4 As Double
            If DtoCO2.nutrimentsEnCours.MG > 20 Then
                EffetMG_CH4 = -0.075 * (DtoCO2.nutrimentsEnCours.MG - 20)
            Else
                EffetMG_CH4 = 0
            End If
            Return EffetMG_CH4
        End Function

        ''' <summary>
        ''' The per-MOD yield is weighted by MOD_kg, then the MG effect is added.
        ''' </summary>
        Private Function CalculerCH4_gkg_MS(ByVal CH4_gkg_MOD As Double, ByVal MOD_kg As Double, ByVal EffetMG_CH4 As Double) As Double
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            Dim CH4_gkgMS As Double
            CH4_gkgMS = CH4_gkg_MOD * MOD_kg + EffetMG_CH4
            Return CH4_gkgMS
        End Function
        ''' <summary>
        ''' Multiplies the yield per kg by MSTI to give the grams a day passed on to
        ''' CalculerCH4_Production_jour.
        ''' </summary>
        Friend Function CalculerCH4_g_jour(ByVal CH4_gkg_MS As Double) As Double
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            Dim CH4_g_jr As Double
            CH4_g_jr = CH4_gkg_MS * DtoCO2.apportsEnCours.MSTI
            Return CH4_g_jr
        End Function

        ''' <summary>
        ''' The base version returns 0, so enteric methane is 0 for any subclass that does not
        ''' override it.
        ''' </summary>
        Friend Overridable Function CalculerCH4_Production_jour(ByVal CH4_g_jour As Double) As Double
            Return 0
        End Function
#End Region
#Region "Petit ruminant"
        Friend Overridable Function CalculerImpactPetitCH4() As Double
            Return 0
        End Function
        Friend Overridable Function CalculerImpactPetitRation() As Double
            Return 0
        End Function
        Friend Overridable Function CalculerImpactPetitKgL(ByVal ImpactPetitCH4 As Double, ByVal ImpactPetitRation As Double) As Double
            Return 0
        End Function
#End Region
        ''' <summary>
        ''' Returns 0 unless a subclass overrides it.
        ''' </summary>
        Friend Overridable Function CalculerTauxReduction() As Single
            Return 0
        End Function
#End Region
#End Region
#Region "Conversions kg en kg/l de ratio ingéré"
        ''' <summary>
        ''' Each subclass chooses which gain figure to divide by and what to return when that figure
        ''' is zero or missing.
        ''' </summary>
        Friend MustOverride Function ConvertirImpactRation(ByVal impactProduits As Double) As Double
#End Region
    End Class
End Namespace
