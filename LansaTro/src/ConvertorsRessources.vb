Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Globalization

' Converters named by the keys of Resources/Ressources.xaml and Themes/Styles.xaml.

''' <summary>
''' Keys FalseToHidden and InverseToHidden: True shows the element, anything else hides it and keeps
''' its space.
''' </summary>
Public Class FalseToHiddenConvertor
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Only a Boolean True gives Visible; False, Nothing or any other type gives Hidden, which
        ' keeps the element's layout space, unlike Collapsed.
        If TypeOf value Is Boolean AndAlso CBool(value) Then Return Visibility.Visible
        Return Visibility.Hidden
    End Function

    ''' <summary>
    ''' Hands back the incoming value unconverted; the same holds for every ConvertBack here except
    ''' InverseBooleanConverter's.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value
    End Function
End Class

''' <summary>
''' Negates the value in both directions, so it works in two-way bindings of a Boolean property.
''' </summary>
Public Class InverseBooleanConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' CBool of Nothing is False, so an unset value converts to True; a string that does not
        ' read as a Boolean makes CBool throw.
        Return Not CBool(value)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Not CBool(value)
    End Function
End Class

Public Class ConvertisseurMajuscule
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Nothing gives an empty string; other values go through ToString, then UCase with the
        ' current culture's rules.
        If IsNothing(value) Then Return ""
        Return UCase(value.ToString)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value
    End Function
End Class

''' <summary>
''' Key c_maj_premiere_lettre: the first letter in capitals, the rest as given.
''' </summary>
Public Class MajPremiereLettreConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If IsNothing(value) Then Return ""
        Dim texte As String = value.ToString
        ' Left and Mid tolerate short text: "" stays "", "a" gives "A", and "lait" gives "Lait".
        Return UCase(Left(texte, 1)) & Mid(texte, 2)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value
    End Function
End Class

''' <summary>
''' Key StringVirgule: the value as text with a decimal comma.
''' </summary>
Public Class StringVirguleConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If IsNothing(value) Then Return ""
        ' Every dot in ToString's output becomes a comma, e.g. a value whose text is 2.5 gives
        ' 2,5; the culture argument is not used, so text that already has a comma passes
        ' unchanged.
        Return value.ToString.Replace(".", ",")
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value
    End Function
End Class

''' <summary>
''' Key BrushToBorderBrush: a darker shade of the bound brush's colour.
''' </summary>
Public Class BrushToBorderBrushConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim brush As SolidColorBrush = TryCast(value, SolidColorBrush)
        ' A non-solid or missing brush is returned as is, so gradients keep their own border.
        If IsNothing(brush) Then Return value
        Dim c As Color = brush.Color
        ' Each colour channel is scaled to 60% and alpha is kept, e.g. 200, 100, 50 becomes 120,
        ' 60, 30; CByte rounds any fraction.
        Return New SolidColorBrush(Color.FromArgb(c.A, CByte(c.R * 0.6), CByte(c.G * 0.6), CByte(c.B * 0.6)))
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value
    End Function
End Class

''' <summary>
''' Key BrushToMidLight: the bound brush's colour halfway to white.
''' </summary>
Public Class BrushToMidLightConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim brush As SolidColorBrush = TryCast(value, SolidColorBrush)
        If IsNothing(brush) Then Return value
        Dim c As Color = brush.Color
        ' Each channel is averaged with 255 using integer division, e.g. 0 gives 127 and 200 gives
        ' 227; white stays white and alpha is kept.
        Return New SolidColorBrush(Color.FromArgb(c.A, CByte((c.R + 255) \ 2), CByte((c.G + 255) \ 2), CByte((c.B + 255) \ 2)))
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value
    End Function
End Class
