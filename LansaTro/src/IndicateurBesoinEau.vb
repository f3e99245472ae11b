''' <summary>
''' Estimates BesoinEnEau from the ration's total fresh quantity, MSTI, concentrates, live weight,
''' temperature and an allowed-milk figure, using one formula per group of production codes. Codes
''' outside both groups, and any negative result, end at 0.
''' </summary>
Public Class IndicateurBesoinEau
    Inherits CalculeIndicateur
    Private _besoinEnEau As Single
    Public Property BesoinEnEau() As Single
        Get
            Return _besoinEnEau
        End Get
        Set(ByVal value As Single)
            _besoinEnEau = value
        End Set
    End Property

    Public Overrides Sub Calculer(ByVal dtoIndicateurs As dtoIndicateurs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim UFL As Single
        Dim PCMS As Single
        Dim QteFacteur_MB As Single
        Dim PCC As Single
        Dim MSR As Single
        ' The ideal system uses the energy-allowed milk alone; otherwise it uses the lowest
        ' allowed figure stored by SetLaitUFL.
        If dtoIndicateurs.idealSystem = True Then
            UFL = dtoIndicateurs.LaitUFL
        Else
            UFL = dtoIndicateurs.ProductionPermise
        End If
        Dim t As Single = dtoIndicateurs.criteresElevageEnCours.Temperature
        Dim PV As Single = dtoIndicateurs.criteresEnCours.PV
        QteFacteur_MB = 0
        For Each produitCalcul As ProduitCalcul In dtoIndicateurs.ListeProduitCumulee
            QteFacteur_MB = QteFacteur_MB + Val(produitCalcul.Quantite_MB)
        Next


        ' PCC is the concentrates share of MSTI in percent and stays 0 when MSTI is 0. Example: 6
        ' over 20 gives 30.
        If Not dtoIndicateurs.apportsEnCours.MSTI = 0 Then
            PCC = (dtoIndicateurs.apportsEnCours.Concentres / dtoIndicateurs.apportsEnCours.MSTI) * 100
        End If

        If dtoIndicateurs.codeProduction = 1 Or UFL < 0 Then
            UFL = 0
        End If

        ' PCMS is MSTI as a percent of the fresh total. Example: 20 over 50 gives 40.
        If Not QteFacteur_MB = 0 Then
            PCMS = (dtoIndicateurs.apportsEnCours.MSTI / QteFacteur_MB) * 100
        End If




        BesoinEnEau = 0
        Select Case dtoIndicateurs.codeProduction
            Case 1, 2, 3, 4, 51
                BesoinEnEau = (0.83 * PCMS) + (3.22 * dtoIndicateurs.apportsEnCours.MSTI) + (0.92 * UFL) - (0.28 * PCC) + 0.037 * PV - 77.6


                ' Above 15 degrees, the formula's value at t minus its value at 15 is added, so
                ' the correction starts from zero at 15 and rises with t up to the cap.
                If t > 35 Then t = 35
                If t > 15 Then

                    BesoinEnEau = BesoinEnEau + (((85.18 * Math.Exp((t - 24.92) / 7.96)) + (2.253 * Math.Exp((t - 12.022) / 6.794) * PV ^ 0.57 * 86.4)) / 2500)
                    BesoinEnEau = BesoinEnEau - ((85.18 * Math.Exp((15 - 24.92) / 7.96)) + (2.253 * Math.Exp((15 - 12.022) / 6.794) * PV ^ 0.57 * 86.4)) / 2500
                End If

            Case 5, 6, 7, 8, 53
                BesoinEnEau = 3.07 * dtoIndicateurs.apportsEnCours.MSTI - (QteFacteur_MB - dtoIndicateurs.apportsEnCours.MSTI)
                ' Scales by (4t − 50) percent: at 12.5 it is unchanged and at 20 it gains 30
                ' percent, before the cap of 14.
                BesoinEnEau = BesoinEnEau + BesoinEnEau * (4 * t - 50) / 100
                BesoinEnEau = Math.Min(14, BesoinEnEau)

        End Select
        If BesoinEnEau < 0 Then BesoinEnEau = 0
    End Sub

End Class
