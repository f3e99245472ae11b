''' <summary>
''' Maps the PRESENTATION_REGION table.
''' </summary>
<Table(Name:="PRESENTATION_REGION")>
Public Class PresentationRegion
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised only by the setters of Code_presentation, Code_region and Inactif; PresentationX and
    ''' Statut change values without raising it.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_presentation As Integer

    ''' <summary>
    ''' Together with Code_region, this forms the composite key, giving one row for each
    ''' presentation and region pair.
    ''' </summary>
    <Column(Storage:="_Code_presentation", IsPrimaryKey:=True)>
    Public Property Code_presentation() As Integer
        Get
            Return _Code_presentation
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_presentation, value) Then
                _Code_presentation = value
                OnPropertyChanged("Code_presentation")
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

    Private _Inactif As Boolean

    <Column(Storage:="_Inactif")>
    Public Property Inactif() As Boolean
        Get
            Return _Inactif
        End Get
        Set(ByVal value As Boolean)
            If Not IsEquals(_Inactif, value) Then
                _Inactif = value
                OnPropertyChanged("Inactif")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds the link to the Presentation whose key equals this row's Code_presentation.
    ''' </summary>
    Private _PresentationX As EntityRef(Of Presentation)

    <Association(Storage:="_PresentationX", ThisKey:="Code_presentation")>
    Public Property PresentationX() As Presentation
        Get
            Return _PresentationX.Entity
        End Get
        Set(ByVal value As Presentation)
            _PresentationX.Entity = value
            ' Copies the key into the field directly, so no PropertyChanged fires for
            ' Code_presentation; assigning Nothing leaves the previous key in place. Example:
            ' assigning a Presentation with Code_presentation 3 makes this row's key 3.
            If Not IsNothing(value) Then _Code_presentation = value.Code_presentation
        End Set
    End Property

    Private _Statut As Nullable(Of Byte)

    <Column(Storage:="_Statut", CanBeNull:=True)>
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            ' Assigned with no comparison and no notification, so bound views are not told when
            ' Statut changes; Nothing maps to a NULL column.
            _Statut = value
        End Set
    End Property

End Class
