''' <summary>
''' Maps the PRODUCTION_ELEVEUR table.
''' </summary>
<Table(Name:="PRODUCTION_ELEVEUR")>
Public Class ProductionEleveur
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised by the setters of the four key columns and of Code_atelier; ProductionX and Statut
    ''' change values without raising it.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_eleveur As Integer

    ''' <summary>
    ''' Code_eleveur, Code_production, Code_region_user and Code_user together form the composite
    ''' key, so the same production can be linked to the same Code_eleveur once for each user and
    ''' region pair.
    ''' </summary>
    <Column(Storage:="_Code_eleveur", IsPrimaryKey:=True)>
    Public Property Code_eleveur() As Integer
        Get
            Return _Code_eleveur
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_eleveur, value) Then
                _Code_eleveur = value
                OnPropertyChanged("Code_eleveur")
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

    Private _Code_region_user As Integer

    <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)>
    Public Property Code_region_user() As Integer
        Get
            Return _Code_region_user
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_region_user, value) Then
                _Code_region_user = value
                OnPropertyChanged("Code_region_user")
            End If
        End Set
    End Property

    Private _Code_user As Integer

    <Column(Storage:="_Code_user", IsPrimaryKey:=True)>
    Public Property Code_user() As Integer
        Get
            Return _Code_user
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_user, value) Then
                _Code_user = value
                OnPropertyChanged("Code_user")
            End If
        End Set
    End Property

    Private _ProductionX As EntityRef(Of Production)

    ''' <summary>
    ''' The association uses Code_production only; the other three key parts play no role in finding
    ''' the Production.
    ''' </summary>
    <Association(Storage:="_ProductionX", ThisKey:="Code_production")>
    Public Property ProductionX() As Production
        Get
            Return _ProductionX.Entity
        End Get
        Set(ByVal value As Production)
            _ProductionX.Entity = value
            ' Writes the field directly, so setting Code_production through ProductionX raises no
            ' PropertyChanged; assigning Nothing keeps the previous code.
            If Not IsNothing(value) Then _Code_production = value.Code_production
        End Set
    End Property

    ''' <summary>
    ''' The setter assigns with no comparison and no PropertyChanged, unlike Code_atelier below.
    ''' </summary>
    Private _Statut As Nullable(Of Byte)

    <Column(Storage:="_Statut", CanBeNull:=True)>
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            _Statut = value
        End Set
    End Property

    ''' <summary>
    ''' A nullable column outside the key; Nothing stands for a NULL Code_atelier in the table.
    ''' </summary>
    Private _Code_atelier As Nullable(Of Integer)

    <Column(Storage:="_Code_atelier", CanBeNull:=True)>
    Public Property Code_atelier() As Nullable(Of Integer)
        Get
            Return _Code_atelier
        End Get
        Set(ByVal value As Nullable(Of Integer))
            ' Either side may be Nothing here, since both the field and the new value are
            ' Nullable(Of Integer).
            If Not IsEquals(_Code_atelier, value) Then
                _Code_atelier = value
                OnPropertyChanged("Code_atelier")
            End If
        End Set
    End Property

End Class
