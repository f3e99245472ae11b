Imports System.Windows.Data
''' <summary>
''' WPF binding converter that turns whether a bound value exists into an element's Visibility; the
''' parameter and culture arguments are ignored in both directions.
''' </summary>
Public Class CodeChoisiToVisibleConvertor
    Implements System.Windows.Data.IValueConverter
    ''' <summary>
    ''' Any non-null value, including 0 or empty text, shows the element; only Nothing collapses it.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        If Not IsNothing(value) Then Return System.Windows.Visibility.Visible
        Return System.Windows.Visibility.Collapsed
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' The incoming value is handed back unchanged, with no mapping from Visibility to the
        ' source's type.
        Return value
    End Function 'IValueConverter.ConvertBack
End Class
