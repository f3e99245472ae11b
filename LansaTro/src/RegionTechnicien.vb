''' <summary>
''' Maps the REGION_TECHNICIEN table.
''' </summary>
<Table(Name:="REGION_TECHNICIEN")>
Public Class RegionTechnicien
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised only by the two key setters, and only on a real change; Statut and the association
    ''' setters raise nothing.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Both key columns are IsPrimaryKey, so Code_region and Code_technicien form a composite key;
    ''' Storage lets LINQ to SQL fill the fields without the setters.
    ''' </summary>
    Private _Code_region As Integer

    <Column(Storage:="_Code_region", IsPrimaryKey:=True)>
    Public Property Code_region() As Integer
        Get
            Return _Code_region
        End Get
        Set(ByVal value As Integer)
            ' Only a value IsEquals reports as different is stored and announced, so assigning the
            ' current value raises no event.
            If Not IsEquals(_Code_region, value) Then
                _Code_region = value
                OnPropertyChanged("Code_region")
            End If
        End Set
    End Property

    Private _Code_technicien As Integer

    <Column(Storage:="_Code_technicien", IsPrimaryKey:=True)>
    Public Property Code_technicien() As Integer
        Get
            Return _Code_technicien
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_technicien, value) Then
                _Code_technicien = value
                OnPropertyChanged("Code_technicien")
            End If
        End Set
    End Property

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

    Private _RegionX As EntityRef(Of Region)

    <Association(Storage:="_RegionX", ThisKey:="Code_region")>
    Public Property RegionX() As Region
        Get
            Return _RegionX.Entity
        End Get
        Set(ByVal value As Region)
            _RegionX.Entity = value
            ' The key goes to the field, not the property, so no event fires: a Region with
            ' Code_region 7 sets _Code_region to 7 silently. Nothing clears the reference but
            ' keeps the old key.
            If Not IsNothing(value) Then _Code_region = value.Code_region
        End Set
    End Property

    Private _TechnicienX As EntityRef(Of Technicien)

    <Association(Storage:="_TechnicienX", ThisKey:="Code_technicien")>
    Public Property TechnicienX() As Technicien
        Get
            Return _TechnicienX.Entity
        End Get
        Set(ByVal value As Technicien)
            _TechnicienX.Entity = value
            ' Same for the technician: Code_technicien is copied without an event, and Nothing
            ' leaves the key unchanged.
            If Not IsNothing(value) Then _Code_technicien = value.Code_technicien
        End Set
    End Property

End Class
