''' <summary>
''' Nutriments de recommandations, de calculs ou de formules. Il n'existe qu'une valeur par nutriment. 
''' </summary>
Public Class Nutriments

    ''' <summary>
    ''' Holds one value per nutrient, taken from a list of NutrimentCalcul entries when the object
    ''' is built and read-only afterwards. The constructor looks up each fixed Code_nutriment and
    ''' copies its Valeur into a private Single field, and each property just returns that field.
    ''' Every lookup uses SingleOrDefault, so a code that is absent leaves its value at 0, and a
    ''' code that appears more than once makes construction fail. MAF is the only value whose source
    ''' code depends on outside state: the Icownic flag read during construction.
    ''' </summary>
    Dim _source As List(Of NutrimentCalcul)

    ''' <summary>
    ''' Every backing field defaults to 0 and is written only by the constructor. A property
    ''' therefore reads 0 both when its code was missing and when the list really held 0 for it.
    ''' </summary>
    Private _mpr As Single


    Public ReadOnly Property MPR As Single
        Get
            Return _mpr
        End Get
    End Property

    Private _BACA As Single


    Public ReadOnly Property BACA As Single
        Get
            Return _BACA
        End Get
    End Property

    Private _mpi As Single


    Public ReadOnly Property MPI As Single
        Get
            Return _mpi
        End Get
    End Property

    Private _maf As Single


    Public ReadOnly Property MAF As Single
        Get
            Return _maf
        End Get
    End Property

    Private _gluf As Single


    Public ReadOnly Property GLUF As Single
        Get
            Return _gluf
        End Get
    End Property

    Private _ndf As Single


    Public ReadOnly Property NDF As Single
        Get
            Return _ndf
        End Get
    End Property

    Private _ndfDig As Single


    Public ReadOnly Property NDFDig As Single
        Get
            Return _ndfDig
        End Get
    End Property

    Private _ndfIndig As Single


    Public ReadOnly Property NDFIndig As Single
        Get
            Return _ndfIndig
        End Get
    End Property

    Private _tampons As Single


    Public ReadOnly Property Tampons As Single
        Get
            Return _tampons
        End Get
    End Property

    Private _tailleParticules As Single


    Public ReadOnly Property TailleParticules As Single
        Get
            Return _tailleParticules
        End Get
    End Property

    Private _tpm As Single


    Public ReadOnly Property TPM As Single
        Get
            Return _tpm
        End Get
    End Property

    Private _glFlash As Single


    Public ReadOnly Property GlFlash As Single
        Get
            Return _glFlash
        End Get
    End Property

    Private _lysdi As Single


    Public ReadOnly Property Lysdi As Single
        Get
            Return _lysdi
        End Get
    End Property

    Private _medti As Single


    Public ReadOnly Property Medti As Single
        Get
            Return _medti
        End Get
    End Property

    Private _co2 As Single


    Public ReadOnly Property CO2 As Single
        Get
            Return _co2
        End Get
    End Property

    Private _mat As Single


    Public ReadOnly Property MAT As Single
        Get
            Return _mat
        End Get
    End Property

    Private _gr As Single


    Public ReadOnly Property GR As Single
        Get
            Return _gr
        End Get
    End Property

    Private _agi As Single


    Public ReadOnly Property AGI As Single
        Get
            Return _agi
        End Get
    End Property

    Private _ags As Single


    Public ReadOnly Property AGS As Single
        Get
            Return _ags
        End Get
    End Property

    Private _mgr As Single


    Public ReadOnly Property MGR As Single
        Get
            Return _mgr
        End Get
    End Property

    Private _mgp As Single


    Public ReadOnly Property MGP As Single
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

    Private _agip As Single

    Public ReadOnly Property AGIP() As Single
        Get
            Return _agip
        End Get
    End Property

    ''' <summary>
    ''' Runs one independent query per nutrient over listeNutriments, so the order of the
    ''' assignments does not matter and the list is scanned once per field. A Nothing list makes the
    ''' first query throw ArgumentNullException. For example, a list holding code 81 with 12.5 and
    ''' code 82 with 3.0 gives MPR = 12.5, MPI = 3.0 and 0 for every other property.
    ''' </summary>
    Sub New(ByVal listeNutriments As List(Of NutrimentCalcul))
        ' SingleOrDefault returns 0 when no entry has code 81 and throws InvalidOperationException
        ' when two or more entries do. The caller must therefore pass at most one entry per code.
        _mpr = (From source In listeNutriments Where source.Code_nutriment = 81 Select source.Valeur).SingleOrDefault
        _mpi = (From source In listeNutriments Where source.Code_nutriment = 82 Select source.Valeur).SingleOrDefault

        ' The flag is read only here, at construction time. Changing it later does not update MAF,
        ' so objects built before and after a change may take MAF from different codes.
        If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then

            _maf = (From source In listeNutriments Where source.Code_nutriment = 146 Select source.Valeur).SingleOrDefault
        Else
            ' Without the flag MAF comes from code 99, and with it from code 146. Only one of the
            ' two codes is read for a given object, so a value stored under the other is ignored.
            _maf = (From source In listeNutriments Where source.Code_nutriment = 99 Select source.Valeur).SingleOrDefault
        End If




        ' Each of the following lookups keeps the same rule as MPR: a missing code gives 0 and a
        ' repeated code throws.
        _gluf = (From source In listeNutriments Where source.Code_nutriment = 23 Select source.Valeur).SingleOrDefault
        _ndf = (From source In listeNutriments Where source.Code_nutriment = 35 Select source.Valeur).SingleOrDefault
        _ndfDig = (From source In listeNutriments Where source.Code_nutriment = 132 Select source.Valeur).SingleOrDefault
        _ndfIndig = (From source In listeNutriments Where source.Code_nutriment = 152 Select source.Valeur).SingleOrDefault
        _tampons = (From source In listeNutriments Where source.Code_nutriment = 36 Select source.Valeur).SingleOrDefault
        _tailleParticules = (From source In listeNutriments Where source.Code_nutriment = 37 Select source.Valeur).SingleOrDefault
        _lysdi = (From source In listeNutriments Where source.Code_nutriment = 20 Select source.Valeur).SingleOrDefault
        _medti = (From source In listeNutriments Where source.Code_nutriment = 21 Select source.Valeur).SingleOrDefault
        _co2 = (From source In listeNutriments Where source.Code_nutriment = 60 Select source.Valeur).SingleOrDefault
        _mat = (From source In listeNutriments Where source.Code_nutriment = 73 Select source.Valeur).SingleOrDefault
        _gr = (From source In listeNutriments Where source.Code_nutriment = 98 Select source.Valeur).SingleOrDefault
        _agi = (From source In listeNutriments Where source.Code_nutriment = 6 Select source.Valeur).SingleOrDefault
        _ags = (From source In listeNutriments Where source.Code_nutriment = 7 Select source.Valeur).SingleOrDefault
        _mgr = (From source In listeNutriments Where source.Code_nutriment = 126 Select source.Valeur).SingleOrDefault
        _mgp = (From source In listeNutriments Where source.Code_nutriment = 127 Select source.Valeur).SingleOrDefault
        _agir = (From source In listeNutriments Where source.Code_nutriment = 128 Select source.Valeur).SingleOrDefault
        _agip = (From source In listeNutriments Where source.Code_nutriment = 129 Select source.Valeur).SingleOrDefault
        _tpm = (From source In listeNutriments Where source.Code_nutriment = 153 Select source.Valeur).SingleOrDefault
        _glFlash = (From source In listeNutriments Where source.Code_nutriment = 147 Select source.Valeur).SingleOrDefault
        _BACA = (From source In listeNutriments Where source.Code_nutriment = 34 Select source.Valeur).SingleOrDefault
        ' These two lookups take their codes from enumerations rather than literal numbers, but
        ' the matching and the missing or duplicate behaviour are the same as for the numeric
        ' codes above.
        _mg = (From source In listeNutriments Where source.Code_nutriment = CodesNutriments.MG Select source.Valeur).SingleOrDefault
        _apport3NOP = (From source In listeNutriments Where source.Code_nutriment = EnumsApplication.CodesNutriments.NOP Select source.Valeur).SingleOrDefault
    End Sub

    ''' <summary>
    ''' Declared after the constructor but, like every other field, filled only inside it.
    ''' </summary>
    Private _mg As Single

    Public ReadOnly Property MG As Single
        Get
            Return _mg
        End Get
    End Property

    Private _apport3NOP As Single

    ''' <summary>3-NOP of the ration, nutrient 157 (CDC3NOP).</summary>
    Public ReadOnly Property Apport_3NOP As Single
        Get
            Return _apport3NOP
        End Get
    End Property

End Class
