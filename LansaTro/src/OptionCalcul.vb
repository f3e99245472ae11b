''' <summary>
''' Maps the OPTION_CALCUL table.
''' </summary>
<Table(Name:="OPTION_CALCUL")>
Public Class OptionCalcul
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised by OnPropertyChanged after a setter changes a value, with the property's name as it
    ''' is written in the class.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_option_calcul As Integer

    <Column(Storage:="_Code_option_calcul", IsPrimaryKey:=True)>
    Public Property Code_option_calcul() As Integer
        Get
            Return _Code_option_calcul
        End Get
        Set(ByVal value As Integer)
            ' Storage lets LINQ to SQL set the field directly on load. Only assignments through
            ' this setter, when IsEquals reports a change, raise PropertyChanged.
            If Not IsEquals(_Code_option_calcul, value) Then
                _Code_option_calcul = value
                OnPropertyChanged("Code_option_calcul")
            End If
        End Set
    End Property

End Class
