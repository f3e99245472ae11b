''' <summary>
''' Holds process-wide application settings in one lazily created instance. The constructor sets the
''' Icownic flag from the running assembly's name. The folder properties read that flag and
''' VERSION_TEST on every access to build a per-user path and a shared data path. The other flags
''' are plain values that callers set, except IconIcownicCree, which SetIconIcownicCree ties to a
''' registry save.
''' </summary>
Public NotInheritable Class ConfigApplication

    ''' <summary>
    ''' Lazy with a lambda defers construction until Instance is first read. Lazy's default mode
    ''' also stops concurrent first reads from building two instances, so the assembly-name check in
    ''' the constructor runs once per process.
    ''' </summary>
    Private Shared ReadOnly _instance As New Lazy(Of ConfigApplication)(Function() New ConfigApplication())

    Private Sub New()
        ' The name is lowercased before the substring test, so any casing of "icownic" inside the
        ' assembly name, e.g. "MonIcownic", sets the flag; any other name leaves it False.
        Dim nomAssembly As String = LCase(System.Reflection.Assembly.GetExecutingAssembly().GetName().Name)
        If nomAssembly.Contains("icownic") Then
            Icownic = True
        Else
            Icownic = False
        End If
    End Sub

    Public Shared ReadOnly Property Instance() As ConfigApplication
        Get
            Return _instance.Value
        End Get
    End Property

    ''' <summary>
    ''' The public setter lets callers override the value taken from the assembly name. RepIni and
    ''' RepAppli pick up the change on their next read, because they rebuild their paths each time.
    ''' </summary>
    Private _icownic As Boolean = False
    Public Property Icownic() As Boolean
        Get
            Return _icownic
        End Get
        Set(ByVal value As Boolean)
            _icownic = value
        End Set
    End Property

    Private _codePresentation As Integer

    Public Property codePresentation() As Integer
        Get
            Return _codePresentation
        End Get
        Set(ByVal value As Integer)
            _codePresentation = value
        End Set
    End Property

    Private _codeSolution As Integer

    Public Property codeSolution() As Integer
        Get
            Return _codeSolution
        End Get
        Set(ByVal value As Integer)
            _codeSolution = value
        End Set
    End Property

    Private _identifieParIcone As Boolean = False

    Public Property identifieParIcone() As Boolean
        Get
            Return _identifieParIcone
        End Get
        Set(ByVal value As Boolean)
            _identifieParIcone = value
        End Set
    End Property

    Private _iconIcownicCree As Boolean = False

    Public Property IconIcownicCree() As Boolean
        Get
            Return _iconIcownicCree
        End Get
        Set(ByVal value As Boolean)
            _iconIcownicCree = value
        End Set
    End Property

    Private _forcerSchema As Boolean = False
    Public Property ForcerSchema() As Boolean
        Get
            Return _forcerSchema
        End Get
        Set(ByVal value As Boolean)
            _forcerSchema = value
        End Set
    End Property

    Friend Sub SetIconIcownicCree(ByVal valeur As Boolean)
        ' IconIcownicCree takes the value returned by SauvegarderValeurRegistre for section
        ' "APPLICATIONS", key "ICONE_CREE", not valeur itself, so the property follows what that
        ' call reports.
        IconIcownicCree = GestionApplication.SauvegarderValeurRegistre("APPLICATIONS", "ICONE_CREE", valeur)
    End Sub

    Private _repertoireBaseChange As Boolean = False

    Public Property RepertoireBaseChange() As Boolean
        Get
            Return _repertoireBaseChange
        End Get
        Set(ByVal value As Boolean)
            _repertoireBaseChange = value
        End Set
    End Property

    Private _applicationCaltalinInstalle As Boolean = False

    Public Property ApplicationCaltalinInstalle() As Boolean
        Get
            Return _applicationCaltalinInstalle
        End Get
        Set(ByVal value As Boolean)
            _applicationCaltalinInstalle = value
        End Set
    End Property

    ''' <summary>
    ''' Holds only the last path built by RepIni; the getter rebuilds it before every return.
    ''' </summary>
    Private _repIni As String

    Public ReadOnly Property RepIni() As String
        Get
            Dim version_appli As String = ""
            If VERSION_TEST Then version_appli = "_test"
            ' Rebuilt on every read so changes to Icownic or VERSION_TEST take effect; under the
            ' user's Documents, e.g. "...\Documents\Caltalin_test" in test mode, with no trailing
            ' backslash.
            _repIni = Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\"
            If Not Icownic Then
                _repIni = _repIni & "Caltalin" & version_appli
            Else
                _repIni = _repIni & "Icownic" & version_appli
            End If

            Return _repIni
        End Get
    End Property

    Private _repAppli As String

    Public ReadOnly Property RepAppli() As String
        Get
            Dim version_appli As String = ""
            If VERSION_TEST Then version_appli = "_test"
            ' Uses the same naming rule as RepIni but is rooted in the shared all-users Documents
            ' folder. With Icownic set and VERSION_TEST off, the path ends in "\Icownic" with no
            ' trailing backslash.
            _repAppli = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) & "\"
            If Not Icownic Then
                _repAppli = _repAppli & "Caltalin" & version_appli
            Else
                _repAppli = _repAppli & "Icownic" & version_appli
            End If

            Return _repAppli
        End Get
    End Property

    ''' <summary>
    ''' True when the running assembly's name holds "lornenia", as Icownic is read from it; the
    ''' Lornenia edition runs as Lornenia.exe (see FileManager.GetApplicationFileName).
    ''' </summary>
    Public ReadOnly Property Lornenia() As Boolean
        Get
            ' Evaluated on each read and has no setter, unlike Icownic. Both flags are True when
            ' the assembly name contains both words.
            Return LCase(System.Reflection.Assembly.GetExecutingAssembly().GetName().Name).Contains("lornenia")
        End Get
    End Property
End Class
