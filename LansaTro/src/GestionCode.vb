' Keeps one on/off setting, whether the update-sending module is active, and shares it through an
' INI file that is fetched from and published to a remote location. InitialiserGestionCode must
' run first: it downloads the file into the temp folder and loads the setting from it. If no
' usable file comes back, a developer machine turns the setting on and publishes a fresh file,
' while any other machine keeps it off. ActiverModuleEnvoieMaj and DesactiverModuleEnvoieMaj
' change only the in-memory value, and AppliquerModifications rewrites and re-uploads the file.
Imports System.IO

Public Class GestionCode
    ''' <summary>
    ''' Starts off and stays off until LireFichierIni finds "OUI" or ActiverModuleEnvoieMaj is
    ''' called.
    ''' </summary>
    Private _moduleEnvoieMaj = False

    Private nomFichier As String = "GestionCode.ini"
    Private cheminLocal As String = REP_TEMP
    ''' <summary>
    ''' Field initializers run in declaration order, so cheminLocal already holds REP_TEMP when this
    ''' path is built.
    ''' </summary>
    Private fullNameLocal As String = cheminLocal + "/" + nomFichier
    Private cheminInternet As String = "/"

    Public ReadOnly Property ModuleEnvoieMaj() As Boolean
        Get
            Return _moduleEnvoieMaj
        End Get
    End Property

    Private Sub CreerFichierLocal()
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        ' The file is deleted and recreated empty, so after this method it holds only the one key
        ' written below.
        If (File.Exists(fullNameLocal)) Then
            File.Delete(fullNameLocal)
        End If
        Dim f As FileStream = File.Create(fullNameLocal)
        f.Close()
        Dim str As String
        ' Written as "OUI" or "NON"; LireFichierIni turns the flag on only for "OUI".
        If (ModuleEnvoieMaj) Then
            str = "OUI"
        Else
            str = "NON"
        End If
        WritePrivateProfileString("GESTION_CODE", "MODULE_ENVOIE_MAJ", str, fullNameLocal)
    End Sub

    Public Sub InitialiserGestionCode()
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            If ( _
            Not TelechargerFichierIni() _
            ) Then
                If DEVELOPPEUR Then
                    ' Activated before CreerFichierLocal, so the file that is published carries
                    ' "OUI".
                    ActiverModuleEnvoieMaj()
                    'etant developpeur on cree le fichier en local et on l'envoie
                    CreerFichierLocal()
                    Dim url As String
                    url = ControleURLAccessibleEcriture(URLEcriture.SolviviaNouveau)
                    EcritureFichier(fullNameLocal, nomFichier, url & "/", False)
                End If
            Else
                'le fichier existe, on le lit
                LireFichierIni()
            End If
        Catch ex As Exception
            ' Errors are logged and swallowed, so the flag keeps whatever value it had reached.
            ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
        End Try
    End Sub

    Public Sub AppliquerModifications()
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            ' Writes the current in-memory flag to the file and uploads it to the same folder used
            ' at initialisation.
            CreerFichierLocal()
            Dim url As String
            url = ControleURLAccessibleEcriture(URLEcriture.SolviviaNouveau)
            EcritureFichier(fullNameLocal, nomFichier, url & "/", False)
        Catch ex As Exception
            ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
        End Try
    End Sub

    Public Sub DesactiverModuleEnvoieMaj()
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        _moduleEnvoieMaj = False
    End Sub

    Public Sub ActiverModuleEnvoieMaj()
        _moduleEnvoieMaj = True
    End Sub


    Private Function TelechargerFichierIni() As Boolean
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        ' Removing the old copy first means an earlier file cannot pass for a fresh download.
        If (File.Exists(fullNameLocal)) Then
            File.Delete(fullNameLocal)
        End If
        ' Success needs three things: the download call reports success, the file exists
        ' afterwards, and it is not empty.
        If (LectureFichier("", nomFichier, REP_TEMP, False)) Then
            If (File.Exists(fullNameLocal)) Then
                Dim fichierFini As New FileInfo(fullNameLocal)
                If (fichierFini.Length > 0) Then
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    Private Sub LireFichierIni()
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        If (File.Exists(fullNameLocal)) Then
            ' A missing key reads as "NON", so the flag is turned off.
            Dim flag As String = LectureParametre("GESTION_CODE", "MODULE_ENVOIE_MAJ", "NON", "", False, fullNameLocal)
            _moduleEnvoieMaj = (flag = "OUI")
        End If
    End Sub

End Class
