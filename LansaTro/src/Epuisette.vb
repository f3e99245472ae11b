''' <summary>
''' Maps the EPUISETTE table.
''' </summary>
<Table(Name:="EPUISETTE")>
Public Class Epuisette
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised by OnPropertyChanged from the column setters below. The association setters and
    ''' Statut write their fields without raising it.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        ' Listeners receive the property name as a plain string, so it must match the property
        ' exactly for bindings to refresh.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_epuisette As Integer

    ''' <summary>
    ''' Code_epuisette, Code_user and Code_region_user together form the primary key. The
    ''' associations below reuse the last two of them.
    ''' </summary>
    <Column(Storage:="_Code_epuisette", IsPrimaryKey:=True)>
    Public Property Code_epuisette() As Integer
        Get
            Return _Code_epuisette
        End Get
        Set(ByVal value As Integer)
            ' The setter compares through IsEquals and raises PropertyChanged only on a real
            ' change, so assigning the same value notifies nobody. Every column setter below
            ' follows this pattern except Statut.
            If Not IsEquals(_Code_epuisette, value) Then
                _Code_epuisette = value
                OnPropertyChanged("Code_epuisette")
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

    Private _Code_eleveur As Integer

    <Column(Storage:="_Code_eleveur")>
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

    ''' <summary>
    ''' Nullable, so a reading can be stored with no calculation attached.
    ''' </summary>
    Private _Code_calcul As Nullable(Of Integer)

    <Column(Storage:="_Code_calcul", CanBeNull:=True)>
    Public Property Code_calcul() As Nullable(Of Integer)
        Get
            Return _Code_calcul
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Code_calcul, value) Then
                _Code_calcul = value
                OnPropertyChanged("Code_calcul")
            End If
        End Set
    End Property

    Private _Code_race As Nullable(Of Integer)

    <Column(Storage:="_Code_race", CanBeNull:=True)>
    Public Property Code_race() As Nullable(Of Integer)
        Get
            Return _Code_race
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Code_race, value) Then
                _Code_race = value
                OnPropertyChanged("Code_race")
            End If
        End Set
    End Property

    Private _Code_type_epuisette As Integer

    <Column(Storage:="_Code_type_epuisette")>
    Public Property Code_type_epuisette() As Integer
        Get
            Return _Code_type_epuisette
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_type_epuisette, value) Then
                _Code_type_epuisette = value
                OnPropertyChanged("Code_type_epuisette")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Date_releve is the only value Valider requires; Date_saisie may stay empty.
    ''' </summary>
    Private _Date_releve As Nullable(Of Date)

    <Column(Storage:="_Date_releve", CanBeNull:=True)>
    Public Property Date_releve() As Nullable(Of Date)
        Get
            Return _Date_releve
        End Get
        Set(ByVal value As Nullable(Of Date))
            If Not IsEquals(_Date_releve, value) Then
                _Date_releve = value
                OnPropertyChanged("Date_releve")
            End If
        End Set
    End Property

    Private _Date_saisie As Nullable(Of Date)

    <Column(Storage:="_Date_saisie", CanBeNull:=True)>
    Public Property Date_saisie() As Nullable(Of Date)
        Get
            Return _Date_saisie
        End Get
        Set(ByVal value As Nullable(Of Date))
            If Not IsEquals(_Date_saisie, value) Then
                _Date_saisie = value
                OnPropertyChanged("Date_saisie")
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
            ' Unlike the other columns, Statut is stored without a comparison or a PropertyChanged
            ' notification, so a binding on it is not refreshed when the view model sets 1 or 2.
            _Statut = value
        End Set
    End Property

    ''' <summary>
    ''' LINQ to SQL loads into this EntityRef the Calcul matching the three-part key Code_calcul,
    ''' Code_user, Code_region_user.
    ''' </summary>
    Private _CalculX As EntityRef(Of Calcul)

    <Association(Storage:="_CalculX", ThisKey:="Code_calcul, Code_user, Code_region_user")>
    Public Property CalculX() As Calcul
        Get
            Return _CalculX.Entity
        End Get
        Set(ByVal value As Calcul)
            ' Assigning a Calcul copies its key into the backing fields directly, without
            ' PropertyChanged. Assigning Nothing clears the reference but leaves the old key
            ' values in place.
            _CalculX.Entity = value
            If Not IsNothing(value) Then
                _Code_calcul = value.Code_calcul
                _Code_user = value.Code_user
                _Code_region_user = value.Code_region_user
            End If
        End Set
    End Property

    Private _EleveurX As EntityRef(Of Eleveur)

    <Association(Storage:="_EleveurX", ThisKey:="Code_eleveur, Code_user, Code_region_user")>
    Public Property EleveurX() As Eleveur
        Get
            Return _EleveurX.Entity
        End Get
        Set(ByVal value As Eleveur)
            _EleveurX.Entity = value
            ' Code_user and Code_region_user are shared with CalculX, so whichever of the two
            ' entities is assigned last decides them.
            If Not IsNothing(value) Then
                _Code_eleveur = value.Code_eleveur
                _Code_user = value.Code_user
                _Code_region_user = value.Code_region_user
            End If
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
            ' As with the other associations, assigning Nothing leaves Code_race as it was.
            If Not IsNothing(value) Then _Code_race = value.Code_race
        End Set
    End Property

    Private _TypeEpuisettes As EntityRef(Of TypeEpuisette)

    <Association(Storage:="_TypeEpuisettes", ThisKey:="Code_type_epuisette")>
    Public Property TypeEpuisettes() As TypeEpuisette
        Get
            Return _TypeEpuisettes.Entity
        End Get
        Set(ByVal value As TypeEpuisette)
            _TypeEpuisettes.Entity = value
            If Not IsNothing(value) Then _Code_type_epuisette = value.Code_type_epuisette
        End Set
    End Property

    ''' <summary>
    ''' These lists are not mapped columns; the view model saves them to their own tables, keyed on
    ''' Code_epuisette.
    ''' </summary>
    Public Property ListeAlimentsEpuisette As List(Of AlimentEpuisette)

    Public Property ListeParametres As List(Of ParametreEpuisette)

    Public Property ListeTableauEpuisette As List(Of DonneeAnimalEpuisette)

    ''' <summary>
    ''' Copies every writable public property of origin onto this instance by reflection, including
    ''' the lists and the association properties, so the list references end up shared with origin.
    ''' Each property is set in its own Try, so one that throws is skipped and the rest are still
    ''' copied. A null origin leaves this instance unchanged.
    ''' </summary>
    Public Sub CopyFrom(ByRef origin As Epuisette)
        If Not IsNothing(origin) Then
            For Each prp As Reflection.PropertyInfo In origin.GetType.GetProperties
                Try
                    ' Column setters reached here raise PropertyChanged for each value that
                    ' differs.
                    If prp.CanWrite Then prp.SetValue(Me, prp.GetValue(origin, Nothing), Nothing)
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

    Public Sub SetCodeEpuisette()
        ' Going through the property rather than the field raises PropertyChanged when the code
        ' changes.
        Code_epuisette = NewCode("EPUISETTE")
    End Sub

    ''' <summary>
    ''' A reading needs its date, whether it is being added or edited.
    ''' </summary>
    Public Function Valider(ByVal etat As EnumsApplication.EtatEcran) As Boolean
        ' The message is translated through Traduire and shown modally before False is returned.
        If Not Date_releve.HasValue Then
            MsgBox(Traduire("Vous devez renseigner la date !"))
            Return False
        End If
        Return True
    End Function

End Class
