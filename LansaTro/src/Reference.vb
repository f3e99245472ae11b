''' <summary>
''' Holds a coded value with its translated name and gives it rounded to NbDecimales places, which
''' defaults to 3. ArrondiDecimales does the rounding, and NomValeur joins the name and the rounded
''' value for display.
''' </summary>
Public Class Reference

    Public Sub New()
        NbDecimales = 3
    End Sub

    Public Property Code As Integer
    Public Property NomTraduction As String
    Public Property Valeur As System.Nullable(Of Double)
    Public Property NbDecimales As Integer

    Public ReadOnly Property ValeurArrondi As System.Nullable(Of Single)
        Get
            Dim Valeurx As System.Nullable(Of Single)
            If Not IsNothing(Valeur) Then

                ' Valeur is a Double narrowed to Single before rounding, so the result has only
                ' Single precision.
                Valeurx = ArrondiDecimales.Arrondi(CType(Valeur, System.Nullable(Of Single)), NbDecimales)


                Return CSng(Valeurx)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property NomValeur As String
        Get
            ' When Valeur is Nothing, the rounded value is Nothing and the result is the name
            ' followed by a space.
            Return NomTraduction & " " & ValeurArrondi
        End Get
    End Property

End Class

Public Class ArrondiDecimales
    Public Shared Function Arrondi(ByVal valeur As System.Nullable(Of Single), ByVal nbDecimales As Integer) As System.Nullable(Of Single)

        If IsNothing(valeur) Then
            Return Nothing
        End If
        Dim valSortie As Single
        Try
            ' Rounding the decimal parsed from the text form avoids Single binary error at
            ' midpoints; away from zero, 2.5 at 0 places gives 3.
            valSortie = CSng(System.Math.Round(Decimal.Parse(CStr(valeur)), nbDecimales, MidpointRounding.AwayFromZero))
            Return valSortie
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())

            ' Reached when parsing fails, for example on exponent text such as 1E-05, which
            ' Decimal.Parse rejects by default. This path uses Math.Round's default to-even rule,
            ' so 2.5 at 0 places gives 2 here.
            Return CSng(System.Math.Round(CDbl(valeur), nbDecimales))
        End Try

    End Function
    ''' <summary>
    ''' Rounds to a whole number through the same path.
    ''' </summary>
    Public Shared Function Arrondi(ByVal valeur As System.Nullable(Of Single)) As System.Nullable(Of Single)
        Return Arrondi(valeur, 0)
    End Function
End Class
