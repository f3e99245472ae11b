' Computes a rumen pH estimate (GpH) and an acid-risk value from the current ration, exposed as
' read-only results of Calculer. Calculer sums dry matter over the cumulated product list,
' separating the share from products whose definition passes EstUnTypeMSFI. It scales both sums by
' live weight PV and combines them with NDF, particle size, GLUF and buffer nutrients in a linear
' formula. Adjustments for the Proficell action and the breeding GpH effect come afterwards, and
' both results are reset to zero when there is no MSFI dry matter or no PV.
Imports CaltalinSetup


Public Class IndicateurGpH
    Inherits CalculeIndicateur
    '----------------------------------------------------------------------------------
    ' Indicateur GpH
    '----------------------------------------------------------------------------------
    Private _risqueAcidogene As Single

    Private _gpH As Single

    '------------------------------------------------------------------------------
    ' Propriétés
    '------------------------------------------------------------------------------
    Public ReadOnly Property RisqueAcidogene As Single
        Get
            Return _risqueAcidogene
        End Get
    End Property

    Public ReadOnly Property GpH() As Single
        Get
            Return _gpH
        End Get
    End Property


    '----------------------------------------------------------------------------------
    ' Calculation of GpH indicator
    '----------------------------------------------------------------------------------
    Public Overrides Sub Calculer(ByVal dtoIndicateurs As dtoIndicateurs)
        ' On écrit le functionName si Mode déboguage activé
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Declaration of variables
        Dim stepDCA, fullDCA, pFDNe, fROC, contributionFDNe, contributiontamp, indicGpH, risqueAcidogene As Single
        Dim msfi As Single = 0
        Dim msTot As Single = 0
        Dim pf As Single = 0
        Dim effetGpH As Single = dtoIndicateurs.criteresElevageEnCours.EffetGpH
        'Calcul de pF
        If Not IsNothing(dtoIndicateurs.nutrimentsEnCours.TailleParticules) Then
            ' Val turns a non-numeric or zero size into 0, which is skipped so pf stays 0 instead
            ' of dividing by zero; a size of 2.5 gives pf = 0.4.
            If Val(dtoIndicateurs.nutrimentsEnCours.TailleParticules) <> 0 Then
                pf = 1 / Val(dtoIndicateurs.nutrimentsEnCours.TailleParticules)
            End If
        End If
        'Pour le produit en cours
        ' Calcul du msfi et msTotal
        For Each produitCourant As ProduitCalcul In dtoIndicateurs.ListeProduitCumulee
            If Not IsNothing(produitCourant.Quantite_MS) Then
                ' Calcul du total général de produit
                msTot = msTot + Val(produitCourant.Quantite_MS)
                Dim codeProduitCourant As Integer = produitCourant.Code_produit
                ' The product definition is looked up by code only when it is not yet attached,
                ' and it is then kept on the product for later use.
                If (IsNothing(produitCourant.ProduitX)) Then
                    produitCourant.ProduitX = ProduitViewModel.GetElementByCode(codeProduitCourant, -1, -1)
                End If
                If Not IsNothing(produitCourant.ProduitX) Then
                    If produitCourant.ProduitX.EstUnTypeMSFI() Then
                        ' Calcul de la quantité msfi de produit
                        msfi = msfi + Val(produitCourant.Quantite_MS)
                    End If
                End If

            End If
        Next produitCourant

        ' Intervention des facteurs et calcul de stepDCA
        If msfi <> 0 And dtoIndicateurs.criteresEnCours.PV <> 0 Then
            ' Both terms are percentages of live weight: with msfi 6.5, msTot 20 and PV 650,
            ' stepDCA = 1 and fullDCA = 13.5 / 650 * 100 ≈ 2.08.
            stepDCA = (msfi / dtoIndicateurs.criteresEnCours.PV) * 100
            ' Calcul de fullDCA
            fullDCA = ((msTot - msfi) / dtoIndicateurs.criteresEnCours.PV) * 100
            ' Calcul de la contribution de la NDFe
            If dtoIndicateurs.nutrimentsEnCours.NDF > 0 Then
                ' Base-10 log of NDF/10, so NDF 100 gives 1; non-positive NDF is treated as 0
                ' because the log would be undefined.
                pFDNe = Math.Log(dtoIndicateurs.nutrimentsEnCours.NDF / 10) / Math.Log(10)
            Else
                pFDNe = 0
            End If
            ' GLUF 250 gives envgpH 20, which is 2.8 above the 17.2 reference used in the formula.
            Dim envgpH As Single = (dtoIndicateurs.nutrimentsEnCours.GLUF - 50) / 10
            ' Calcul de la contribution de l'effet tampon
            contributiontamp = dtoIndicateurs.nutrimentsEnCours.Tampons
            ' Calcul du GpH
            indicGpH = 6.54 - 0.054 * stepDCA - 0.18 * fullDCA + 0.6 * (pFDNe - 1.57) - 0.6 * (pf - 0.42) - 0.012 * (envgpH - 17.2) + 0.12 * contributiontamp
            ' Calcul du risque acidogene (ancienne formule)
            _risqueAcidogene = (1 / (6.54 - 0.054 * stepDCA - 0.18 * fullDCA + 0.6 * (pFDNe - 1.57) - 0.6 * ((1 / dtoIndicateurs.nutrimentsEnCours.TPM) - 0.42) - 0.012 * (((dtoIndicateurs.nutrimentsEnCours.GlFlash - 50) / 10) - 17.2) + 0.12 * contributiontamp))

            ' Only indicGpH receives the adjustments below; _risqueAcidogene, set just above as
            ' the reciprocal of the same formula with TPM and GlFlash in place of pf and GLUF, is
            ' left unadjusted.
            If dtoIndicateurs.actionProficell Then
                indicGpH = indicGpH + 0.1
            End If

            If dtoIndicateurs.correctionsEnCours.EffetGpH = True Then
                ' Effect level 1 keeps the value, 2 lowers it by 0.07 and 3 by 0.15; any other
                ' level leaves it unchanged.
                Select Case effetGpH
                    Case 1
                        indicGpH = indicGpH
                    Case 2
                        indicGpH = indicGpH - 0.07
                    Case 3
                        indicGpH = indicGpH - 0.15
                End Select
            End If
            _gpH = indicGpH
        Else
            _gpH = 0
            _risqueAcidogene = 0
        End If

    End Sub

End Class
