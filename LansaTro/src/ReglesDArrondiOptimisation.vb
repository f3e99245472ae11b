''' <summary>
''' Rounds optimisation values and passes Nothing through. Nutrients are rounded to two decimals,
''' either as a "0.00" string (Nothing gives an empty string) or as a number. Product rates are
''' rounded to nbDecimales places, 3 when unset, so 12.34567 becomes 12.346.
''' </summary>
Public Class ReglesDArrondiOptimisation
    Public Shared Function ArrondiValeurNutrimentString(ByVal valeur As Single?) As String
        If IsNothing(valeur) Then
            Return ""
        End If

        Return Format(CDbl(valeur), "0.00")
    End Function

    Public Shared Function ArrondiValeurNutriment(ByVal valeur As Single?) As Single?
        If IsNothing(valeur) Then
            Return Nothing
        End If

        Return Math.Round(valeur.Value, 2)
    End Function


    Public Shared Function ArrondiValeurTauxProduit(ByVal valeur As Single?, ByVal nbDecimales As Integer?) As Single?
        If IsNothing(valeur) Then
            Return Nothing
        End If
        If IsNothing(nbDecimales) Then
            nbDecimales = 3
        End If
        Return Math.Round(valeur.Value, nbDecimales.Value)
    End Function
End Class
