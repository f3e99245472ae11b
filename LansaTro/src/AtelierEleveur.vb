''' <summary>
''' Maps the ATELIER_ELEVEUR table.
''' </summary>
<Table(Name:="ATELIER_ELEVEUR")>
Public Class AtelierEleveur
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' This backing field is shared by the Code_atelier column and the AtelierX association, and
    ''' the association setter writes to it directly.
    ''' </summary>
    Private _Code_atelier As Integer

    ''' <summary>
    ''' Five columns carry IsPrimaryKey, so a row is identified by Code_atelier, Code_eleveur,
    ''' Code_race, Code_user and Code_region_user together.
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

    Private _Code_eleveur As Integer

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

    Private _Code_race As Integer

    <Column(Storage:="_Code_race", IsPrimaryKey:=True)>
    Public Property Code_race() As Integer
        Get
            Return _Code_race
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_race, value) Then
                _Code_race = value
                OnPropertyChanged("Code_race")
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

    Private _Statut As Nullable(Of Byte)

    <Column(Storage:="_Statut", CanBeNull:=True)>
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            ' Unlike the key setters, this one stores the value without comparing it and raises no
            ' PropertyChanged.
            _Statut = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the related Atelier, joined through ThisKey on Code_atelier.
    ''' </summary>
    Private _AtelierX As EntityRef(Of Atelier)

    <Association(Storage:="_AtelierX", ThisKey:="Code_atelier")>
    Public Property AtelierX() As Atelier
        Get
            Return _AtelierX.Entity
        End Get
        Set(ByVal value As Atelier)
            _AtelierX.Entity = value
            ' The setter writes _Code_atelier rather than the Code_atelier property, so the key
            ' follows the assigned Atelier without raising PropertyChanged. Assigning Nothing
            ' clears the reference but keeps the previous code.
            If Not IsNothing(value) Then _Code_atelier = value.Code_atelier
        End Set
    End Property

    Private _RaceX As EntityRef(Of Race)

    <Association(Storage:="_RaceX", ThisKey:="Code_race")>
    Public Property RaceX() As Race
        Get
            Return _RaceX.Entity
        End Get
        Set(ByVal value As Race)
            _RaceX.Entity = value
            ' This follows the same pattern as AtelierX: the Race's Code_race is written into the
            ' backing field with no notification, and Nothing leaves _Code_race unchanged. For
            ' example, assigning a Race whose Code_race is 4 makes Code_race read 4.
            If Not IsNothing(value) Then _Code_race = value.Code_race
        End Set
    End Property

End Class
