''' <summary>
''' Maps the TYPE_RATION_PRODUCTION table.
''' </summary>
<Table(Name:="TYPE_RATION_PRODUCTION")>
Public Class TypeRationProduction
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_production As Integer

    ''' <summary>
    ''' The two key columns together are the whole row: each row links one production code to one
    ''' ration type, and a given pair can occur only once.
    ''' </summary>
    <Column(Storage:="_Code_production", IsPrimaryKey:=True)>
    Public Property Code_production() As Integer
        Get
            Return _Code_production
        End Get
        Set(ByVal value As Integer)
            ' Only assignments made from code reach this check; LINQ to SQL fills _Code_production
            ' directly through Storage when loading.
            If Not IsEquals(_Code_production, value) Then
                _Code_production = value
                OnPropertyChanged("Code_production")
            End If
        End Set
    End Property

    Private _Code_type_ration As Integer

    <Column(Storage:="_Code_type_ration", IsPrimaryKey:=True)>
    Public Property Code_type_ration() As Integer
        Get
            Return _Code_type_ration
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_type_ration, value) Then
                _Code_type_ration = value
                OnPropertyChanged("Code_type_ration")
            End If
        End Set
    End Property

End Class
