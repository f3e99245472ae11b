' Gathers production criteria from lists of CalculCritere entries into Single fields exposed
' through properties, looking each one up by its numeric Code_critere. Callers fill source, and
' optionally criteresML and niveau, then call InitCriteres. InitCriteres reads every value and
' finishes with RenvoiePP; until then all properties return zero. RenvoiePP replaces PP with a
' litter weight that RenvoiePoidsPortee reads or interpolates from the PoidsPortee table whenever
' a lamb count is present. PL0, PLS, CoefficientHeterogenite and Dispersion_elevee are never read
' from the lists and change only through their setters.
Imports System.Data.Linq
Imports System.Data.Linq.SqlClient


Public Class CriteresProduction
    Implements ICloneable

    ''' <summary>
    ''' Main criteria list. InitCriteres reads it unconditionally, so it must be set before that
    ''' call or the LINQ queries on it throw.
    ''' </summary>
    Friend Property source As List(Of CalculCritere) = Nothing
    ''' <summary>
    ''' Optional list, consulted only for code 2 (PL) and only when niveau is zero; PLauge still
    ''' comes from source.
    ''' </summary>
    Friend Property criteresML As List(Of CalculCritere) = Nothing
    ''' <summary>
    ''' When non-zero, this value becomes both PL and PLauge, and codes 2 and 20 are ignored.
    ''' </summary>
    Friend Property niveau As Single = 0
    Private _rapportMSFIMSTI As Single
    Private _plAuge As Single
    Private _pl As Single
    Private _plRationDeBase As Single


    Private _pl0 As Single = 0
    Private _pls As Single
    Private _coefficientHeterogenite As Single
    Private _dispersion_elevee As Boolean
    Private _pv As Single
    Private _poidsVeau As Single
    Private _tp As Single
    Private _tb As Single
    Private _pp As Single
    Private _gmq As Single
    Private _npv As Single
    Private _pctPrimip As Single
    Private _ageVel1 As Single
    Private _mml As Single
    Private _nbAgneaux As Single
    Private _gmqAgneaux As Single
    Private _critereTypeRation As Single


    ''' <summary>
    ''' Each lookup uses SingleOrDefault, so a code absent from the list yields 0 and a code listed
    ''' twice throws InvalidOperationException. Order matters: PL must be settled before the
    ''' PLRationDeBase fallback, and NbAgneaux and PV must be read before RenvoiePP.
    ''' </summary>
    Public Sub InitCriteres()
        If niveau <> 0 Then
            _pl = niveau
            _plAuge = niveau
        Else
            If Not IsNothing(criteresML) Then
                _pl = criteresML.Where(Function(crit) crit.Code_critere = 2).Select(Function(crit) crit.Valeur).SingleOrDefault
                _plAuge = source.Where(Function(crit) crit.Code_critere = 20).Select(Function(crit) crit.Valeur).SingleOrDefault
            Else
                _pl = source.Where(Function(crit) crit.Code_critere = 2).Select(Function(crit) crit.Valeur).SingleOrDefault
                _plAuge = source.Where(Function(crit) crit.Code_critere = 20).Select(Function(crit) crit.Valeur).SingleOrDefault
            End If
        End If
        _plRationDeBase = source.Where(Function(crit) crit.Code_critere = 21).Select(Function(crit) crit.Valeur).SingleOrDefault
        ' A missing or zero code 21 falls back to PL; for example, with niveau 28 and no code 21
        ' the ration base becomes 28.
        If _plRationDeBase = 0 Then
            _plRationDeBase = _pl
        End If
        _pv = _source.Where(Function(crit) crit.Code_critere = 3).Select(Function(crit) crit.Valeur).SingleOrDefault
        _tp = _source.Where(Function(crit) crit.Code_critere = 4).Select(Function(crit) crit.Valeur).SingleOrDefault
        _tb = _source.Where(Function(crit) crit.Code_critere = 5).Select(Function(crit) crit.Valeur).SingleOrDefault
        _pp = _source.Where(Function(crit) crit.Code_critere = 6).Select(Function(crit) crit.Valeur).SingleOrDefault
        _gmq = _source.Where(Function(crit) crit.Code_critere = 7).Select(Function(crit) crit.Valeur).SingleOrDefault
        _npv = _source.Where(Function(crit) crit.Code_critere = 9).Select(Function(crit) crit.Valeur).SingleOrDefault
        _pctPrimip = _source.Where(Function(crit) crit.Code_critere = 11).Select(Function(crit) crit.Valeur).SingleOrDefault
        _ageVel1 = _source.Where(Function(crit) crit.Code_critere = 12).Select(Function(crit) crit.Valeur).SingleOrDefault
        _poidsVeau = _source.Where(Function(crit) crit.Code_critere = 14).Select(Function(crit) crit.Valeur).SingleOrDefault
        _mml = _source.Where(Function(crit) crit.Code_critere = 13).Select(Function(crit) crit.Valeur).SingleOrDefault
        _nbAgneaux = _source.Where(Function(crit) crit.Code_critere = 16).Select(Function(crit) crit.Valeur).SingleOrDefault
        _gmqAgneaux = _source.Where(Function(crit) crit.Code_critere = 18).Select(Function(crit) crit.Valeur).SingleOrDefault
        _rapportMSFIMSTI = _source.Where(Function(crit) crit.Code_critere = 8).Select(Function(crit) crit.Valeur).SingleOrDefault
        _critereTypeRation = _source.Where(Function(crit) crit.Code_critere = 19).Select(Function(crit) crit.Valeur).SingleOrDefault
        ' Runs last so that a non-zero lamb count overrides the code 6 value just read.
        RenvoiePP()
    End Sub

    ''' <summary>
    ''' MemberwiseClone copies every Single and Boolean field. The two list properties are then
    ''' replaced with what CloneListe returns for each.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim retour As CriteresProduction = MemberwiseClone()
        retour.source = FunctionsApplication.CloneListe(Of CalculCritere)(source)
        retour.criteresML = FunctionsApplication.CloneListe(Of CalculCritere)(criteresML)

        Return retour
    End Function

    ''' <summary>
    ''' PP is left untouched when there is no lamb count. After changing PV through its setter,
    ''' callers must call this again for PP to follow.
    ''' </summary>
    Public Sub RenvoiePP()
        If _nbAgneaux <> 0 Then
            _pp = RenvoiePoidsPortee(_nbAgneaux, _pv)
        End If
    End Sub

    ReadOnly Property RapportMSFIMSTI As Single
        Get
            Return _rapportMSFIMSTI
        End Get
    End Property

    ReadOnly Property PLauge As Single
        Get
            Return _plAuge
        End Get
    End Property

    ReadOnly Property PL As Single
        Get
            Return _pl
        End Get
    End Property


    ReadOnly Property PLRationDeBase As Single
        Get
            Return _plRationDeBase
        End Get
    End Property

    Property PL0 As Single
        Get
            Return _pl0
        End Get
        Set(value As Single)
            _pl0 = value
        End Set
    End Property

    Property PLS As Single
        Get
            Return _pls
        End Get
        Set(value As Single)
            _pls = value
        End Set
    End Property

    Property CoefficientHeterogenite As Single
        Get
            Return _coefficientHeterogenite
        End Get
        Set(value As Single)
            _coefficientHeterogenite = value
        End Set
    End Property

    Property Dispersion_elevee As Boolean
        Get
            Return _dispersion_elevee
        End Get
        Set(value As Boolean)
            _dispersion_elevee = value
        End Set
    End Property

    Property PV As Single
        Get
            Return _pv
        End Get
        Set(value As Single)
            _pv = value
        End Set
    End Property

    Property PoidsVeau As Single
        Get
            Return _poidsVeau
        End Get
        Set(value As Single)
            _poidsVeau = value
        End Set
    End Property

    ReadOnly Property TP As Single
        Get
            Return _tp
        End Get

    End Property

    ReadOnly Property TB As Single
        Get
            Return _tb
        End Get

    End Property

    ''' <summary>
    ''' Holds code 6 from source, or the litter weight from RenvoiePoidsPortee when NbAgneaux is
    ''' non-zero.
    ''' </summary>
    ReadOnly Property PP As Single
        Get
            Return _pp
        End Get
    End Property

    Property GMQ As Single
        Get
            Return _gmq
        End Get
        Set(value As Single)
            _gmq = value
        End Set
    End Property

    ReadOnly Property NPV As Single
        Get
            Return _npv
        End Get
    End Property

    ReadOnly Property PctPrimip As Single
        Get
            Return _pctPrimip
        End Get
    End Property

    ReadOnly Property AgeVel1 As Single
        Get
            Return _ageVel1
        End Get
    End Property

    ReadOnly Property MML As Single
        Get
            Return _mml
        End Get
    End Property

    ReadOnly Property NbAgneaux As Single
        Get
            Return _nbAgneaux
        End Get
    End Property

    ReadOnly Property GmqAgneaux As Single
        Get
            Return _gmqAgneaux
        End Get
    End Property

    ReadOnly Property CritereTypeRation As Single
        Get
            Return _critereTypeRation
        End Get
    End Property

    ''' <summary>
    ''' Reads the whole PoidsPortee table into memory and tries an exact (PV, nbAgneaux) row.
    ''' Otherwise it interpolates bilinearly between the four surrounding rows. A stored value of 0
    ''' is handled the same as no match.
    ''' </summary>
    Function RenvoiePoidsPortee(ByVal nbAgneaux As Single, ByVal PV As Single) As Single
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim cpPoidsPortee As List(Of PoidsPortee) = (From poids In db.PoidsPortee).ToList
        ' Val turns Poids_portee into a number; when no exact row exists, SingleOrDefault gives 0
        ' here.
        Dim resultat As Single = Val((From pp In cpPoidsPortee Where pp.Poids = PV And pp.Nb_agneaux = nbAgneaux Select pp.Poids_portee).SingleOrDefault)
        If resultat = 0 Then
            ' Any exception raised inside is swallowed and the result stays 0, for example when
            ' duplicate corner rows make SingleOrDefault throw.
            Try
                ' If PV or nbAgneaux lies outside the table, the nearest edge of the table is used.
                ' With an empty table, Min or Max throws and the value stays 0.
                Dim poidsInf As Single = (From pp In cpPoidsPortee Where pp.Poids <= PV Select pp.Poids).DefaultIfEmpty(cpPoidsPortee.Min(Function(pp) pp.Poids)).Max
                Dim poidsSup As Single = (From pp In cpPoidsPortee Where pp.Poids >= PV Select pp.Poids).DefaultIfEmpty(cpPoidsPortee.Max(Function(pp) pp.Poids)).Min
                Dim nbInf As Single = (From pp In cpPoidsPortee Where pp.Nb_agneaux <= nbAgneaux Select pp.Nb_agneaux).DefaultIfEmpty(cpPoidsPortee.Min(Function(pp) pp.Nb_agneaux)).Max
                Dim nbSup As Single = (From pp In cpPoidsPortee Where pp.Nb_agneaux >= nbAgneaux Select pp.Nb_agneaux).DefaultIfEmpty(cpPoidsPortee.Max(Function(pp) pp.Nb_agneaux)).Min
                ' When PV equals a row weight, poidsInf and poidsSup are the same and the weight
                ' term below becomes zero. A corner missing from the table reads as 0 through
                ' SingleOrDefault.
                Dim y1 As Single = (From pp In cpPoidsPortee Where pp.Poids = poidsSup And pp.Nb_agneaux = nbInf Select pp.Poids_portee).SingleOrDefault
                Dim x1 As Single = (From pp In cpPoidsPortee Where pp.Poids = poidsInf And pp.Nb_agneaux = nbInf Select pp.Poids_portee).SingleOrDefault
                Dim y2 As Single = (From pp In cpPoidsPortee Where pp.Poids = poidsSup And pp.Nb_agneaux = nbSup Select pp.Poids_portee).SingleOrDefault
                Dim x2 As Single = (From pp In cpPoidsPortee Where pp.Poids = poidsInf And pp.Nb_agneaux = nbSup Select pp.Poids_portee).SingleOrDefault
                ' The divisors 10 and 0.5 are fixed, so this is a linear interpolation only where
                ' neighbouring weights differ by 10 and neighbouring lamb counts by 0.5. Example:
                ' PV 65 and nbAgneaux 1.25, with corners (60,1)=4, (70,1)=5, (60,1.5)=6 and
                ' (70,1.5)=7, give PpX1 4.5 and PpX2 6.5. The result is then 4.5 + 2/0.5*0.25 =
                ' 5.5.
                Dim PpX1 As Single = x1 + (y1 - x1) / 10 * (PV - poidsInf)
                Dim PpX2 As Single = x2 + (y2 - x2) / 10 * (PV - poidsInf)
                resultat = PpX1 + (PpX2 - PpX1) / 0.5 * (nbAgneaux - nbInf)
            Catch
                'si le tableau est vide : on laisse la valeur à 0
            End Try
        End If
        RenvoiePoidsPortee = resultat
    End Function

End Class
