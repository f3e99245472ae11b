' Binding converter that maps a Boolean selection flag to a background brush. False gives a
' transparent brush, and True gives the application resource "GlassyBorder". It converts one way
' only.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media

Namespace Itineraires
Public Class SelectionToBackgroundConverter
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' A Nothing value converts to False, so it gets the transparent brush.
        Dim b As Boolean = value
        Dim bg As Brush
        If Not b Then
            bg = New SolidColorBrush(Colors.Transparent)
        Else
            bg = New LinearGradientBrush
            ' FindResource throws if "GlassyBorder" is not defined in the application resources.
            bg = CType(System.Windows.Application.Current.FindResource("GlassyBorder"), LinearGradientBrush)
        End If
        Return bg
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
End Namespace
