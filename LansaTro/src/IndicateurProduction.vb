''' <summary>
''' Maps INDICATEUR_PRODUCTION: the limits of an indicator for a production, breed and phase (race 0
''' and phase 0 rows hold the production's defaults) and its X, Y place on the ration screen. The
''' limits are text, a number or an equation (GestionEquations).
''' </summary>
<Table(Name:="INDICATEUR_PRODUCTION")>
Public Class IndicateurProduction

    ''' <summary>
    ''' The four key columns together identify a row. These auto properties have no Storage, so LINQ
    ''' to SQL reads and writes through the properties, and this class raises no change
    ''' notification.
    ''' </summary>
    <Column(IsPrimaryKey:=True)>
    Public Property Code_indicateur As Integer
    <Column(IsPrimaryKey:=True)>
    Public Property Code_production As Integer
    <Column(IsPrimaryKey:=True)>
    Public Property Code_race As Integer
    <Column(IsPrimaryKey:=True)>
    Public Property Code_phase As Integer
    <Column(CanBeNull:=True)>
    Public Property Min As String
    <Column(CanBeNull:=True)>
    Public Property Min2 As String
    <Column(CanBeNull:=True)>
    Public Property Min3 As String
    <Column(CanBeNull:=True)>
    Public Property Max As String
    <Column(CanBeNull:=True)>
    Public Property Max2 As String
    <Column(CanBeNull:=True)>
    Public Property Max3 As String
    ''' <summary>
    ''' X and Y are nullable, so a row can carry limits without a screen position.
    ''' </summary>
    <Column(CanBeNull:=True)>
    Public Property X As Nullable(Of Single)
    <Column(CanBeNull:=True)>
    Public Property Y As Nullable(Of Single)
    <Column(CanBeNull:=True)>
    Public Property Statut As Nullable(Of Byte)

    ''' <summary>
    ''' The EntityRef holds the related Indicateur. With no entity attached, the getter returns
    ''' Nothing.
    ''' </summary>
    Private _IndicateurX As EntityRef(Of Indicateur)

    <Association(Storage:="_IndicateurX", ThisKey:="Code_indicateur")>
    Public Property IndicateurX() As Indicateur
        Get
            Return _IndicateurX.Entity
        End Get
        Set(ByVal value As Indicateur)
            ' Setting an entity also copies its code into the key, while setting Nothing clears
            ' the reference but leaves the code as it was. ProductionX, RaceX and PhaseX behave
            ' the same way.
            _IndicateurX.Entity = value
            If Not IsNothing(value) Then Code_indicateur = value.Code_indicateur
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
            If Not IsNothing(value) Then Code_production = value.Code_production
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
            If Not IsNothing(value) Then Code_race = value.Code_race
        End Set
    End Property

    Private _PhaseX As EntityRef(Of Phase)

    <Association(Storage:="_PhaseX", ThisKey:="Code_phase")>
    Public Property PhaseX() As Phase
        Get
            Return _PhaseX.Entity
        End Get
        Set(ByVal value As Phase)
            _PhaseX.Entity = value
            If Not IsNothing(value) Then Code_phase = value.Code_phase
        End Set
    End Property

    ''' <summary>True for the rows the indicator screen keeps (saved) for this indicator.</summary>
    Public Property EstActive As Boolean

    ''' <summary>
    ''' EstActive and Etat have no Column attribute, so they are not saved and EstEgal ignores them.
    ''' </summary>
    Public Property Etat As New Etat

    ''' <summary>
    ''' Copies every writable public property, including the association properties, so an origin
    ''' entity passes through its setter and rewrites the matching code. A copy that throws is
    ''' skipped, and a null origin changes nothing.
    ''' </summary>
    Public Sub CopyFrom(ByRef origin As IndicateurProduction)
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
    Public Function EstEgal(ByRef obj As IndicateurProduction) As Boolean
        If IsNothing(obj) Then Return False
        For Each prp As Reflection.PropertyInfo In Me.GetType.GetProperties
            ' Associations carry Association rather than Column, so only the key, limit, position
            ' and Statut columns are compared.
            If prp.IsDefined(GetType(ColumnAttribute), True) AndAlso Not Equals(prp.GetValue(obj, Nothing), prp.GetValue(Me, Nothing)) Then Return False
        Next
        Return True
    End Function

End Class
