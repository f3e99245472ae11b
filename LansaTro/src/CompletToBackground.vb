' Two converters turn a Boolean flag into a background brush taken from the main window's
' resources. False gives ColorLightRedTransfert in both. True gives BackgroundApplication in the
' first and BackgroundTextApplication in the second. The lookups go through
' Declarations.MyMainWindow, which must be set before any binding using these converters is
' evaluated. Neither converter supports converting back.
Imports System
Imports System.Text
Imports System.Windows.Data
Imports System.Windows.Media

Public Class CompletToBackgroundConverter

    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        ' Implicit conversion to Boolean: a Nothing value becomes False, so an unset flag shows
        ' the red brush.
        Dim ok As Boolean = value
        Dim color As SolidColorBrush

        If ok=False Then
            ' FindResource throws if the key is missing, and the cast fails if the resource is not
            ' a SolidColorBrush.
            color=CType(Declarations.MyMainWindow.FindResource("ColorLightRedTransfert"), SolidColorBrush)
    Else
            color=CType(Declarations.MyMainWindow.FindResource("BackgroundApplication"), SolidColorBrush)
    End If

        Return color
    End Function


    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class

Public Class ConnecteToBackgroundConverter

    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        Dim ok As Boolean = value
        Dim color As SolidColorBrush

        If ok=False Then
            ' Same red resource as the other converter, so both flags look alike when False.
            color=CType(Declarations.MyMainWindow.FindResource("ColorLightRedTransfert"), SolidColorBrush)
        Else
            color=CType(Declarations.MyMainWindow.FindResource("BackgroundTextApplication"), SolidColorBrush)
    End If

        Return color
    End Function


    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
