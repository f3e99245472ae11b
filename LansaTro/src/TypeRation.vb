''' <summary>
''' Maps the TYPE_RATION table.
''' </summary>
<Table(Name:="TYPE_RATION")>
Public Class TypeRation
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_type_ration As Integer

    ''' <summary>
    ''' Code_type_ration is the only key; Nom is a mapped column, while NomTraduction is computed
    ''' and never stored.
    ''' </summary>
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

    Private _Nom As String

    <Column(Storage:="_Nom")>
    Public Property Nom() As String
        Get
            Return _Nom
        End Get
        Set(ByVal value As String)
            ' Only assignments made from code reach this check; when rows are loaded, LINQ to SQL
            ' fills _Nom directly through Storage and raises nothing.
            If Not IsEquals(_Nom, value) Then
                _Nom = value
                OnPropertyChanged("Nom")
            End If
        End Set
    End Property

    Private _NomTraduction As String = ""

    Public ReadOnly Property NomTraduction As String
        Get
            ' The translation is looked up once with the key "TYPERATION" and then kept. It is not
            ' refreshed when Code_type_ration or Nom change, and an empty result is looked up
            ' again on every read.
            If _NomTraduction = "" Then _NomTraduction = RenvoieNom(Code_type_ration, UCase(Me.GetType().Name))
            Return _NomTraduction
        End Get
    End Property

End Class
