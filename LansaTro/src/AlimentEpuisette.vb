''' <summary>
''' Maps the ALIMENT_EPUISETTE table.
''' </summary>
<Table(Name:="ALIMENT_EPUISETTE")>
Public Class AlimentEpuisette
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised only through OnPropertyChanged, which the key and display-order setters call after a
    ''' real change, so bound views learn of edits made through those properties.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' This is the backing field named by Storage below. LINQ to SQL writes it directly when
    ''' loading rows, so values that come from the database raise no PropertyChanged.
    ''' </summary>
    Private _Code_epuisette As Integer

    <Column(Storage:="_Code_epuisette", IsPrimaryKey:=True)>
    Public Property Code_epuisette() As Integer
        Get
            Return _Code_epuisette
        End Get
        Set(ByVal value As Integer)
            ' The new value is assigned and announced only when IsEquals reports it differs, so
            ' assigning the same value again stays silent.
            If Not IsEquals(_Code_epuisette, value) Then
                _Code_epuisette = value
                OnPropertyChanged("Code_epuisette")
            End If
        End Set
    End Property

    Private _Code_region_user As Integer

    ''' <summary>
    ''' Four columns carry IsPrimaryKey, so a row is identified by Code_epuisette, Code_region_user,
    ''' Code_user and Nom_aliment together, and changing any one of them makes the object stand for
    ''' a different row.
    ''' </summary>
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

    Private _Nom_aliment As String

    <Column(Storage:="_Nom_aliment", IsPrimaryKey:=True)>
    Public Property Nom_aliment() As String
        Get
            Return _Nom_aliment
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Nom_aliment, value) Then
                _Nom_aliment = value
                OnPropertyChanged("Nom_aliment")
            End If
        End Set
    End Property

    Private _Ordre_affichage As Integer

    ''' <summary>
    ''' This is the only column besides Statut that is not part of the key, and it still notifies on
    ''' change like the key columns.
    ''' </summary>
    <Column(Storage:="_Ordre_affichage")>
    Public Property Ordre_affichage() As Integer
        Get
            Return _Ordre_affichage
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Ordre_affichage, value) Then
                _Ordre_affichage = value
                OnPropertyChanged("Ordre_affichage")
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
            ' Unlike the other setters, this one stores the value without comparing it and raises
            ' no PropertyChanged. With CanBeNull, Nothing here maps to a NULL column value.
            _Statut = value
        End Set
    End Property

End Class
