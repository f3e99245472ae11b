' Maps a color name bound from the view to a brush. The string "Red" returns the application
' resource ColorLightRed, and any other value returns the newly created default SolidColorBrush.
' Conversion only runs one way.
Imports System
Imports System.Text
Imports System.Windows.Data
Imports System.Windows.Media

Public Class ColorToBrushConverter

    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        ' The bound object is converted implicitly to String, so a non-text value is compared by
        ' its string form.
        Dim couleur As String = value
        Dim focusBorder As New SolidColorBrush()

        Select Case couleur
            Case "Red"
                focusBorder = Application.Current.FindResource("ColorLightRed")

            Case "Green"

        End Select

        Return focusBorder
    End Function


    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
