''' <summary>
''' Maps CRITERE_PRODUCTION_REFERENCE: the reference value of a production criterion for a level,
''' production, breed, ration type and phase (0 where the value holds for all).
''' </summary>
<Table(Name:="CRITERE_PRODUCTION_REFERENCE")>
Public Class CritereProductionReference

    <Column(IsPrimaryKey:=True)>
    Public Property Code_critere As Integer
    <Column(IsPrimaryKey:=True)>
    Public Property Code_niveau As Integer
    <Column(IsPrimaryKey:=True)>
    Public Property Code_production As Integer
    <Column(IsPrimaryKey:=True)>
    Public Property Code_race As Integer
    <Column(IsPrimaryKey:=True)>
    Public Property Code_type_ration As Integer
    <Column(IsPrimaryKey:=True)>
    Public Property Code_phase As Integer
    <Column(CanBeNull:=True)>
    Public Property Valeur_ref As Nullable(Of Single)
    <Column(CanBeNull:=True)>
    Public Property Valeur_min As Nullable(Of Single)
    <Column(CanBeNull:=True)>
    Public Property Valeur_max As Nullable(Of Single)
    <Column(CanBeNull:=True)>
    Public Property Statut As Nullable(Of Byte)

    ''' <summary>Criterion 19 (ration type) is edited through a combo, the others as plain values.</summary>
    Public Property EstTypeRation As Boolean
    Public Property PasTypeRation As Boolean
    Public Property IndexTypeRation As Integer

    Private _CritereX As EntityRef(Of Critere)

    <Association(Storage:="_CritereX", ThisKey:="Code_critere")>
    Public Property CritereX() As Critere
        Get
            Return _CritereX.Entity
        End Get
        Set(ByVal value As Critere)
            _CritereX.Entity = value
            If Not IsNothing(value) Then Code_critere = value.Code_critere
        End Set
    End Property

    Public Sub CopyFrom(ByRef origin As CritereProductionReference)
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
    Public Function EstEgal(ByRef obj As CritereProductionReference) As Boolean
        If IsNothing(obj) Then Return False
        For Each prp As Reflection.PropertyInfo In Me.GetType.GetProperties
            If prp.IsDefined(GetType(ColumnAttribute), True) AndAlso Not Equals(prp.GetValue(obj, Nothing), prp.GetValue(Me, Nothing)) Then Return False
        Next
        Return True
    End Function

    Friend Function GetCritereCommun() As CritereCommunEleveur
        Dim item As CritereCommunEleveur = CritereX.GetCritereCommun()
        item.Code_niveau = Code_niveau
        item.Code_race = Code_race
        item.Valeur_ref = Valeur_ref
        item.Valeur_min = Valeur_min
        item.Valeur_max = Valeur_max
        Return item
    End Function

End Class
