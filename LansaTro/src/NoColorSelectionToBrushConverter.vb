Imports System
Imports System.Text
Imports System.Windows.Data
Imports System.Windows.Media

''' <summary>
''' Selection variant: codes 1 to 4 and 5 to 8 give the same four glassy borders.
''' </summary>
Public Class NoColorSelectionToBrushConverter

    Implements IValueConverter

    ''' <summary>
    ''' Maps an integer colour code from a WPF binding to a border brush: codes 1 to 4 and 5 to 8
    ''' pick the same white, red, orange or green glassy gradient from the main window's resources.
    ''' Declarations.MyMainWindow must exist before the binding is evaluated, since every lookup
    ''' goes through it.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        ' VB's implicit conversion turns a numeric string such as "3" into 3, while non-numeric
        ' input throws here.
        Dim noCouleur As Integer = value
        ' Default for any code outside 1 to 8, Nothing included: a white-to-white gradient at
        ' 15 degrees, which shows as plain white.
        Dim focusBorder As New LinearGradientBrush(Colors.White, Colors.White, 15)

        Select Case noCouleur
            Case 1
                ' FindResource throws if the key is missing, and the cast throws if the resource
                ' is not a LinearGradientBrush.
                focusBorder = CType(Declarations.MyMainWindow.FindResource("GlassyBorderWhite"), LinearGradientBrush)
            Case 2
                focusBorder = CType(Declarations.MyMainWindow.FindResource("GlassyBorderRed"), LinearGradientBrush)
            Case 3
                focusBorder = CType(Declarations.MyMainWindow.FindResource("GlassyBorderOrange"), LinearGradientBrush)
            Case 4
                focusBorder = CType(Declarations.MyMainWindow.FindResource("GlassyBorderGreen"), LinearGradientBrush)

                'Cas de la selection
            Case 5
                ' Selected codes reuse the unselected brushes, so selection brings no visual
                ' change.
                focusBorder = CType(Declarations.MyMainWindow.FindResource("GlassyBorderWhite"), LinearGradientBrush)
            Case 6
                focusBorder = CType(Declarations.MyMainWindow.FindResource("GlassyBorderRed"), LinearGradientBrush)
            Case 7
                focusBorder = CType(Declarations.MyMainWindow.FindResource("GlassyBorderOrange"), LinearGradientBrush)
            Case 8
                focusBorder = CType(Declarations.MyMainWindow.FindResource("GlassyBorderGreen"), LinearGradientBrush)

        End Select

        Return focusBorder
    End Function


    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Bindings using this converter must be one-way, or pushing a value back throws.
        Throw New NotImplementedException
    End Function
End Class
