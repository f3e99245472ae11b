''' <summary>
''' Maps the PARAMETRE_TYPE_EPUISETTE table.
''' </summary>
<Table(Name:="PARAMETRE_TYPE_EPUISETTE")>
Public Class ParametreTypeEpuisette
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_parametre As Integer

    ''' <summary>
    ''' Code_parametre and Code_type_epuisette together form the primary key. The same
    ''' Code_parametre can be linked to several Code_type_epuisette values, one row each.
    ''' </summary>
    <Column(Storage:="_Code_parametre", IsPrimaryKey:=True)>
    Public Property Code_parametre() As Integer
        Get
            Return _Code_parametre
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_parametre, value) Then
                _Code_parametre = value
                OnPropertyChanged("Code_parametre")
            End If
        End Set
    End Property

    Private _Code_type_epuisette As Integer

    <Column(Storage:="_Code_type_epuisette", IsPrimaryKey:=True)>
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

    Private _Ordre_saisie As Integer

    <Column(Storage:="_Ordre_saisie")>
    Public Property Ordre_saisie() As Integer
        Get
            Return _Ordre_saisie
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Ordre_saisie, value) Then
                _Ordre_saisie = value
                OnPropertyChanged("Ordre_saisie")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds the Parametre row related through Code_parametre. Read and write it only through
    ''' ParametreX, which keeps the key in step.
    ''' </summary>
    Private _ParametreX As EntityRef(Of Parametre)

    ''' <summary>
    ''' Only ThisKey is given, so on the Parametre side LINQ to SQL matches against that entity's
    ''' primary key.
    ''' </summary>
    <Association(Storage:="_ParametreX", ThisKey:="Code_parametre")>
    Public Property ParametreX() As Parametre
        Get
            Return _ParametreX.Entity
        End Get
        Set(ByVal value As Parametre)
            ' The key is written to _Code_parametre directly, bypassing the Code_parametre setter,
            ' so no PropertyChanged is raised for it. For example, assigning a Parametre whose
            ' Code_parametre is 7 makes Code_parametre read 7 with no event. Assigning Nothing
            ' clears the entity but leaves the old code in place.
            _ParametreX.Entity = value
            If Not IsNothing(value) Then _Code_parametre = value.Code_parametre
        End Set
    End Property

    Private _Statut As Nullable(Of Byte)

    ''' <summary>
    ''' As with ParametreListe.Statut, the setter neither compares nor raises PropertyChanged.
    ''' </summary>
    <Column(Storage:="_Statut", CanBeNull:=True)>
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            _Statut = value
        End Set
    End Property

    Private _Min As Nullable(Of Single)

    ''' <summary>
    ''' Nothing means the column holds no value. This class does not compare Min with Max, so any
    ''' pair of values is stored as given.
    ''' </summary>
    <Column(Storage:="_Min", CanBeNull:=True)>
    Public Property Min() As Nullable(Of Single)
        Get
            Return _Min
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(_Min, value) Then
                _Min = value
                OnPropertyChanged("Min")
            End If
        End Set
    End Property

    Private _Max As Nullable(Of Single)

    <Column(Storage:="_Max", CanBeNull:=True)>
    Public Property Max() As Nullable(Of Single)
        Get
            Return _Max
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(_Max, value) Then
                _Max = value
                OnPropertyChanged("Max")
            End If
        End Set
    End Property

    Private _PosX As Integer

    <Column(Storage:="_PosX")>
    Public Property PosX() As Integer
        Get
            Return _PosX
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_PosX, value) Then
                _PosX = value
                OnPropertyChanged("PosX")
            End If
        End Set
    End Property

    Private _PosY As Integer

    <Column(Storage:="_PosY")>
    Public Property PosY() As Integer
        Get
            Return _PosY
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_PosY, value) Then
                _PosY = value
                OnPropertyChanged("PosY")
            End If
        End Set
    End Property

End Class
