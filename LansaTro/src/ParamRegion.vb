''' <summary>
''' Maps the PARAM_REGION table.
''' </summary>
<Table(Name:="PARAM_REGION")>
Public Class ParamRegion
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_region As Integer

    ''' <summary>
    ''' Primary key, and also the ThisKey through which RegionX finds its Region.
    ''' </summary>
    <Column(Storage:="_Code_region", IsPrimaryKey:=True)>
    Public Property Code_region() As Integer
        Get
            Return _Code_region
        End Get
        Set(ByVal value As Integer)
            ' An assignment that IsEquals treats as equal changes nothing and raises no event.
            If Not IsEquals(_Code_region, value) Then
                _Code_region = value
                OnPropertyChanged("Code_region")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The three update dates are independent nullable columns, and each setter notifies only its
    ''' own name.
    ''' </summary>
    Private _Date_maj_region_img As Nullable(Of Date)

    <Column(Storage:="_Date_maj_region_img", CanBeNull:=True)>
    Public Property Date_maj_region_img() As Nullable(Of Date)
        Get
            Return _Date_maj_region_img
        End Get
        Set(ByVal value As Nullable(Of Date))
            If Not IsEquals(_Date_maj_region_img, value) Then
                _Date_maj_region_img = value
                OnPropertyChanged("Date_maj_region_img")
            End If
        End Set
    End Property

    Private _Date_maj_region_tech_txt As Nullable(Of Date)

    <Column(Storage:="_Date_maj_region_tech_txt", CanBeNull:=True)>
    Public Property Date_maj_region_tech_txt() As Nullable(Of Date)
        Get
            Return _Date_maj_region_tech_txt
        End Get
        Set(ByVal value As Nullable(Of Date))
            If Not IsEquals(_Date_maj_region_tech_txt, value) Then
                _Date_maj_region_tech_txt = value
                OnPropertyChanged("Date_maj_region_tech_txt")
            End If
        End Set
    End Property

    Private _Date_maj_region_txt As Nullable(Of Date)

    <Column(Storage:="_Date_maj_region_txt", CanBeNull:=True)>
    Public Property Date_maj_region_txt() As Nullable(Of Date)
        Get
            Return _Date_maj_region_txt
        End Get
        Set(ByVal value As Nullable(Of Date))
            If Not IsEquals(_Date_maj_region_txt, value) Then
                _Date_maj_region_txt = value
                OnPropertyChanged("Date_maj_region_txt")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds the related Region. LINQ to SQL resolves it by matching Code_region.
    ''' </summary>
    Private _RegionX As EntityRef(Of Region)

    <Association(Storage:="_RegionX", ThisKey:="Code_region")>
    Public Property RegionX() As Region
        Get
            Return _RegionX.Entity
        End Get
        Set(ByVal value As Region)
            ' Only the entity reference changes here, so no PropertyChanged fires for RegionX.
            _RegionX.Entity = value
            ' The key is written to the field, not through the Code_region setter, so no
            ' Code_region notification is raised. Assigning a Region whose Code_region is 3 sets
            ' the key to 3. Assigning Nothing clears the reference but keeps the previous key.
            If Not IsNothing(value) Then _Code_region = value.Code_region
        End Set
    End Property

End Class
