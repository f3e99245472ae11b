''' <summary>
''' Turns a list of coded breeding criteria into typed, read-only values. A caller first assigns
''' source and then calls InitCriteresElevage. That method looks up each criterion by its numeric
''' code and stores its Valeur in a private field. The properties only return those fields, so they
''' read 0 or False until that call is made. A code absent from source yields 0, while two entries
''' sharing a code make SingleOrDefault throw.
''' </summary>
Public Class CriteresElevage
    ''' <summary>
    ''' Must be set before InitCriteresElevage; left at Nothing, the LINQ queries throw
    ''' ArgumentNullException.
    ''' </summary>
    Friend Property source As List(Of CalculCritereElevage) = Nothing
    Friend Property niveau As Single = 0
    Public Sub InitCriteresElevage()
        _effetTroupeau = (From crit In source Where crit.Code_critere_elevage = 1 Select crit.Valeur).SingleOrDefault
        _effetGpH = (From crit In source Where crit.Code_critere_elevage = 3 Select crit.Valeur).SingleOrDefault
        _parcours = (From crit In source Where crit.Code_critere_elevage = 7 Select crit.Valeur).SingleOrDefault
        _temperature = (From crit In source Where crit.Code_critere_elevage = 2 Select crit.Valeur).SingleOrDefault
        _effetEnvironnement = (From crit In source Where crit.Code_critere_elevage = 4 Select crit.Valeur).SingleOrDefault
        _potentielGenetique = (From crit In source Where crit.Code_critere_elevage = 5 Select crit.Valeur).SingleOrDefault
        _effetAdaptation = (From crit In source Where crit.Code_critere_elevage = 6 Select crit.Valeur).SingleOrDefault
        _humidite = (From crit In source Where crit.Code_critere_elevage = 9 Select crit.Valeur).SingleOrDefault
        _thi = (From crit In source Where crit.Code_critere_elevage = 10 Select crit.Valeur).SingleOrDefault
        _paturage = (From crit In source Where crit.Code_critere_elevage = 13 Select crit.Valeur).SingleOrDefault <> 0
        _flushing = (From crit In source Where crit.Code_critere_elevage = 14 Select crit.Valeur).SingleOrDefault <> 0
        ' The test is on whether a code 8 entry exists, not on its value. A code 8 entry holding 0
        ' still wins, and code 12 is read only when no code 8 entry exists at all.
        If Not (From crit In source Where crit.Code_critere_elevage = 8 Select crit.Valeur).Any Then
            _nec = (From crit In source Where crit.Code_critere_elevage = 12 Select crit.Valeur).SingleOrDefault
        Else
            _nec = (From crit In source Where crit.Code_critere_elevage = 8 Select crit.Valeur).SingleOrDefault
        End If
        _facteurPerformance = (From crit In source Where crit.Code_critere_elevage = 11 Select crit.Valeur).SingleOrDefault
        ' This runs after code 11 is read so the fallback can use it. For example, with the flag
        ' set, code 1 absent (giving 0) and code 11 at 1.2, EffetTroupeau becomes 1.2 and
        ' FacteurPerformance stays 1.2. Because And does not short-circuit, all three conditions
        ' are evaluated.
        If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic And (_effetTroupeau = 0 And _facteurPerformance <> 0) Then
            _effetTroupeau = _facteurPerformance
        End If
    End Sub

    Private _facteurPerformance As Single
    Public ReadOnly Property FacteurPerformance As Single
        Get
            Return _facteurPerformance
        End Get
    End Property

    Private _effetTroupeau As Single
    ''' <summary>
    ''' May hold the code 11 performance factor instead of the code 1 value, as decided at the end
    ''' of InitCriteresElevage.
    ''' </summary>
    Public ReadOnly Property EffetTroupeau As Single
        Get
            Return _effetTroupeau
        End Get
    End Property
    Private _effetGpH As Single
    Public ReadOnly Property EffetGpH As Single
        Get
            Return _effetGpH
        End Get
    End Property
    Private _parcours As Single
    Public ReadOnly Property Parcours As Single
        Get
            Return _parcours
        End Get
    End Property

    Private _temperature As Single
    Public ReadOnly Property Temperature As Single
        Get
            Return _temperature
        End Get
    End Property
    Private _humidite As Single
    Public ReadOnly Property Humidite As Single
        Get
            Return _humidite
        End Get
    End Property
    Private _thi As Single
    Public ReadOnly Property THI As Single
        Get
            Return _thi
        End Get
    End Property
    Private _nec As Single
    ''' <summary>
    ''' Filled from code 8, or from code 12 when no code 8 entry is present.
    ''' </summary>
    Public ReadOnly Property NEC As Single
        Get
            Return _nec
        End Get
    End Property
    Private _effetEnvironnement As Single
    Public ReadOnly Property EffetEnvironnement As Single
        Get
            Return _effetEnvironnement
        End Get
    End Property
    Private _potentielGenetique As Single
    Public ReadOnly Property PotentielGenetique As Single
        Get
            Return _potentielGenetique
        End Get
    End Property
    Private _effetAdaptation As Single
    Public ReadOnly Property EffetAdaptation As Single
        Get
            Return _effetAdaptation
        End Get
    End Property

    ''' <summary>Grazing (code 13) and flushing (code 14) are set when their value is not 0.</summary>
    Private _paturage As Boolean
    Public ReadOnly Property Paturage As Boolean
        Get
            Return _paturage
        End Get
    End Property
    Private _flushing As Boolean
    Public ReadOnly Property Flushing As Boolean
        Get
            Return _flushing
        End Get
    End Property

End Class
