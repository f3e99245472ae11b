''' <summary>
''' Maps the PAYS_REGION table.
''' </summary>
<Table(Name:="PAYS_REGION")>
Public Class PaysRegion
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Only the Code_pays and Code_region setters raise this event.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Code_pays and Code_region together form the primary key, so a region can be linked to
    ''' several countries but each pair appears once. Patch51 joins this table on Code_region and
    ''' keeps rows with Code_pays 1 to pick its regions.
    ''' </summary>
    Private _Code_pays As Integer

    <Column(Storage:="_Code_pays", IsPrimaryKey:=True)>
    Public Property Code_pays() As Integer
        Get
            Return _Code_pays
        End Get
        Set(ByVal value As Integer)
            ' The event fires only when IsEquals reports a different value.
            If Not IsEquals(_Code_pays, value) Then
                _Code_pays = value
                OnPropertyChanged("Code_pays")
            End If
        End Set
    End Property

    Private _Code_region As Integer

    <Column(Storage:="_Code_region", IsPrimaryKey:=True)>
    Public Property Code_region() As Integer
        Get
            Return _Code_region
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_region, value) Then
                _Code_region = value
                OnPropertyChanged("Code_region")
            End If
        End Set
    End Property

    Private _PaysX As EntityRef(Of Pays)

    <Association(Storage:="_PaysX", ThisKey:="Code_pays")>
    Public Property PaysX() As Pays
        Get
            Return _PaysX.Entity
        End Get
        Set(ByVal value As Pays)
            ' Assigning a country also copies its Code_pays straight into the key field, bypassing
            ' the Code_pays setter, so no PropertyChanged is raised for it. Assigning Nothing
            ' clears the reference but leaves Code_pays as it was.
            _PaysX.Entity = value
            If Not IsNothing(value) Then _Code_pays = value.Code_pays
        End Set
    End Property

    Private _RegionX As EntityRef(Of Region)

    <Association(Storage:="_RegionX", ThisKey:="Code_region")>
    Public Property RegionX() As Region
        Get
            Return _RegionX.Entity
        End Get
        Set(ByVal value As Region)
            ' As with PaysX, the region's Code_region is written to the key field without an
            ' event, and Nothing keeps the previous code.
            _RegionX.Entity = value
            If Not IsNothing(value) Then _Code_region = value.Code_region
        End Set
    End Property

    Private _Statut As Nullable(Of Byte)

    <Column(Storage:="_Statut", CanBeNull:=True)>
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            ' Statut changes are stored without raising PropertyChanged.
            _Statut = value
        End Set
    End Property

End Class
