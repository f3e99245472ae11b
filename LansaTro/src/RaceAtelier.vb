''' <summary>
''' Maps the RACE_ATELIER table.
''' </summary>
<Table(Name:="RACE_ATELIER")>
Public Class RaceAtelier
    Inherits SelectableItem

    ''' <summary>
    ''' Code_atelier and Code_race together form the key, so there is one row per race and atelier
    ''' pairing.
    ''' </summary>
    Private _Code_atelier As Integer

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

    Private _AtelierX As EntityRef(Of Atelier)

    <Association(Storage:="_AtelierX", ThisKey:="Code_atelier")>
    Public Property AtelierX() As Atelier
        Get
            Return _AtelierX.Entity
        End Get
        Set(ByVal value As Atelier)
            ' The setter copies the atelier's code into the backing field without a change notice.
            ' Nothing leaves the code unchanged. RaceX below works the same way for Code_race.
            _AtelierX.Entity = value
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
            If Not IsNothing(value) Then _Code_race = value.Code_race
        End Set
    End Property

    ''' <summary>
    ''' The setter assigns with no equality check and raises no PropertyChanged.
    ''' </summary>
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

    ''' <summary>
    ''' Code returns Code_race. For example, rows pairing race 3 with ateliers 1 and 2 both report
    ''' Code 3.
    ''' </summary>
    Public Overrides ReadOnly Property Code As Integer
        Get
            Return Code_race
        End Get
    End Property

End Class
