''' <summary>
''' Maps the NIVEAU_PRODUCTION table.
''' </summary>
<Table(Name:="NIVEAU_PRODUCTION")>
Public Class NiveauProduction
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_niveau As Integer

    ''' <summary>
    ''' Code_niveau and Code_production together form the key, so a given pair of level and
    ''' production appears at most once.
    ''' </summary>
    <Column(Storage:="_Code_niveau", IsPrimaryKey:=True)>
    Public Property Code_niveau() As Integer
        Get
            Return _Code_niveau
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_niveau, value) Then
                _Code_niveau = value
                OnPropertyChanged("Code_niveau")
            End If
        End Set
    End Property

    Private _Code_production As Integer

    <Column(Storage:="_Code_production", IsPrimaryKey:=True)>
    Public Property Code_production() As Integer
        Get
            Return _Code_production
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_production, value) Then
                _Code_production = value
                OnPropertyChanged("Code_production")
            End If
        End Set
    End Property

    Private _NiveauX As EntityRef(Of Niveau)

    ''' <summary>
    ''' With no OtherKey, LINQ to SQL matches Code_niveau against Niveau's primary key. The setter
    ''' writes the field directly, so Code_niveau follows the assigned level without
    ''' PropertyChanged. Assigning Nothing keeps the old code.
    ''' </summary>
    <Association(Storage:="_NiveauX", ThisKey:="Code_niveau")>
    Public Property NiveauX() As Niveau
        Get
            Return _NiveauX.Entity
        End Get
        Set(ByVal value As Niveau)
            _NiveauX.Entity = value
            If Not IsNothing(value) Then _Code_niveau = value.Code_niveau
        End Set
    End Property

    Private _Statut As Nullable(Of Byte)

    <Column(Storage:="_Statut", CanBeNull:=True)>
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            ' Stored as given, with no change notification.
            _Statut = value
        End Set
    End Property

End Class
