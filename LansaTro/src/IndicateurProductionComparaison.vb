''' <summary>
''' Maps the INDICATEUR_PRODUCTION_COMPARAISON table.
''' </summary>
<Table(Name:="INDICATEUR_PRODUCTION_COMPARAISON")>
Public Class IndicateurProductionComparaison
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised by the setters of the three codes and of X1, Y1, X2 and Y2, only when IsEquals
    ''' reports a change. Statut, the associations and EstActive never raise it.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Column Storage maps each column to its field, so LINQ to SQL loads rows straight into the
    ''' fields without running setters or raising PropertyChanged.
    ''' </summary>
    Private _Code_indicateur As Integer

    ''' <summary>
    ''' Code_indicateur, Code_production and Code_race form the composite primary key.
    ''' </summary>
    <Column(Storage:="_Code_indicateur", IsPrimaryKey:=True)>
    Public Property Code_indicateur() As Integer
        Get
            Return _Code_indicateur
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_indicateur, value) Then
                _Code_indicateur = value
                OnPropertyChanged("Code_indicateur")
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

    ''' <summary>
    ''' X1, Y1, X2 and Y2 are non-nullable Single columns, so a coordinate never set is saved as 0.
    ''' </summary>
    Private _X1 As Single

    <Column(Storage:="_X1")>
    Public Property X1() As Single
        Get
            Return _X1
        End Get
        Set(ByVal value As Single)
            If Not IsEquals(_X1, value) Then
                _X1 = value
                OnPropertyChanged("X1")
            End If
        End Set
    End Property

    Private _Y1 As Single

    <Column(Storage:="_Y1")>
    Public Property Y1() As Single
        Get
            Return _Y1
        End Get
        Set(ByVal value As Single)
            If Not IsEquals(_Y1, value) Then
                _Y1 = value
                OnPropertyChanged("Y1")
            End If
        End Set
    End Property

    Private _X2 As Single

    <Column(Storage:="_X2")>
    Public Property X2() As Single
        Get
            Return _X2
        End Get
        Set(ByVal value As Single)
            If Not IsEquals(_X2, value) Then
                _X2 = value
                OnPropertyChanged("X2")
            End If
        End Set
    End Property

    Private _Y2 As Single

    <Column(Storage:="_Y2")>
    Public Property Y2() As Single
        Get
            Return _Y2
        End Get
        Set(ByVal value As Single)
            If Not IsEquals(_Y2, value) Then
                _Y2 = value
                OnPropertyChanged("Y2")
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
            ' Statut is assigned without an equality check and raises no PropertyChanged.
            _Statut = value
        End Set
    End Property

    ''' <summary>
    ''' The EntityRef keeps the related Indicateur. With nothing attached, the getter returns
    ''' Nothing.
    ''' </summary>
    Private _IndicateurX As EntityRef(Of Indicateur)

    <Association(Storage:="_IndicateurX", ThisKey:="Code_indicateur")>
    Public Property IndicateurX() As Indicateur
        Get
            Return _IndicateurX.Entity
        End Get
        Set(ByVal value As Indicateur)
            _IndicateurX.Entity = value
            ' Writes the field rather than the Code_indicateur property, so attaching an entity
            ' updates the key without any PropertyChanged. A null value leaves the key unchanged.
            If Not IsNothing(value) Then _Code_indicateur = value.Code_indicateur
        End Set
    End Property

    Private _ProductionX As EntityRef(Of Production)

    <Association(Storage:="_ProductionX", ThisKey:="Code_production")>
    Public Property ProductionX() As Production
        Get
            Return _ProductionX.Entity
        End Get
        Set(ByVal value As Production)
            _ProductionX.Entity = value
            ' As with IndicateurX, the production code goes straight into the field, so anything
            ' bound to Code_production gets no notice of the change.
            If Not IsNothing(value) Then _Code_production = value.Code_production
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
    ''' EstActive has no Column attribute, so it is not saved and EstEgal ignores it.
    ''' </summary>
    Public Property EstActive As Boolean

    ''' <summary>
    ''' Copies each writable public property through its setter, so changed coordinate and key
    ''' values raise PropertyChanged, while associations copy silently. A null origin does nothing,
    ''' and a copy that throws is skipped.
    ''' </summary>
    Public Sub CopyFrom(ByRef origin As IndicateurProductionComparaison)
        If Not IsNothing(origin) Then
            For Each prp As Reflection.PropertyInfo In origin.GetType.GetProperties
                Try
                    If prp.CanWrite Then prp.SetValue(Me, prp.GetValue(origin, Nothing), Nothing)
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' True when every mapped column of obj holds the same value as this row.
    ''' </summary>
    Public Function EstEgal(ByRef obj As IndicateurProductionComparaison) As Boolean
        If IsNothing(obj) Then Return False
        For Each prp As Reflection.PropertyInfo In Me.GetType.GetProperties
            ' Only the Column properties are compared: the three keys, the four coordinates and
            ' Statut. Boxed values compare by value, and two null Statut values count as equal.
            If prp.IsDefined(GetType(ColumnAttribute), True) AndAlso Not Equals(prp.GetValue(obj, Nothing), prp.GetValue(Me, Nothing)) Then Return False
        Next
        ' Reached only when no mapped column differed.
        Return True
    End Function

End Class
