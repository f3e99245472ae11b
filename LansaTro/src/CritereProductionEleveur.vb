''' <summary>
''' Maps CRITERE_PRODUCTION_ELEVEUR: a farmer's value of a production criterion for a level,
''' production, breed, ration type and phase, beside CRITERE_PRODUCTION_REFERENCE.
''' </summary>
<Table(Name:="CRITERE_PRODUCTION_ELEVEUR")>
Public Class CritereProductionEleveur

    ''' <summary>
    ''' Nine columns make up the key; the repository fills the user and region columns with
    ''' CODE_TECHNICIEN_BASE and CODE_REGION_BASE.
    ''' </summary>
    <Column(IsPrimaryKey:=True)>
    Public Property Code_critere As Integer
    <Column(IsPrimaryKey:=True)>
    Public Property Code_eleveur As Integer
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
    <Column(IsPrimaryKey:=True)>
    Public Property Code_region_user As Integer
    <Column(IsPrimaryKey:=True)>
    Public Property Code_user As Integer
    <Column(CanBeNull:=True)>
    Public Property Statut As Nullable(Of Byte)
    <Column(CanBeNull:=True)>
    Public Property Valeur As Nullable(Of Single)

    Private _CritereX As EntityRef(Of Critere)

    <Association(Storage:="_CritereX", ThisKey:="Code_critere")>
    Public Property CritereX() As Critere
        Get
            Return _CritereX.Entity
        End Get
        Set(ByVal value As Critere)
            _CritereX.Entity = value
            ' Assigning a Critere also copies its code into the key; assigning Nothing keeps the
            ' existing Code_critere.
            If Not IsNothing(value) Then Code_critere = value.Code_critere
        End Set
    End Property

    Friend Function GetCritereCommun() As CritereCommunEleveur
        ' CritereX must be loaded, or this line throws a NullReferenceException. The row's level,
        ' breed, ration type, phase and value are layered on the criterion's common item; farmer,
        ' user, region and Statut are not carried over.
        Dim item As CritereCommunEleveur = CritereX.GetCritereCommun()
        item.Code_niveau = Code_niveau
        item.Code_race = Code_race
        item.Code_type_ration = Code_type_ration
        item.Code_phase = Code_phase
        item.Valeur = Valeur
        Return item
    End Function

End Class
