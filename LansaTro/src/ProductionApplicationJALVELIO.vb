''' <summary>
''' Maps the PRODUCTION_APPLICATION_JALVELIO table.
''' </summary>
<Table(Name:="PRODUCTION_APPLICATION_JALVELIO")>
Public Class ProductionApplicationJALVELIO
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised by the setters of both keys and of Evremex; assigning ProductionX changes
    ''' Code_production without raising it.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_application_jalvelio As Integer

    ''' <summary>
    ''' Together with Code_production, this is the composite key, so each row pairs one application
    ''' code with one production code.
    ''' </summary>
    <Column(Storage:="_Code_application_jalvelio", IsPrimaryKey:=True)>
    Public Property Code_application_jalvelio() As Integer
        Get
            Return _Code_application_jalvelio
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_application_jalvelio, value) Then
                _Code_application_jalvelio = value
                OnPropertyChanged("Code_application_jalvelio")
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

    ''' <summary>
    ''' Plain Boolean column; its setter fires PropertyChanged only when IsEquals reports a change.
    ''' </summary>
    Private _Evremex As Boolean

    <Column(Storage:="_Evremex")>
    Public Property Evremex() As Boolean
        Get
            Return _Evremex
        End Get
        Set(ByVal value As Boolean)
            If Not IsEquals(_Evremex, value) Then
                _Evremex = value
                OnPropertyChanged("Evremex")
            End If
        End Set
    End Property

    Private _ProductionX As EntityRef(Of Production)

    ''' <summary>
    ''' ThisKey uses this row's Code_production to find the linked Production by that Production's
    ''' key.
    ''' </summary>
    <Association(Storage:="_ProductionX", ThisKey:="Code_production")>
    Public Property ProductionX() As Production
        Get
            Return _ProductionX.Entity
        End Get
        Set(ByVal value As Production)
            _ProductionX.Entity = value
            ' The key is written to the field, which bypasses the setter and its notification;
            ' assigning Nothing keeps the old Code_production. Example: assigning a Production
            ' with Code_production 12 makes this row's key 12.
            If Not IsNothing(value) Then _Code_production = value.Code_production
        End Set
    End Property

End Class
