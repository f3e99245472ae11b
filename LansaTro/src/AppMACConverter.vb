' Converts between a numeric source value and display text with one decimal place, blanks anything
' that does not parse as a number, and turns blank or non-numeric edits back into Nothing.
Imports System.Windows
Imports System.Windows.Data

Public Class AppMACConverter
    Implements System.Windows.Data.IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim tmpValue As Single
        If Single.TryParse(value, tmpValue) Then
            ' A numeric value of 12.34 shows as 12.3, and the 0 before the point keeps 0.5 as 0.5.
            Return Format(value, "###0.0")
        End If
        Return ""
    End Function
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Dim tmpValue As Single
        ' Returning Nothing lets a cleared field store null in the source instead of zero.
        If value.ToString = "" Or Not Single.TryParse(value, tmpValue) Then Return Nothing
        Return Single.Parse(value)
    End Function 'IValueConverter.ConvertBack
End Class
