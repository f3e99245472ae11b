''' <summary>
''' Maps the LOGO table.
''' </summary>
<Table(Name:="LOGO")>
Public Class Logo
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised only through OnPropertyChanged, with the name of the property that changed.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_illustration As Integer

    ''' <summary>
    ''' Code_illustration is an ordinary column and not part of the key, so it reads 0 until a value
    ''' is set.
    ''' </summary>
    <Column(Storage:="_Code_illustration")>
    Public Property Code_illustration() As Integer
        Get
            Return _Code_illustration
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_illustration, value) Then
                _Code_illustration = value
                OnPropertyChanged("Code_illustration")
            End If
        End Set
    End Property

    Private _Code_logo As Integer

    ''' <summary>
    ''' Code_logo is the only column marked IsPrimaryKey, so it alone identifies the row.
    ''' </summary>
    <Column(Storage:="_Code_logo", IsPrimaryKey:=True)>
    Public Property Code_logo() As Integer
        Get
            Return _Code_logo
        End Get
        Set(ByVal value As Integer)
            ' The field is stored and the event raised only when IsEquals reports a difference, so
            ' assigning the current code raises nothing.
            If Not IsEquals(_Code_logo, value) Then
                _Code_logo = value
                OnPropertyChanged("Code_logo")
            End If
        End Set
    End Property

End Class
