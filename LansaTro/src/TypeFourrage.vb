''' <summary>
''' Maps the TYPE_FOURRAGE table.
''' </summary>
<Table(Name:="TYPE_FOURRAGE")>
Public Class TypeFourrage
    Inherits SelectableItem

    Private _Code_type_fourrage As Integer

    <Column(Storage:="_Code_type_fourrage", IsPrimaryKey:=True)>
    Public Property Code_type_fourrage() As Integer
        Get
            Return _Code_type_fourrage
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_type_fourrage, value) Then
                _Code_type_fourrage = value
                OnPropertyChanged("Code_type_fourrage")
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
            If Not IsEquals(_Nom, value) Then
                _Nom = value
                OnPropertyChanged("Nom")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Exposes the primary key Code_type_fourrage as the SelectableItem Code.
    ''' </summary>
    Public Overrides ReadOnly Property Code As Integer
        Get
            Return Code_type_fourrage
        End Get
    End Property

    ''' <summary>
    ''' An empty string means the translated name has not been fetched yet.
    ''' </summary>
    Private _NomTraduction As String = ""

    Public ReadOnly Property NomTraduction As String
        Get
            ' The first read looks the name up with Code_type_fourrage and "TYPEFOURRAGE", the
            ' upper-cased type name, and caches it. Later changes to the code do not refresh it,
            ' and an empty result is fetched again next time.
            If _NomTraduction = "" Then _NomTraduction = RenvoieNom(Code_type_fourrage, UCase(Me.GetType().Name))
            Return _NomTraduction
        End Get
    End Property

End Class
