''' <summary>
''' Maps the TYPE_EPUISETTE table.
''' </summary>
<Table(Name:="TYPE_EPUISETTE")>
Public Class TypeEpuisette
    Inherits SelectableItem

    ''' <summary>
    ''' Code_atelier is the foreign key that AtelierX joins on. The two nullable Code_atelier_lie
    ''' columns are plain columns with no association.
    ''' </summary>
    Private _Code_atelier As Integer

    <Column(Storage:="_Code_atelier")>
    Public Property Code_atelier() As Integer
        Get
            Return _Code_atelier
        End Get
        Set(ByVal value As Integer)
            ' As in the other setters, the inherited OnPropertyChanged is called only when
            ' IsEquals reports a change.
            If Not IsEquals(_Code_atelier, value) Then
                _Code_atelier = value
                OnPropertyChanged("Code_atelier")
            End If
        End Set
    End Property

    Private _Code_atelier_lie_1 As Nullable(Of Integer)

    ''' <summary>
    ''' A Nothing value is read and written as NULL through CanBeNull.
    ''' </summary>
    <Column(Storage:="_Code_atelier_lie_1", CanBeNull:=True)>
    Public Property Code_atelier_lie_1() As Nullable(Of Integer)
        Get
            Return _Code_atelier_lie_1
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Code_atelier_lie_1, value) Then
                _Code_atelier_lie_1 = value
                OnPropertyChanged("Code_atelier_lie_1")
            End If
        End Set
    End Property

    Private _Code_atelier_lie_2 As Nullable(Of Integer)

    <Column(Storage:="_Code_atelier_lie_2", CanBeNull:=True)>
    Public Property Code_atelier_lie_2() As Nullable(Of Integer)
        Get
            Return _Code_atelier_lie_2
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Code_atelier_lie_2, value) Then
                _Code_atelier_lie_2 = value
                OnPropertyChanged("Code_atelier_lie_2")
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

    Private _AtelierX As EntityRef(Of Atelier)

    <Association(Storage:="_AtelierX", ThisKey:="Code_atelier")>
    Public Property AtelierX() As Atelier
        Get
            Return _AtelierX.Entity
        End Get
        Set(ByVal value As Atelier)
            ' Assigning an Atelier copies its Code_atelier into the backing field without raising
            ' PropertyChanged. Assigning Nothing clears the reference and keeps the old code.
            _AtelierX.Entity = value
            If Not IsNothing(value) Then _Code_atelier = value.Code_atelier
        End Set
    End Property

    Private _Nom As String

    <Column(Storage:="_Nom")>
    Public Property Nom() As String
        Get
            Return _Nom
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Nom, value) Then
                _Nom = value
                OnPropertyChanged("Nom")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Overrides SelectableItem's Code so that code working on a SelectableItem gets
    ''' Code_type_epuisette, the primary key.
    ''' </summary>
    Public Overrides ReadOnly Property Code As Integer
        Get
            Return Code_type_epuisette
        End Get
    End Property

    ''' <summary>
    ''' Cache for the translated name, where the empty string marks it as not yet looked up.
    ''' </summary>
    Private _NomTraduction As String = ""

    Public ReadOnly Property NomTraduction As String
        Get
            ' Looks the name up once, using Code_type_epuisette and the upper-cased runtime type
            ' name ("TYPEEPUISETTE" for this class), then reuses it. If the lookup returns an
            ' empty string, it is repeated on the next read. The cache is not reset when
            ' Code_type_epuisette changes later.
            If _NomTraduction = "" Then _NomTraduction = RenvoieNom(Code_type_epuisette, UCase(Me.GetType().Name))
            Return _NomTraduction
        End Get
    End Property

End Class
