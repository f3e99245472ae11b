' Maps a Boolean, or text that parses as one, to the opposite visibility: True collapses the
' element, while False or Nothing shows it; ConvertBack hands the value back unchanged.
Imports System.Windows
Imports System.Windows.Data
Public Class BooleanToVisibleInverseConvertor
    Implements System.Windows.Data.IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim mybool As Boolean

        If Not IsNothing(value) Then
            ' Boolean.Parse accepts a Boolean or the text True or False; any other input raises an
            ' exception out of Convert.
            mybool = Boolean.Parse(value)
        Else
            ' A missing value counts as False, so the element stays visible.
            mybool = False
        End If

        If (mybool = True) Then
            Return Visibility.Collapsed
        Else
            Return Visibility.Visible
        End If

    End Function
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return value
    End Function 'IValueConverter.ConvertBack
End Class
