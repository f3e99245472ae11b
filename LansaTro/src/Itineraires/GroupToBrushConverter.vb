' Converts a group number into the gradient brush for that group's button, so XAML bindings can
' colour controls by group. Numbers 1 through 9 map to application resources named
' GradientBoutonGroupe1 to GradientBoutonGroupe9. Any other number gets a built-in fallback brush.
' Conversion works only in one direction.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows

Namespace Itineraires

Public Class GroupToBrushConverter
    Implements IValueConverter

    Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' A boxed Integer unboxes directly, and Nothing becomes 0, which falls through to the
        ' fallback brush.
        Dim numero = CType(value, Integer)
        ' This Aqua-to-AliceBlue brush at a 15-degree angle is returned unchanged for any number
        ' outside 1 to 9, such as 0 or 10.
        Dim GradientBrush As New LinearGradientBrush(Colors.Aqua, Colors.AliceBlue, 15)
        Select Case numero


            Case 1
                ' FindResource throws when the key is absent from the application resources, and
                ' the cast fails if the resource is not a LinearGradientBrush; for example, 3
                ' looks up GradientBoutonGroupe3.
                GradientBrush = CType(Application.Current.FindResource("GradientBoutonGroupe1"), LinearGradientBrush)

            Case 2
                GradientBrush = CType(Application.Current.FindResource("GradientBoutonGroupe2"), LinearGradientBrush)
            Case 3
                GradientBrush = CType(Application.Current.FindResource("GradientBoutonGroupe3"), LinearGradientBrush)
            Case 4
                GradientBrush = CType(Application.Current.FindResource("GradientBoutonGroupe4"), LinearGradientBrush)
            Case 5
                GradientBrush = CType(Application.Current.FindResource("GradientBoutonGroupe5"), LinearGradientBrush)
            Case 6
                GradientBrush = CType(Application.Current.FindResource("GradientBoutonGroupe6"), LinearGradientBrush)
            Case 7
                GradientBrush = CType(Application.Current.FindResource("GradientBoutonGroupe7"), LinearGradientBrush)
            Case 8
                GradientBrush = CType(Application.Current.FindResource("GradientBoutonGroupe8"), LinearGradientBrush)
            Case 9
                GradientBrush = CType(Application.Current.FindResource("GradientBoutonGroupe9"), LinearGradientBrush)

        End Select
        Return GradientBrush

    End Function

    ''' <summary>
    ''' Always throws, so bindings using this converter must be one-way.
    ''' </summary>
    Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class
End Namespace
