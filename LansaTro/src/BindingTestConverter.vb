' Passes bound values through unchanged for display and substitutes False when the source is
' Nothing; converting back is refused with NotSupportedException.
Imports System.Windows
Imports System.Windows.Data
Public Class BindingTestConverter
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' Nothing becomes False, so a Boolean target receives a value rather than null.
        If IsNothing(value) Then Return False
        Return value
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class
