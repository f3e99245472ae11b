Namespace Global.Caltalin.Presentation.Converter
    ''' <summary>
    ''' Shows the required-field mark while the bound text is empty, hides it once text is entered.
    ''' </summary>
    Public Class StringToVisibilityConverter
        Implements System.Windows.Data.IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            Return If(String.IsNullOrEmpty(TryCast(value, String)), System.Windows.Visibility.Visible, System.Windows.Visibility.Collapsed)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Return System.Windows.Data.Binding.DoNothing
        End Function
    End Class
End Namespace

Namespace Global.CommonsConverter
    ''' <summary>
    ''' Captions bound as Path=[Key]: each key translated by TraitementChaines.
    ''' </summary>
    Public Class StringResourcesMultiLingue
        Default Public ReadOnly Property Item(ByVal cle As String) As String
            Get
                Return Global.LansaTro.TraitementChaines.Traduire(cle)
            End Get
        End Property
    End Class
End Namespace
