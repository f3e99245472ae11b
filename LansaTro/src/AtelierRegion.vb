''' <summary>
''' Maps the ATELIER_REGION table.
''' </summary>
<Table(Name:="ATELIER_REGION")>
Public Class AtelierRegion
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_atelier As Integer

    ''' <summary>
    ''' Code_atelier and Code_region together form the primary key, so one object stands for one
    ''' atelier in one region.
    ''' </summary>
    <Column(Storage:="_Code_atelier", IsPrimaryKey:=True)>
    Public Property Code_atelier() As Integer
        Get
            Return _Code_atelier
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_atelier, value) Then
                _Code_atelier = value
                OnPropertyChanged("Code_atelier")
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

    ''' <summary>
    ''' This is a nullable flag mapped to a column that can be NULL, so Nothing is a third state
    ''' distinct from True and False.
    ''' </summary>
    Private _Inactif As Nullable(Of Boolean)

    <Column(Storage:="_Inactif", CanBeNull:=True)>
    Public Property Inactif() As Nullable(Of Boolean)
        Get
            Return _Inactif
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            ' Unlike Statut, this flag notifies on change, but only when IsEquals reports that the
            ' nullable value differs.
            If Not IsEquals(_Inactif, value) Then
                _Inactif = value
                OnPropertyChanged("Inactif")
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
            ' The value is stored with no comparison and no PropertyChanged.
            _Statut = value
        End Set
    End Property

    Private _AtelierX As EntityRef(Of Atelier)

    <Association(Storage:="_AtelierX", ThisKey:="Code_atelier")>
    Public Property AtelierX() As Atelier
        Get
            Return _AtelierX.Entity
        End Get
        Set(ByVal value As Atelier)
            _AtelierX.Entity = value
            ' The setter writes _Code_atelier directly, so the key tracks the assigned Atelier
            ' silently. Assigning Nothing drops the reference but keeps the old code.
            If Not IsNothing(value) Then _Code_atelier = value.Code_atelier
        End Set
    End Property

End Class
