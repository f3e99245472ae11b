''' <summary>
''' Maps the PARAM_PAYS table.
''' </summary>
<Table(Name:="PARAM_PAYS")>
Public Class ParamPays
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised only through OnPropertyChanged, which each setter calls after storing a new value.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The setters pass literal names, so renaming a property also means changing its string here.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_pays As Integer

    ''' <summary>
    ''' LINQ to SQL reads and writes the Storage field directly, so loading a row raises no
    ''' PropertyChanged.
    ''' </summary>
    <Column(Storage:="_Code_pays", IsPrimaryKey:=True)>
    Public Property Code_pays() As Integer
        Get
            Return _Code_pays
        End Get
        Set(ByVal value As Integer)
            ' The field changes and the event fires only when IsEquals reports the values as
            ' different.
            If Not IsEquals(_Code_pays, value) Then
                _Code_pays = value
                OnPropertyChanged("Code_pays")
            End If
        End Set
    End Property

    Private _Date_maj_pays_txt As Nullable(Of Date)

    ''' <summary>
    ''' Nothing maps to a NULL column.
    ''' </summary>
    <Column(Storage:="_Date_maj_pays_txt", CanBeNull:=True)>
    Public Property Date_maj_pays_txt() As Nullable(Of Date)
        Get
            Return _Date_maj_pays_txt
        End Get
        Set(ByVal value As Nullable(Of Date))
            If Not IsEquals(_Date_maj_pays_txt, value) Then
                _Date_maj_pays_txt = value
                OnPropertyChanged("Date_maj_pays_txt")
            End If
        End Set
    End Property

End Class
