''' <summary>
''' Sets the visibilities and percentages for a diagnostic panel. Exactly one application block is
''' made visible, depending on the Icownic flag. The indicator block is shown only when both
''' percentages are present, and the Boolean result reports that.
''' </summary>
Public Class DiagnosticBIOView

    Public Property Affichage As Windows.Visibility
    Public Property ApplicationSandifeed As Windows.Visibility
    Public Property ApplicationIcownic As Windows.Visibility

    Public Property PourConcetres As Single
    Public Property PourC2 As Single

#Region "Initialisations"
    Public Function Init(ByVal indicateurs As IndicateursCalcul) As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ApplicationIcownic = Windows.Visibility.Collapsed
        ApplicationSandifeed = Windows.Visibility.Collapsed
        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            ApplicationIcownic = Windows.Visibility.Visible
        Else
            ApplicationSandifeed = Windows.Visibility.Visible
        End If
        ' If either value is missing the panel collapses and the earlier PourConcetres and PourC2
        ' stay unchanged.
        If IsNothing(indicateurs.PourC2) Or IsNothing(indicateurs.PourConcentres) Then
            Affichage = Windows.Visibility.Collapsed
            Return False
        End If
        Affichage = Windows.Visibility.Visible
        PourConcetres = indicateurs.PourConcentres.Value
        PourC2 = indicateurs.PourC2.Value
        Return True
    End Function
#End Region

End Class
