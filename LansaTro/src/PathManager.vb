Imports System.IO

''' <summary>
''' Initialisation des chemins des dossiers de l'application.
''' </summary>
''' <remarks></remarks>
Public Class PathManager

#Region "Singleton"
    Private Shared ReadOnly _instance As New Lazy(Of PathManager)(Function() New PathManager, System.Threading.LazyThreadSafetyMode.ExecutionAndPublication)

    Public Shared ReadOnly Property Instance As PathManager
        Get
            Return _instance.Value
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Must run before LoggerManager.StartLogger, which opens a file in REP_INI\Log.
    ''' </summary>
    Public Sub InitDossiers()

        ''Definition du chemin du path REP_MESDOCS
        '---------------------------------------------
        REP_MESDOCS = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        ''Definition du chemin du path REP_BUREAU
        '---------------------------------------------
        REP_BUREAU = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        ''Definition du chemin du path REP_COMMONDOC
        '-----------------------------------------------
        REP_COMMONDOC = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments)
        ''Definition du chemin du path REP_MESDOCS
        '---------------------------------------------
        REP_MESDOCS = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        ''Definition du chemin du path REP_USER
        '--------------------------------------------
        REP_USER = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
        ''Definition du chemin du path REP_EXECUTABLE
        '------------------------------------------------
        REP_EXECUTABLE = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.CodeBase)
        If REP_EXECUTABLE.StartsWith("file:\") Then
            REP_EXECUTABLE = REP_EXECUTABLE.Substring("file:\".Length)
        End If
        ''Definition du chemin du path REP_APPLI et REP_INI
        '-----------------------------------------------------
        Dim _jalveLioConfig = ConfigApplication.Instance
        ' REP_APPLI and REP_INI come from ConfigApplication, not from REP_EXECUTABLE.
        REP_APPLI = _jalveLioConfig.RepAppli
        REP_INI = _jalveLioConfig.RepIni

        GestionIni.ValiderDossiersUser()

        ''Creation des dossiers REP_INI et Log
        '-----------------------------------------
        If Not Directory.Exists(REP_INI) Then Directory.CreateDirectory(REP_INI)
        ' Creating the Log folder also creates REP_INI when it is missing.
        If Not Directory.Exists(REP_INI + "\Log") Then Directory.CreateDirectory(REP_INI + "\Log")


    End Sub
End Class
