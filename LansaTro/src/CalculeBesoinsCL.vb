' Shared base for the requirement calculators below. CalculeUFL sums the BP and BE hooks, which
' return 0 here and are overridden by subclasses. Every step writes into donneesEnCours.Besoins,
' and later steps read earlier results, so order matters. MSTI must be set before CalculAncienMAT
' in the ideal system, and UFL before the ExcelFlore, GMQ and Proficell adjustments. The PMS
' values must be set before CalculeMAEff. CalculePMSCoeff reads Apports.MOND, so apports must be
' filled before CalculeMAT runs with idealSystem set.
Imports System.Math
Imports CaltalinDAL

Public MustInherit Class CalculeBesoinsCL
    Inherits CalculBesoins

    Public MustOverride Function CalculAncienMAT() As Single

#Region "calcul UFL"

    ''' <summary>
    ''' Calcul des UFL
    ''' </summary>
    Public Overrides Sub CalculeUFL()
        donneesEnCours.Besoins.UFL = CalculeBP() + CalculeBE()
    End Sub

    Public Overridable Function CalculeBP() As Single
        Return 0
    End Function

    Public Overridable Function CalculeBE() As Single
        Return 0
    End Function

#End Region

    Public Function GetSml() As String
        ' MML × 4.348, formatted with no decimals, so the result is a whole number held as text.
        ' For MML = 10 it gives 43.48, returned as "43"; the MSTI formulas convert it back to a
        ' number.
        Return CStr(Format(criteresEnCours.MML * 4.348, "0"))
    End Function

#Region "Action ExcelFlore"
    Public Overrides Sub AppliquerActionExcelflore()

        ' CalculeBP is recomputed here rather than read back: with BP = 1.2, UFL drops by 0.06. A
        ' subclass that leaves BP at the base 0 sees no change.
        If actionExcelFlore Then
            'Réduction BP a 5%
            donneesEnCours.Besoins.UFL = donneesEnCours.Besoins.UFL - 0.05 * CalculeBP()
        End If

    End Sub
#End Region

#Region "calcul MAT"
    Public Overrides Sub CalculeMAT()
        If idealSystem Then
            donneesEnCours.Besoins.SystemeProteique.MAT = CalculAncienMAT()
            ' PMSFixe copies PMS67. Outside the ideal system neither is written and both keep
            ' their previous values.
            donneesEnCours.Besoins.SystemeProteique.PMS67 = CalculePMSCoeff(0.72)
            donneesEnCours.Besoins.SystemeProteique.PMSFixe = donneesEnCours.Besoins.SystemeProteique.PMS67
        Else
            donneesEnCours.Besoins.SystemeProteique.MAT = CalculAncienMAT()
        End If
    End Sub

    ''' <summary>
    ''' Sums five terms and rounds to a whole number with Math.Round's default to-even rule, so 12.5
    ''' gives 12. Every term except the PV term is divided by coeff, and the last is weighted by
    ''' PctPrimip / 100.
    ''' </summary>
    Private Function CalculePMSCoeff(ByVal coeff As Single) As Single
        ' on calcule MAT en utilisant PMS comme dans 5.1.1 p 28 mais avec la valeur fixée et non plus une valeur sous-entendant un calcul c4 = 0.72
        Dim MAT_B0 As Single
        Dim MAT_CC As Single
        Dim MAT_G As Single
        Dim MAT_K As Single
        Dim MAT_m As Single

        MAT_B0 = 0.312 * criteresEnCours.PV
        MAT_CC = donneesEnCours.Besoins.MSTI * (0.5 * (5.7 + 0.074 * donneesEnCours.Apports.MOND)) / coeff
        MAT_G = 0.2 * Math.Pow(criteresEnCours.PV, 0.6) / coeff
        MAT_K = criteresEnCours.PL0 * 0.954 * criteresEnCours.TP / coeff
        MAT_m = 30.5 * Math.Exp(-1.366784) / coeff


        ' Calcul des equoi affecté au système protéique (meme variable que dans l'excel)
        Return CType(Round(MAT_B0 + MAT_CC + MAT_G + MAT_K + criteresEnCours.PctPrimip / 100 * MAT_m, 0), Single)

    End Function

#End Region

#Region "Calcul MAEff"
    Public Overrides Sub CalculeMAEff()
        ' Plain copies, so this must run after the PMS values are set, or it copies stale ones.
        donneesEnCours.Besoins.SystemeProteique.MAEff = donneesEnCours.Besoins.SystemeProteique.PMS
        donneesEnCours.Besoins.SystemeProteique.MAEff67 = donneesEnCours.Besoins.SystemeProteique.PMS67
        donneesEnCours.Besoins.SystemeProteique.MAEffFixe = donneesEnCours.Besoins.SystemeProteique.PMSFixe
    End Sub
#End Region

#Region "Correction GMQ"

    Friend Overrides Sub CorrigerUFLparGMQ()
        'APRES Relevé de conclusion
        If criteresEnCours.GMQ > 16.5 Then
            ' Only GMQ above 16.5 counts: GMQ = 26.5 adds 0.0039 × 10 = 0.039.
            donneesEnCours.Besoins.UFL = donneesEnCours.Besoins.UFL + 0.0039 * (criteresEnCours.GMQ - 16.5)
        End If
    End Sub

#End Region

#Region "Action Proficell"
    ''' <summary>
    ''' Diminue les Uniquement les besoins UFL de 5%
    ''' </summary>
    Public Overrides Sub AppliquerActionProficell()
        ' With this flag, the action takes a flat 0.05 off UFL. Otherwise it raises MSTI by 4%
        ' instead (2.5 becomes 2.6) and leaves UFL alone.
        If PUBLICATION_CDC_OPTIPHIBRE Then
            If actionProficell Then
                'Réduction BP a 5%
                donneesEnCours.Besoins.UFL = donneesEnCours.Besoins.UFL - 0.05

            End If

        Else
            If actionProficell Then
                donneesEnCours.Besoins.MSTI = donneesEnCours.Besoins.MSTI * 1.04
            End If
        End If
    End Sub
#End Region

    Function EffetParcours() As Single
        ' Any other Parcours value falls through, and the function returns 0.
        Select Case criteresElevageEnCours.Parcours
            Case TypeParcours.AuxNiveaux
                Return 0.0F
            Case TypeParcours.Moyen
                Return +0.15F
            Case TypeParcours.Developpe
                Return +0.3F
        End Select
    End Function

End Class
