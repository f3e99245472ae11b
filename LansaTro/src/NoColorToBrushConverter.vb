' Maps an integer code to a brush from the main window's resources. Codes 1 to 4 give solid
' brushes (application background, red, orange, green), codes 5 to 8 give the glassy gradient
' borders (white, red, orange, green), and any other value gives the application background.
' Conversion only runs one way.
Imports System
Imports System.Text
Imports System.Windows.Data
Imports System.Windows.Media

Public Class NoColorToBrushConverter

    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        ' Implicit conversion to Integer: Nothing becomes 0 and falls to Case Else, while a
        ' non-numeric string throws here.
        Dim noCouleur As Integer = value
        ' Declared as Brush so both SolidColorBrush and LinearGradientBrush results fit.
        Dim focusBorder As Brush

        Select Case noCouleur
            Case 1
                focusBorder = CType(Declarations.MyMainWindow.FindResource("BackgroundApplication"), SolidColorBrush)

            Case 2
                focusBorder = CType(Declarations.MyMainWindow.FindResource("ColorLightRedTransfert"), SolidColorBrush)

            Case 3
                focusBorder = CType(Declarations.MyMainWindow.FindResource("ColorLightOrangeTransfert"), SolidColorBrush)

            Case 4
                focusBorder = CType(Declarations.MyMainWindow.FindResource("ColorLightGreenTransfert"), SolidColorBrush)


            Case 5
                ' The cast requires the resource to be a LinearGradientBrush; any other brush type
                ' throws InvalidCastException.
                focusBorder = CType(Declarations.MyMainWindow.FindResource("GlassyBorderWhite"), LinearGradientBrush)

            Case 6
                focusBorder = CType(Declarations.MyMainWindow.FindResource("GlassyBorderRed"), LinearGradientBrush)

            Case 7
                focusBorder = CType(Declarations.MyMainWindow.FindResource("GlassyBorderOrange"), LinearGradientBrush)

            Case 8
                focusBorder = CType(Declarations.MyMainWindow.FindResource("GlassyBorderGreen"), LinearGradientBrush)


            ' Covers 0, negatives and codes above 8.
            Case Else
                focusBorder = CType(Declarations.MyMainWindow.FindResource("BackgroundApplication"), SolidColorBrush)

        End Select

        Return focusBorder
    End Function


    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
