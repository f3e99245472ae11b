''' <summary>
''' Computes ECMMSI as a milk figure adjusted by TB and TP, divided by MSTI, with one formula per
''' group of production codes; other codes and a zero MSTI give 0.
''' </summary>
Public Class IndicateurECMMSI
    Inherits CalculeIndicateur
    Private _ecmmsi As Single
    Public Property ECMMSI() As Single
        Get
            Return _ecmmsi
        End Get
        Set(ByVal value As Single)
            _ecmmsi = value
        End Set
    End Property

    Public Overrides Sub Calculer(ByVal dtoIndicateurs As dtoIndicateurs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim laLaitUFL As Single = dtoIndicateurs.LaitUFL
        Dim leTauxProteique As Single = dtoIndicateurs.criteresEnCours.TP
        Dim leTauxButyreux As Single = dtoIndicateurs.criteresEnCours.TB
        If laLaitUFL < 0 Then laLaitUFL = 0

        ECMMSI = 0
        ' Tested first, so that no formula below divides by a zero MSTI.
        If dtoIndicateurs.apportsEnCours.MSTI = 0 Then
            ECMMSI = 0
        Else

            Select Case dtoIndicateurs.codeProduction
                Case 2, 3, 4, 51

                    ECMMSI = (0.3246 * laLaitUFL + 12.86 * (leTauxButyreux * laLaitUFL / 1000) + 7.04 * leTauxProteique * laLaitUFL / 1000) / dtoIndicateurs.apportsEnCours.MSTI
                Case 6, 7, 8, 53
                    ' At TB 35 and TP 31 the factor is exactly 1, so LaitUFL 30 and MSTI 20 give
                    ' 1.5.
                    ECMMSI = (laLaitUFL * (0.4 + 0.0055 * (leTauxButyreux - 35) + 0.0033 * (leTauxProteique - 31)) / 0.4) / dtoIndicateurs.apportsEnCours.MSTI
                Case 10, 11, 12, 56
                    ECMMSI = (laLaitUFL * (0.0071 * leTauxButyreux + 0.0043 * leTauxProteique + 0.2224)) / dtoIndicateurs.apportsEnCours.MSTI
            End Select
        End If
    End Sub
End Class
