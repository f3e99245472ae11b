''' <summary>
''' Maps the EFFET_ENVIRONNEMENT_ELEVEUR table.
''' </summary>
<Table(Name:="EFFET_ENVIRONNEMENT_ELEVEUR")>
Public Class EffetEnvironnementEleveur
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised by the column setters below only when a value actually changes, so a bound view
    ''' refreshes just for real edits.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Code_eleveur, Code_production, Code_region_user and Code_user together form the composite
    ''' primary key, so one row holds the environment of one breeder's production for one user and
    ''' region. The repository's single-row lookup filters on these same four values.
    ''' </summary>
    Private _Code_eleveur As Integer

    <Column(Storage:="_Code_eleveur", IsPrimaryKey:=True)>
    Public Property Code_eleveur() As Integer
        Get
            Return _Code_eleveur
        End Get
        Set(ByVal value As Integer)
            ' IsEquals is the shared helper, called unqualified because this class declares no
            ' member of that name. Assigning a value equal to the current one changes nothing and
            ' raises no event.
            If Not IsEquals(_Code_eleveur, value) Then
                _Code_eleveur = value
                OnPropertyChanged("Code_eleveur")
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

    ''' <summary>
    ''' Batiment, Eau and Paille are plain integer columns. They are stored and compared as given,
    ''' and this class checks no range on them.
    ''' </summary>
    Private _Batiment As Integer

    <Column(Storage:="_Batiment")>
    Public Property Batiment() As Integer
        Get
            Return _Batiment
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Batiment, value) Then
                _Batiment = value
                OnPropertyChanged("Batiment")
            End If
        End Set
    End Property

    Private _Eau As Integer

    <Column(Storage:="_Eau")>
    Public Property Eau() As Integer
        Get
            Return _Eau
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Eau, value) Then
                _Eau = value
                OnPropertyChanged("Eau")
            End If
        End Set
    End Property

    Private _Paille As Integer

    <Column(Storage:="_Paille")>
    Public Property Paille() As Integer
        Get
            Return _Paille
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Paille, value) Then
                _Paille = value
                OnPropertyChanged("Paille")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Statut is the only nullable column of this table.
    ''' </summary>
    Private _Statut As Nullable(Of Byte)

    <Column(Storage:="_Statut", CanBeNull:=True)>
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            ' Unlike the other columns, assigning Statut neither compares with the old value nor
            ' raises PropertyChanged, so a bound view is not told of the change.
            _Statut = value
        End Set
    End Property

End Class
