Imports System.Windows.Data
Imports System.Globalization

' Converters named by keys of Resources/Ressources.xaml that translate through TraitementChaines.Traduire.

''' <summary>
''' Key TitleConvertor: the label named by the parameter, underscores read as spaces, translated.
''' </summary>
Public Class TitleConvertor
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If IsNothing(parameter) Then Return ""
        Return TraitementChaines.Traduire(parameter.ToString.Replace("_", " "), False, False, "")
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value
    End Function
End Class

''' <summary>
''' Key Traduction: the bound text translated.
''' </summary>
Public Class TraductionTexteConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If IsNothing(value) Then Return ""
        Return TraitementChaines.Traduire(value.ToString, False, False, "")
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value
    End Function
End Class
