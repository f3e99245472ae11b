''' <summary>
''' Maps the INDICATEUR_ATELIER table.
''' </summary>
<Table(Name:="INDICATEUR_ATELIER")>
Public Class IndicateurAtelier
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised by the two key setters only when IsEquals reports a different value.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Storage points LINQ to SQL at this field, so loading a row bypasses the setter and its
    ''' notification.
    ''' </summary>
    Private _Code_atelier As Integer

    ''' <summary>
    ''' Code_atelier with Code_indicateur makes the composite primary key. Both setters follow the
    ''' same check-then-notify pattern.
    ''' </summary>
    <Column(Storage:="_Code_atelier", IsPrimaryKey:=True)>
    Public Property Code_atelier() As Integer
        Get
            Return _Code_atelier
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_atelier, value) Then
                _Code_atelier = value
                OnPropertyChanged("Code_atelier")
            End If
        End Set
    End Property

    Private _Code_indicateur As Integer

    <Column(Storage:="_Code_indicateur", IsPrimaryKey:=True)>
    Public Property Code_indicateur() As Integer
        Get
            Return _Code_indicateur
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_indicateur, value) Then
                _Code_indicateur = value
                OnPropertyChanged("Code_indicateur")
            End If
        End Set
    End Property

    ''' <summary>
    ''' True when every mapped column of obj holds the same value as this row.
    ''' </summary>
    Public Function EstEgal(ByRef obj As IndicateurAtelier) As Boolean
        If IsNothing(obj) Then Return False
        ' Both mapped columns are keys, so EstEgal is True exactly when obj has the same
        ' Code_atelier and Code_indicateur pair. Equals compares the boxed integers by value.
        For Each prp As Reflection.PropertyInfo In Me.GetType.GetProperties
            If prp.IsDefined(GetType(ColumnAttribute), True) AndAlso Not Equals(prp.GetValue(obj, Nothing), prp.GetValue(Me, Nothing)) Then Return False
        Next
        Return True
    End Function

End Class
