''' <summary>
''' Maps the EVREMEX_CDC_REGIONAL_PRODUCTION table.
''' </summary>
<Table(Name:="EVREMEX_CDC_REGIONAL_PRODUCTION")>
Public Class EvremexCDCRegionalProduction
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Listeners receive the name given here as it stands, so it must match the property it reports
    ''' on.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' The regional specification code, Code_production and Code_region are all marked
    ''' IsPrimaryKey, so only the three together identify one row and none is unique on its own.
    ''' </summary>
    Private _Code_evremex_CDC_regional As Integer

    <Column(Storage:="_Code_evremex_CDC_regional", IsPrimaryKey:=True)>
    Public Property Code_evremex_CDC_regional() As Integer
        Get
            Return _Code_evremex_CDC_regional
        End Get
        Set(ByVal value As Integer)
            ' The change is recorded and announced only when IsEquals finds the value different;
            ' Code_production and Code_region use the same guarded pattern.
            If Not IsEquals(_Code_evremex_CDC_regional, value) Then
                _Code_evremex_CDC_regional = value
                OnPropertyChanged("Code_evremex_CDC_regional")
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

    Private _Statut As Nullable(Of Byte)

    <Column(Storage:="_Statut", CanBeNull:=True)>
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            ' Unlike the key columns, Statut is assigned unconditionally and raises no
            ' PropertyChanged, so a listener bound to it is not told of changes.
            _Statut = value
        End Set
    End Property

End Class
