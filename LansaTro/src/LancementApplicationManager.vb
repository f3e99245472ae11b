Imports System.Reflection

''' <summary>
''' The start-up steps the splash screen runs in turn: the INI, the base, its backup, its checks.
''' Each step hands on to the existing code; a refused check ends the program as that code does.
''' </summary>
Public Class LancementApplicationManager
    Implements IDisposable

    ''' <summary>
    ''' Reads the INI file. The splash window runs no InitAppli of its own, so the version (test or
    ''' production), the folders and the log are set up first when nothing has done it yet.
    ''' </summary>
    Public Sub ChargerINI()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        If VersionApplication Is Nothing Then
            Dim demarrage As New DemarrageModel
            demarrage.InitAppli()
        End If
        DemarrerApplication()
    End Sub

    ''' <summary>
    ''' Command line, folders, INI (password, protection date, version limit) and resources.
    ''' </summary>
    Public Sub DemarrerApplication()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        GestionIni.DemarrerApplication()
    End Sub

    ''' <summary>
    ''' Opens the base the INI names and reads its user; a missing base is chosen by the user, and
    ''' the program ends when none is chosen or the base cannot be opened.
    ''' </summary>
    Public Sub ChargerBase()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        If BaseAbsente() Then
            If Not ChangerBase("") Then End
        Else
            If Not OpenBaseSandifeed(False) Then End
            RenvoieInfoUserBase(False, False)
        End If
    End Sub

    ''' <summary>
    ''' Opens the translation base from REP_TRADUCTION (only for a language other than French).
    ''' </summary>
    Public Sub ChargerDocumentation()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        TRADUCTION_OUVERTE = OpenBaseTraduction()
    End Sub

    ''' <summary>
    ''' The backup made each time a base is opened (NOM_BASE.BAC beside the base).
    ''' </summary>
    Public Sub ChargerSauvegardeBase()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        CreerBackup()
    End Sub

    ''' <summary>
    ''' Application of the base, schema, patches, technician and test version (VerifierBase). A
    ''' refused technician ends the program.
    ''' </summary>
    Public Sub VerifierBaseManager()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        If Not VerifierBase(False, False) Then
            MsgBox(Traduire("Impossible de continuer si vous ne renseignez pas le client, le pays et le technicien.", False, False, ""), vbOKOnly, Nothing)
            End
        End If
    End Sub

    ''' <summary>
    ''' The data checks run after a base is opened (as after a base change): products without origin
    ''' or category, breeders without a Gescom code. parentPage owns the screens they may open.
    ''' </summary>
    Public Sub VerifierCoherenceDonnees(Optional ByVal parentPage As Object = Nothing)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        VerificationProduitsSansOrigine(parentPage)
        VerificationProduitsCatInconnu(parentPage)
        If PROJET_DATA Then EleveurViewModel.VerificationEleveursSansCodeGescom(parentPage)
    End Sub

    ''' <summary>
    ''' Holds nothing of its own: the base stays open for the program.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class
