Imports System.Windows.Data
''' <summary>
''' True when the bound value equals the ConverterParameter, compared as text; back, True gives the
''' parameter and anything else leaves the source unchanged.
''' </summary>
Public Class EqualityConverter
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Return String.Equals(System.Convert.ToString(value, culture), System.Convert.ToString(parameter, culture))
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        If Equals(value, True) Then Return parameter
        Return Binding.DoNothing
    End Function
End Class
