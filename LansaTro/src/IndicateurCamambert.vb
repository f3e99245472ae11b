''' <summary>
''' Gathers protein, energy and fat ratios of the current ration plus raw nutrient values. All
''' results are read-only and are set only by Calculer.
''' </summary>
Public Class IndicateurCamambert
    Inherits CalculeIndicateur

    ''' <summary>
    ''' Every backing field is written only inside Calculer, so until the first call each property
    ''' reads 0.
    ''' </summary>
    Private _idealPro As Single
    Public ReadOnly Property IdealPro() As Single
        Get
            Return _idealPro
        End Get

    End Property
    Private _effiMat As Single
    Public ReadOnly Property EffiMat() As Single
        Get
            Return _effiMat
        End Get

    End Property
    Private _effi4 As Single
    Public ReadOnly Property EFFI4() As Single
        Get
            Return _effi4
        End Get
    End Property
    Private _appetit As Single
    Public ReadOnly Property Appetit() As Single
        Get
            Return _appetit
        End Get
    End Property
    Private _gluf4 As Single
    Public ReadOnly Property GLUF4() As Single
        Get
            Return _gluf4
        End Get
    End Property

    Private _maf4 As Single
    Public ReadOnly Property MAF4() As Single
        Get
            Return _maf4
        End Get
    End Property
    Private _gr As Single
    Public ReadOnly Property GR() As Single
        Get
            Return _gr
        End Get
    End Property

    Private _agi As Single
    Public ReadOnly Property AGI() As Single
        Get
            Return _agi
        End Get
    End Property
    Private _ags As Single
    Public ReadOnly Property AGS() As Single
        Get
            Return _ags
        End Get
    End Property

    Private _mprc As Single
    Public ReadOnly Property MPRC() As Single
        Get
            Return _mprc
        End Get
    End Property
    Private _mpic As Single
    Public ReadOnly Property MPIC() As Single
        Get
            Return _mpic
        End Get
    End Property
    Private _mgr As Single
    Public ReadOnly Property MGR() As Single
        Get
            Return _mgr
        End Get
    End Property
    Private _mgrc As Single
    Public ReadOnly Property MGRC() As Single
        Get
            Return _mgrc
        End Get
    End Property
    Private _mgp As Single
    Public ReadOnly Property MGP() As Single
        Get
            Return _mgp
        End Get
    End Property
    Private _agir As Single
    Public ReadOnly Property AGIR() As Single
        Get
            Return _agir
        End Get
    End Property
    Private _agirc As Single
    Public ReadOnly Property AGIRC() As Single
        Get
            Return _agirc
        End Get
    End Property
    Private _agip As Single
    Public ReadOnly Property AGIP() As Single
        Get
            Return _agip
        End Get
    End Property
    Private _balance As Single
    Public ReadOnly Property Balance() As Single
        Get
            Return _balance
        End Get
    End Property

    ''' <summary>
    ''' Reads nutrimentsEnCours, criteresEnCours, apportsEnCours and LaitUFL from the dto and
    ''' rewrites every field on each call, so the results always reflect the last call. The three
    ''' objects must be set on the dto beforehand. If LaitUFL is left unset, it is 0 and makes
    ''' EffiMat 0.
    ''' </summary>
    Public Overrides Sub Calculer(ByVal dtoIndicateurs As dtoIndicateurs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Methionine over lysine, the inverse of the Balance computed at the end.
        If Not Val(dtoIndicateurs.nutrimentsEnCours.Lysdi) = 0 Then
            ' Only Lysdi is checked, so a zero Medti simply yields 0. Example: Medti 2.2 and Lysdi
            ' 6.6 give 0.333.
            _idealPro = Val(dtoIndicateurs.nutrimentsEnCours.Medti) / Val(dtoIndicateurs.nutrimentsEnCours.Lysdi)
        Else
            _idealPro = 0
        End If

        Dim UFL As Single = dtoIndicateurs.LaitUFL
        Dim contenuMatiereProteique As Single = dtoIndicateurs.criteresEnCours.TP
        Dim matiereAzotee As Single = dtoIndicateurs.nutrimentsEnCours.MAT
        Dim matiereSecheTotale As Single = dtoIndicateurs.apportsEnCours.MSTI
        ' MAT converts to Boolean here, so this branch runs only when both MAT and MSTI are
        ' nonzero.
        If matiereAzotee AndAlso Not matiereSecheTotale = 0 Then
            ' UFL × TP is divided by the product MAT × MSTI, then the quotient is scaled by 100.
            ' Example: LaitUFL 30, TP 32, MAT 160 and MSTI 20 give 960 / 3200 × 100 = 30.
            _effiMat = (UFL * contenuMatiereProteique / (matiereAzotee * matiereSecheTotale) * 100)
        Else
            _effiMat = 0
        End If
        ' With Icownic, GlFlash replaces GLUF as the numerator.
        If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
            If Not dtoIndicateurs.nutrimentsEnCours.MAF = 0 Then
                ' Example: GlFlash 120 over MAF 100 gives 1.2. A MAF of 0 gives 0 instead of a
                ' division.
                _effi4 = dtoIndicateurs.nutrimentsEnCours.GlFlash / dtoIndicateurs.nutrimentsEnCours.MAF
            Else
                _effi4 = 0
            End If

        Else
            If Not dtoIndicateurs.nutrimentsEnCours.MAF = 0 Then
                _effi4 = dtoIndicateurs.nutrimentsEnCours.GLUF / dtoIndicateurs.nutrimentsEnCours.MAF
            Else
                _effi4 = 0
            End If

        End If


        ' Single division by zero gives Infinity or NaN rather than throwing, so without this
        ' guard a live weight of 0 would put such a value into Appetit.
        If Not dtoIndicateurs.criteresEnCours.PV = 0 Then
            ' Dry-matter intake as a percent of live weight. Example: 22 kg DM at 650 kg gives
            ' 3.38.
            _appetit = dtoIndicateurs.apportsEnCours.MSTI / (dtoIndicateurs.criteresEnCours.PV / 100)
        Else
            _appetit = 0
        End If
        ' From here on, values are stored unchanged. GLUF4 keeps GLUF even when the Icownic branch
        ' built EFFI4 from GlFlash.
        _gluf4 = dtoIndicateurs.nutrimentsEnCours.GLUF

        _maf4 = dtoIndicateurs.nutrimentsEnCours.MAF
        _gr = dtoIndicateurs.nutrimentsEnCours.GR
        _agi = dtoIndicateurs.nutrimentsEnCours.AGI
        _ags = dtoIndicateurs.nutrimentsEnCours.AGS

        ' The fields with a C suffix take their values from the nutrient fields without the
        ' suffix: MPR goes to MPRC and MPI goes to MPIC.
        _mprc = dtoIndicateurs.nutrimentsEnCours.MPR
        _mpic = dtoIndicateurs.nutrimentsEnCours.MPI
        _mgr = dtoIndicateurs.nutrimentsEnCours.MGR
        _mgrc = dtoIndicateurs.nutrimentsEnCours.MGR
        _mgp = dtoIndicateurs.nutrimentsEnCours.MGP
        _agir = dtoIndicateurs.nutrimentsEnCours.AGIR
        _agirc = dtoIndicateurs.nutrimentsEnCours.AGIR
        _agip = dtoIndicateurs.nutrimentsEnCours.AGIP

        ' Assigning to Single locals converts Lysdi and Medti to Single before the ratio below.
        Dim leLysine As Single = dtoIndicateurs.nutrimentsEnCours.Lysdi
        Dim leMethio As Single = dtoIndicateurs.nutrimentsEnCours.Medti

        ' Reset first, so a value from a previous call never survives.
        _balance = 0

        If Not IsNothing(leLysine) And Not IsNothing(leMethio) Then
            ' Only a positive methionine value gives a ratio. Zero or negative leaves 0, whereas
            ' IndicateurBalance still divides when the value is negative.
            If leMethio > 0 Then
                ' Example: Lysdi 6.6 and Medti 2.2 give 3, the reciprocal of the 0.333 IdealPro
                ' from the same inputs.
                _balance = leLysine / leMethio
            End If

        End If
    End Sub
End Class
