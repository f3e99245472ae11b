''' <summary>
''' Maps the TYPE_CATEGORIE table.
''' </summary>
<Table(Name:="TYPE_CATEGORIE")>
Public Class TypeCategorie
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised through OnPropertyChanged by both setters when a value actually changes.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_type_categorie As Integer

    ''' <summary>
    ''' Code_type_categorie alone is the primary key, and Nom is the only other mapped column.
    ''' </summary>
    <Column(Storage:="_Code_type_categorie", IsPrimaryKey:=True)>
    Public Property Code_type_categorie() As Integer
        Get
            Return _Code_type_categorie
        End Get
        Set(ByVal value As Integer)
            ' IsEquals decides whether the value changed. An equal value is neither stored again
            ' nor announced, so no PropertyChanged fires.
            If Not IsEquals(_Code_type_categorie, value) Then
                _Code_type_categorie = value
                OnPropertyChanged("Code_type_categorie")
            End If
        End Set
    End Property

    Private _Nom As String

    <Column(Storage:="_Nom")>
    Public Property Nom() As String
        Get
            Return _Nom
        End Get
        Set(ByVal value As String)
            ' Nom is stored as given, with no trimming and no check for an empty name.
            If Not IsEquals(_Nom, value) Then
                _Nom = value
                OnPropertyChanged("Nom")
            End If
        End Set
    End Property

End Class
