''' <summary>
''' Maps the SYSTEME_ELEVAGE_ELEVEUR table.
''' </summary>
<Table(Name:="SYSTEME_ELEVAGE_ELEVEUR")>
Public Class SystemeElevageEleveur
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised from OnPropertyChanged only. Statut's setter never calls it.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_eleveur As Integer

    ''' <summary>
    ''' Code_eleveur, Code_region_user, Code_systeme_elevage and Code_user together form the key, so
    ''' each combination of the four is one row.
    ''' </summary>
    <Column(Storage:="_Code_eleveur", IsPrimaryKey:=True)>
    Public Property Code_eleveur() As Integer
        Get
            Return _Code_eleveur
        End Get
        Set(ByVal value As Integer)
            ' An assignment of the current value is ignored, so PropertyChanged fires only for an
            ' actual change.
            If Not IsEquals(_Code_eleveur, value) Then
                _Code_eleveur = value
                OnPropertyChanged("Code_eleveur")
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
            ' Same pattern as Code_eleveur: the value is written and the event raised only when it
            ' differs.
            If Not IsEquals(_Code_region_user, value) Then
                _Code_region_user = value
                OnPropertyChanged("Code_region_user")
            End If
        End Set
    End Property

    Private _Code_systeme_elevage As Integer

    <Column(Storage:="_Code_systeme_elevage", IsPrimaryKey:=True)>
    Public Property Code_systeme_elevage() As Integer
        Get
            Return _Code_systeme_elevage
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_systeme_elevage, value) Then
                _Code_systeme_elevage = value
                OnPropertyChanged("Code_systeme_elevage")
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

    Private _Statut As Nullable(Of Byte)

    <Column(Storage:="_Statut", CanBeNull:=True)>
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            ' Stored without comparison or PropertyChanged, unlike the four key columns. Nothing
            ' may stand for an empty status.
            _Statut = value
        End Set
    End Property

End Class
