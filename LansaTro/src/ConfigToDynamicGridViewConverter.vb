' Builds a GridView at bind time from a ColumnConfig, with one column per configured entry, each
' titled by its header and bound through its data field; any other input leaves the target
' untouched, and converting back is refused.
Imports System.Windows.Controls
Imports System.Windows.Markup

Public Class ConfigToDynamicGridViewConverter
    Implements System.Windows.Data.IValueConverter


    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim config As ColumnConfig = TryCast(value, ColumnConfig)

        If config IsNot Nothing Then
            Dim gridview As New GridView()
            For Each column As Column In config.Columns
                ' DataField is used as a binding path on each row item, so it must name a property
                ' of the items shown.
                Dim binding As New System.Windows.Data.Binding(column.DataField)
                gridview.Columns.Add( _
                    New GridViewColumn With {.Header = column.Header, .DisplayMemberBinding = binding} _
                    )
            Next
            Return gridview
        Else
            ' Binding.DoNothing keeps the target's current value instead of setting null.
            Return System.Windows.Data.Binding.DoNothing
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class
