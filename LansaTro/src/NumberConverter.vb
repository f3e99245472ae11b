' Four converters format numbers for display and parse edited text back to Single. NumberConverter
' picks the number of decimals from the magnitude, while the others use fixed patterns:
' NumberRationConverter keeps two decimals, and the per-category ration and price converters keep
' three. Each Convert returns an empty string when the value does not parse as Single. Each
' ConvertBack returns Nothing for empty or unparsable text.
Imports System.Globalization
Imports System
Imports System.Text
Imports System.Windows.Data

Public Class NumberConverter

    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        ' Implicit conversion to String so TryParse can test the value; parsing follows the
        ' current culture.
        Dim valeur As String = value
        Dim Number As Single

        If Single.TryParse(valeur, Number) Then
            If Number >= 10 Then
                ' The original value is formatted, not Number. With a numeric value, # drops
                ' trailing zeros: 12.345 gives "12.3" and 20 gives "20".
                Return Format(value, "###0.#")
            ElseIf Number >= 1 Then
                ' Values from 1 up to just under 10 keep two decimals, for example 3.14159 gives
                ' "3.14".
                Return Format(value, "###0.##")
            Else
                ' Values below 1, including every negative, keep three decimals: 0.12345 gives
                ' "0.123" and -50 gives "-50".
                Return Format(value, "###0.###")
            End If
        End If
        Return ""
    End Function


    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack

        Dim Number As Single

        ' Or evaluates both sides. A Nothing value also compares equal to "" in Visual Basic and
        ' returns Nothing.
        If value = "" Or Not Single.TryParse(CStr(value), Number) Then
            Return Nothing
        End If
        ' The text already passed TryParse, so this parse gives the same Single.
        Return Single.Parse(CStr(value))
    End Function
End Class

Public Class NumberRationConverter

    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        Dim valeur As String = value
        Dim Number As Single

        If Single.TryParse(valeur, Number) Then
            ' A fixed two-decimal pattern regardless of magnitude, for example 0.12345 gives
            ' "0.12".
            Return Format(value, "###0.##")
        Else
            Return ""
        End If
    End Function


    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack

        Dim Number As Single

        If value = "" Or Not Single.TryParse(CStr(value), Number) Then
            Return Nothing
        End If
        Return Single.Parse(CStr(value))
    End Function
End Class

Public Class NumberParCategorieRationConverter

    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        Dim valeur As String = value
        Dim Number As Single

        If Single.TryParse(valeur, Number) Then
            ' Three decimals at every magnitude, for example 1.5 gives "1.5" and 2.34567 gives
            ' "2.346".
            Dim test As String = Format(value, "###0.###")

            Return test
        Else
            Return ""
        End If
    End Function


    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack

        Dim Number As Single

        If value = "" Or Not Single.TryParse(CStr(value), Number) Then
            Return Nothing
        End If
        Return Single.Parse(CStr(value))
    End Function
End Class

Public Class PrixConverter

    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        Dim valeur As String = value
        Dim Number As Single

        If Single.TryParse(valeur, Number) Then
            ' Same three-decimal pattern as the per-category ration converter.
            Return Format(value, "###0.###")
        Else
            Return ""
        End If
    End Function


    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack

        Dim Number As Single

        If value = "" Or Not Single.TryParse(CStr(value), Number) Then
            Return Nothing
        End If
        Return Single.Parse(CStr(value))
    End Function
End Class
