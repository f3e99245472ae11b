' WPF value converters that turn bound model values into display text, brushes or visibility and,
' for editable fields, turn typed text back into model values. Each class is independent and holds
' no fields. ForegroundDesactiveRationConvertor also reads ETAPE4, and two others call Traduire or
' Arrondi. The numeric converters accept anything Single.TryParse can read once the Object is
' implicitly turned into text, and show an empty string otherwise. The editable numeric and date
' converters send blank or unparsable input back as Nothing or 0. Late binding with Option Strict
' off lets Object values be compared to "" and passed straight to Parse methods.
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Globalization

Public Class NullConverter
    Implements IValueConverter

    ''' <summary>
    ''' Shows a number with fewer decimals the larger it is: one decimal from 10 up, two from 1 to
    ''' under 10, and three below 1. Trailing zeros are dropped because the format uses "#". For
    ''' example, 12.345 gives "12.3", 3.14159 gives "3.14" and 0.12345 gives "0.123". Negative
    ''' values all take the three-decimal branch. Input that does not parse as a Single, including
    ''' Nothing, shows as an empty string.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim floatTest As Single
        Dim valueArrondie As String
        If Single.TryParse(value, floatTest) Then
            If IsNothing(floatTest) Then Return ""
            If floatTest >= 10 Then
                valueArrondie = Format(value, "###0.#") ' on limite à 3 digits
            Else
                If floatTest >= 1 Then
                    valueArrondie = Format(value, "###0.##") ' on limite à 3 digits
                Else
                    valueArrondie = Format(value, "###0.###") ' on limite à 3 digits
                End If
            End If
            Return valueArrondie
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' In VB, Nothing = "" is True, so both a missing value and blank text return Nothing. Clearing
    ''' the field therefore writes Nothing back to the source instead of zero. Valid text comes back
    ''' as a Single.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim testFloat As Single
        If value = "" Or Not Single.TryParse(value, testFloat) Then
            Return Nothing
        End If
        Return Single.Parse(value)
    End Function

End Class

Public Class NullNutrimentConverter
    Implements IValueConverter

    ''' <summary>
    ''' Uses the same rounding thresholds as NullConverter. A missing or unparsable value shows the
    ''' text returned by Traduire("A renseigner", ...) instead of a blank. If that placeholder text
    ''' reaches ConvertBack, it fails Single.TryParse and yields Nothing.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim floatTest As Single
        Dim valueArrondie As String
        If Single.TryParse(value, floatTest) Then
            If IsNothing(floatTest) Then Return Traduire("A renseigner", False, False, "")
            If floatTest >= 10 Then
                valueArrondie = Format(value, "###0.#") ' on limite à 3 digits
            Else
                If floatTest >= 1 Then
                    valueArrondie = Format(value, "###0.##") ' on limite à 3 digits
                Else
                    valueArrondie = Format(value, "###0.###") ' on limite à 3 digits
                End If
            End If
            Return valueArrondie
        Else
            Return Traduire("A renseigner", False, False, "")
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim testFloat As Single
        If value = "" Or Not Single.TryParse(value, testFloat) Then
            Return Nothing
        End If
        Return Single.Parse(value)
    End Function

End Class

Public Class NullSansArrondiConverter
    Implements IValueConverter

    ''' <summary>
    ''' Returns the parsed Single itself, with no rounding and no formatting, so the binding decides
    ''' how it is shown. Anything unparsable shows blank.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim floatTest As Single

        If Single.TryParse(value, floatTest) Then
            If IsNothing(floatTest) Then Return ""
            Return floatTest
        Else
            Return ""
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim testFloat As Single
        If value = "" Or Not Single.TryParse(value, testFloat) Then
            Return Nothing
        End If
        Return Single.Parse(value)
    End Function

End Class

Public Class EquationConverter
    Implements IValueConverter

    ''' <summary>
    ''' Numbers and empty strings pass through unchanged. Any other content is replaced by the short
    ''' label "Eq".
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim floatTest As Single
        If Single.TryParse(value, floatTest) Or value = "" Then
            Return value
        Else
            Return "Eq"
        End If
    End Function

    ''' <summary>
    ''' Only numeric text travels back, and it is returned as the same string rather than as a
    ''' Single. Blank text, or the "Eq" label, gives Nothing.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim testFloat As Single
        If value = "" Or Not Single.TryParse(value, testFloat) Then
            Return Nothing
        Else
            Return value
        End If
    End Function

End Class

Public Class RoundConverter
    Implements IValueConverter

    ''' <summary>
    ''' parameter is the number of decimals to show: 0, 1 or 2 as given, and anything else falls to
    ''' three. Val reads it from the binding's ConverterParameter, so a parameter of "2" selects
    ''' "###0.##" and 3.14159 shows as "3.14".
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim floatTest As Single
        Dim valueArrondie As String
        If Single.TryParse(value, floatTest) Then
            Select Case Val(parameter)
                Case 0
                    valueArrondie = Format(value, "###0")
                Case 1
                    valueArrondie = Format(value, "###0.#")
                Case 2
                    valueArrondie = Format(value, "###0.##")
                Case Else
                    valueArrondie = Format(value, "###0.###") ' on limite à 3 digits
            End Select
            Return valueArrondie
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Rounds the typed value, as a Double, to the number of decimals given by parameter.
    ''' Math.Round rounds halves to even by default, so "2.5" with parameter 0 gives 2 and "3.5"
    ''' gives 4.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim testFloat As Single
        If value = "" Or Not Single.TryParse(value, testFloat) Then Return Nothing
        Dim testInt As Integer = Val(parameter)
        Dim valueD As Double = Double.Parse(value)
        ' Assigning the result to testFloat narrows the Double to Single, and that Single is what
        ' gets returned.
        testFloat = Math.Round(valueD, testInt)
        Return testFloat
    End Function

End Class

Public Class EnabledReadOnlyConverter
    Implements IValueConverter

    ''' <summary>
    ''' Inverts a Boolean or its "True"/"False" text. Any other value gives an empty string.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim testBool As Boolean
        If Boolean.TryParse(value, testBool) Then
            Return Not testBool
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' CStr turns Nothing into "", so a missing value returns Nothing before Boolean.Parse is
    ''' reached. Otherwise the inverse of the parsed value goes back to the source.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim testBool As Boolean
        If CStr(value) = "" Or Not Boolean.TryParse(value, testBool) Then
            Return Nothing
        Else
            Return Not Boolean.Parse(value)
        End If
    End Function
End Class

Public Class ForegroundObsoleteConvertor
    Implements IValueConverter

    ''' <summary>
    ''' True paints the text red and False paints it black, with a new brush made on each call. The
    ''' value must be a Boolean or its text, because Boolean.Parse throws on anything else, Nothing
    ''' included.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        Dim obsolete As Boolean = Boolean.Parse(value)
        Dim colorBrush As SolidColorBrush

        If obsolete Then
            colorBrush = New SolidColorBrush(Colors.Red)
        Else
            colorBrush = New SolidColorBrush(Colors.Black)
        End If
        Return colorBrush
    End Function

    ''' <summary>
    ''' Display-only converter: ConvertBack returns its input unchanged.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value
    End Function
End Class

Public Class ForegroundActiveConvertor
    Implements IValueConverter

    ''' <summary>
    ''' Reverses ForegroundObsoleteConvertor's test: red when the flag is False, black when it is
    ''' True. The same Boolean.Parse requirement applies.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        Dim active As Boolean = Boolean.Parse(value)
        Dim colorBrush As SolidColorBrush

        If Not active Then
            colorBrush = New SolidColorBrush(Colors.Red)
        Else
            colorBrush = New SolidColorBrush(Colors.Black)
        End If
        Return colorBrush
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value
    End Function
End Class

Public Class ForegroundDesactiveConvertor
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        ' Nothing is treated as False before parsing, so a missing flag draws black while True
        ' draws gray.
        If IsNothing(value) Then
            value = False
        End If
        Dim active As Boolean = Boolean.Parse(value)
        Dim colorBrush As SolidColorBrush

        If active Then
            colorBrush = New SolidColorBrush(Colors.Gray)
        Else
            colorBrush = New SolidColorBrush(Colors.Black)
        End If
        Return colorBrush
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value
    End Function
End Class

Public Class ForegroundDesactiveRationConvertor
    Implements IValueConverter

    ''' <summary>
    ''' Draws gray, from the system GrayTextBrush so it follows the Windows theme, when the flag is
    ''' True or when ETAPE4 is False. It draws black only when the flag is False and ETAPE4 is True.
    ''' ETAPE4 is read only when the binding re-evaluates, so changing it alone does not recolour
    ''' existing text.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        If IsNothing(value) Then
            value = False
        End If
        Dim active As Boolean = Boolean.Parse(value)
        Dim colorBrush As SolidColorBrush

        If active Or Not ETAPE4 Then
            colorBrush = SystemColors.GrayTextBrush
        Else
            colorBrush = New SolidColorBrush(Colors.Black)
        End If
        Return colorBrush
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value
    End Function
End Class

Public Class BooleanToVisibleConvertor
    Implements IValueConverter

    ''' <summary>
    ''' Nothing counts as False. True gives Visible, and False gives Collapsed, which removes the
    ''' element from layout.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim utilisation As Boolean
        If Not IsNothing(value) Then
            utilisation = Boolean.Parse(value)
        Else
            utilisation = False
        End If
        If utilisation Then
            Return Visibility.Visible
        Else
            Return Visibility.Collapsed
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value
    End Function
End Class

Public Class EnabledToVisibleConvertor
    Implements IValueConverter

    ''' <summary>
    ''' Inverse mapping: False or Nothing gives Visible, and True gives Hidden. Unlike Collapsed,
    ''' Hidden keeps the element's layout space.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim utilisation As Boolean
        If Not IsNothing(value) Then
            utilisation = Boolean.Parse(value)
        Else
            utilisation = False
        End If
        If Not utilisation Then
            Return Visibility.Visible
        Else
            Return Visibility.Hidden
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value
    End Function
End Class

Public Class IntegerToBooleanConvertor
    Implements IValueConverter

    ''' <summary>
    ''' Maps the integer 1 to True and every other integer to False, and Nothing to False. A value
    ''' that is not an integer is returned unchanged rather than converted.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If IsNothing(value) Then Return False
        Dim maValeur As Integer
        Dim testInt As Integer
        If Not Integer.TryParse(value, testInt) Then
            Return value
        End If
        maValeur = Integer.Parse(value)
        If maValeur = 1 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Reverse mapping: True becomes 1, and False or Nothing becomes 0, while non-Boolean values
    ''' pass through unchanged. Together with Convert, only 0 and 1 survive a round trip: 2 shows as
    ''' False and comes back as 0.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        If IsNothing(value) Then Return 0
        Dim maValeur As Boolean
        Dim testBool As Boolean
        If Not Boolean.TryParse(value, testBool) Then
            Return value
        End If
        maValeur = Boolean.Parse(value)
        If maValeur Then
            Return 1
        Else
            Return 0
        End If
    End Function

End Class

Public Class DonneesTechniquesConverter
    Implements IValueConverter

    ''' <summary>
    ''' Zero is displayed as blank, and any other number as its own ToString text without rounding.
    ''' Unparsable values are also blank.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim floatTest As Single
        If Single.TryParse(value, floatTest) Then
            If floatTest = 0 Then
                Return ""
            Else
                Dim floatString As String = value.ToString
                Return floatString
            End If
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Blank or unparsable input goes back as 0 rather than Nothing. A cleared field therefore
    ''' stores zero, which Convert again shows as blank.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim testFloat As Single
        If value = "" Or Not Single.TryParse(value, testFloat) Then
            Return 0
        End If
        Return Single.Parse(value)
    End Function

End Class

Public Class DateConvertor
    Implements IValueConverter

    ''' <summary>
    ''' Shows only the date part, in the current culture's short date pattern. Nothing and
    ''' unparsable values show as blank.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim maDate As Date

        If IsNothing(value) Then
            Return ""
        End If

        If Date.TryParse(value, maDate) Then
            Return maDate.ToShortDateString()
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Blank or unparsable text returns Nothing. Otherwise Date.Parse reads the text with the same
    ''' culture rules that TryParse has just accepted.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim testDate As Date
        If value = "" Or Not Date.TryParse(value, testDate) Then
            Return Nothing
        End If
        Return Date.Parse(value)
    End Function
End Class

Public Class DateLongConvertor
    Implements IValueConverter

    ''' <summary>
    ''' Long form: two-digit day, full month name and four-digit year, with month names from the
    ''' current culture. Unparsable values show blank.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim maDate As Date
        If Date.TryParse(value, maDate) Then
            Return Format(maDate, "dd MMMM yyyy")
        Else
            Return ""
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim testDate As Date
        If value = "" Or Not Date.TryParse(value, testDate) Then
            Return Nothing
        End If
        Return Date.Parse(value)
    End Function

End Class

Public Class PourcentageConverter
    Implements IValueConverter

    ''' <summary>
    ''' -1 is displayed as "/", and any other integer is returned as an Integer. Non-integers show
    ''' blank.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim monPourcentage As Integer
        If Int32.TryParse(value, monPourcentage) Then
            If monPourcentage = -1 Then
                Return "/"
            Else
                Return Int32.Parse(value)
            End If
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Blank or non-integer input goes back as 0, and that includes the "/" shown for -1. A source
    ''' value of -1 therefore becomes 0 if its displayed text is written back.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim testInt As Integer
        If value = "" Or Not Int32.TryParse(value, testInt) Then
            Return 0
        End If
        Return Int32.Parse(value)
    End Function
End Class

Public Class ValeurCalculEpuisetteConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Non-zero numbers are passed through Arrondi and wrapped in parentheses. Zero, Nothing
        ' and unparsable values show blank.
        If IsNothing(value) Then Return ""
        Dim testDble As Single
        If Single.TryParse(value, testDble) Then
            If testDble = 0 Then
                Return ""
            Else
                Return "(" & Arrondi(testDble) & ")"
            End If
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Display-only converter: ConvertBack returns its input unchanged.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value
    End Function

End Class
