' Shows a numeric source value with up to three decimals and no trailing zeros, blanks non-numeric
' input, and turns blank or non-numeric edits back into Nothing so the source can hold null.
Imports System.Windows
Imports System.Windows.Data

Public Class NullNutriment3Converter
    Implements System.Windows.Data.IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim tmpValue As Single
        If Single.TryParse(value, tmpValue) Then
            If IsNothing(tmpValue) Then
                Return ""
            Else
                ' With this pattern, 2.5 shows as 2.5, 1.23456 as 1.235, and 3 as 3, because the
                ' optional # digits drop trailing zeros and the point.
                Return Format(value, "###0.###")
            End If
        Else
            Return ""
        End If
    End Function
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Dim tmpValue As Single
        If value.ToString = "" Or Not Single.TryParse(value, tmpValue) Then Return Nothing
        Return Single.Parse(value)
    End Function 'IValueConverter.ConvertBack

End Class
