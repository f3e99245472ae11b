' Runs the launcher's startup sequence. RunApplication first proves the application folder is
' writable by writing test.txt and reading it back, and stops the process if that fails.
' CheckApplication then requires the SQL Compact prerequisite matching the operating system's
' bitness; if it is missing, a download dialog is shown and nothing else runs. Otherwise
' RestaurationCaltalin restores files kept in an ApplicationOld folder and checks the Renommer
' application for updates. Finally CheckUpdates chooses between extracting a local archive,
' downloading an update or the setup, launching the application, or showing an error.
Imports LansaTro.Services
Imports LansaTro.Model.Prerequisites
Imports System.IO
Imports System.Threading
Imports System.Reflection

Namespace Model.Launch
''' <summary>
''' Cleans up after an update: restores missing launcher files from ApplicationOld, deletes that
''' folder, then updates or installs Renommer.
''' </summary>
Public Class RestaurationCaltalin
    Public Shared Sub RestaurerApresMAJ()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            Dim Dossier As String
            ' CodeBase is a file URI; GetDirectoryName turns its prefix into "file:\", and the
            ' next lines strip it to leave a plain folder path.
            Dossier = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().CodeBase)
            If Dossier.StartsWith("file:\") Then
                Dossier = Dossier.Substring("file:\".Length)
            End If
            ' A file is copied back only when it is missing from the application folder and
            ' present in ApplicationOld, so files already there are left untouched.
            Dim ApplicationOldfiles() As String = {"Ionic.Zip.dll", "AssistantInstallation.exe", "AssistantInstallation.exe.config", "AssistantInstallation.InstallState"}

            For Each OldFile As String In ApplicationOldfiles
                If (Not File.Exists(Dossier & "/" & OldFile)) Then
                    If (File.Exists(Dossier & "/ApplicationOld/" & OldFile)) Then
                        System.IO.File.Copy(Dossier & "/ApplicationOld/" & OldFile, Dossier & "/" & OldFile)
                    End If
                End If
            Next

            ' Removing ApplicationOld means the restoration happens only once after each update.
            If Directory.Exists(Dossier & "/ApplicationOld/") Then
                RestaurationCaltalin.DeleteFilesAndFoldersRecursively(Dossier & "/ApplicationOld/")
            End If

            ' Reached only if the restoration above did not throw; otherwise the exception is
            ' logged and the Renommer check is skipped.
            VerifierMajRenommer()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same decision order as CheckUpdates, but for Renommer and without dialogs. When
    ''' Renommer is installed, a local update takes priority over one on the server. When it is not
    ''' installed, a local setup is installed first, and a server download can still follow in the
    ''' same call.
    ''' </summary>
    Public Shared Sub VerifierMajRenommer()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            Dim Dossier As String
            Dossier = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().CodeBase)
            If Dossier.StartsWith("file:\") Then
                Dossier = Dossier.Substring("file:\".Length)
            End If
            Dim versionController As New Application.VersionController(ApplicationType.Renommer)

            If versionController.IsApplicationInstalled() Then
                GestionApplication.EcritLog("Renommer est déjà installé")
                If versionController.IsLocalUpdateAvailable() Then
                    GestionApplication.EcritLog("Il y a une MAJ locale disponible")
                    Installation.RenommerInstallator.InstallerApplication()
                Else
                    If versionController.IsUpdateAvailable() Then
                        GestionApplication.EcritLog("Il y a une MAJ disponible")
                        Installation.RenommerInstallator.TelechargerArchive()
                    End If
                End If
            Else
                GestionApplication.EcritLog("Renommer n'est pas installé")

                If ApplicationManager.IsSetupExists(ApplicationType.Renommer) Then
                    Installation.RenommerInstallator.InstallerApplication()
                End If

                If versionController.IsUpdateAvailable() Then
                    If versionController.IsCaltalinAvailable() Then
                        GestionApplication.EcritLog("Il y a un setup sur le serveur")
                        Installation.RenommerInstallator.TelechargerArchive()
                    Else
                        GestionApplication.EcritLog("Il n'y a pas de setup sur le serveur")
                    End If
                End If
            End If

        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' Deletes depth-first: the files first, then each subfolder recursively, then the now-empty
    ''' folder. A failure to delete the folder is logged, not thrown. Errors from listing the files
    ''' or folders do propagate to the caller.
    ''' </summary>
    Public Shared Sub DeleteFilesAndFoldersRecursively(ByVal path As String)

        Dim files() As String = Directory.GetFiles(path)
        For index As Integer = 0 To files.Count() - 1
            Dim tries As Integer = 5
            Dim sleeptime As Integer = 1000
            ' Up to six attempts per file (i from 0 to 5), waiting one second after each failure.
            ' Setting i to tries ends the loop once a delete succeeds.
            For i As Integer = 0 To tries
                Try
                    ' Clearing the attributes lets read-only files be deleted.
                    File.SetAttributes(files(index), FileAttributes.Normal)
                    File.Delete(files(index))
                    i = tries
                Catch ex As Exception
                    Thread.Sleep(sleeptime)
                End Try
            Next
        Next

        ' Directories.
        For Each folder As String In Directory.GetDirectories(path)
            DeleteFilesAndFoldersRecursively(folder)
        Next

        ' Wait and delete.
        Thread.Sleep(1) ' fix for "access is denied." exception
        Try
            Directory.Delete(path)
        Catch ex As Exception
            GestionApplication.EcritLog(ex.Message)
        End Try
    End Sub

End Class

Public Class ApplicationLauncher
    ''' <summary>
    ''' Declared WithEvents to hold the prerequisite download dialog; CheckUpdates uses local
    ''' variables of the same name that hide this field.
    ''' </summary>
    Friend WithEvents AsyncDownloader As Telechargement

    Public Sub RunApplication()
        GestionApplication.EcritLog("Verification des mises a jours")

        'verifie si l'application a le droit d'ecriture
        Try
            GestionApplication.EcritLog("J'essaie d'ecrire sur le dossier Caltalin")
            ' The file is overwritten, not appended, so the single line read back must be exactly
            ' "test". On a mismatch the method returns without any update check.
            Dim path As String = FileManager.GetApplicationPath() & "/" & "test.txt"
            Dim strW As New System.IO.StreamWriter(path, False)
            strW.WriteLine("test")
            strW.Close()

            Dim streamR As New System.IO.StreamReader(path)
            If streamR.ReadLine() = "test" Then
                GestionApplication.EcritLog("L'ecriture a réussi")
            Else
                Return
            End If
            streamR.Close()


        Catch ex As Exception
            GestionApplication.EcritLog("Il n'y pas de droits d'access")
            ' End terminates the whole process after the message, so the remaining lines of this
            ' Catch do not run.
            FunctionsApplication.MsgBox("Vous devez d’abord demander les droits d’écriture dans le dossier " & FileManager.GetApplicationPath() & ", et seulement après vous pourrez démarrer cette application.", MsgBoxStyle.OkOnly)
            End
            If Not IsPrerequisteInstalled() Then
                FunctionsApplication.MsgBox(MessagesManager.GetMessage(Message.errorSqlInstall), MsgBoxStyle.OkOnly)
                End
            End If
            Return
        End Try

        'verifie si il y aune MAJ sur le serveur + envoi les info a la page LauncherHomeViewModel 
        Try
            ' CheckApplication logs its own errors; this catch logs the full exception text of
            ' anything that still escapes.
            CheckApplication()
        Catch ex As Exception
            GestionApplication.EcritLog(ex.ToString())
        End Try
    End Sub

    Private Sub CheckApplication()
        Try

            ' Restoration and the update checks run only when SQL Compact is already present.
            ' Otherwise the prerequisite dialog is the only step taken.
            If CheckPrerequistes() Then
                RestaurationCaltalin.RestaurerApresMAJ()
                CheckUpdates()
            End If
        Catch ex As Exception
            GestionApplication.EcritLog(ex.Message)
        End Try
    End Sub

    Private Function CheckPrerequistes() As Boolean
        If Not IsPrerequisteInstalled() Then

            GestionApplication.EcritLog("sqlce n'est pas installe")
            AsyncDownloader = New TelechargementPrerequistes()

            ' The dialog is modal, and the method returns False whatever the dialog's outcome, so
            ' the update checks do not run in this call.
            AsyncDownloader.ShowDialog()
            Return False
        Else
            Return True
        End If
    End Function

    Private Function IsPrerequisteInstalled() As Boolean
        Dim prerequistes As IPrerequisite

        ' The choice follows the operating system's bitness, not the running process's bitness.
        If Environment.Is64BitOperatingSystem() Then
            GestionApplication.EcritLog("64 bits")
            prerequistes = New Sql64CompactPrerequisite()
        Else
            GestionApplication.EcritLog("32 bits")
            prerequistes = New Sql32CompactPrerequisite()
        End If

        GestionApplication.EcritLog("Verifie l'installation de sqlce")
        Return prerequistes.CheckIfInstalled()
    End Function

    ''' <summary>
    ''' For an installed Caltalin, a local update archive takes priority over a server update, and
    ''' Caltalin is launched directly only when neither exists. When it is not installed, a local
    ''' setup is extracted first, and the server check can still run afterwards in the same call. If
    ''' the server reports an update but no setup is available there, RunError is called.
    ''' </summary>
    Private Sub CheckUpdates()
        Dim versionController As New Application.VersionController(ApplicationType.Caltalin)

        If versionController.IsApplicationInstalled() Then
            GestionApplication.EcritLog("Caltalin est déjà installé")
            If versionController.IsLocalUpdateAvailable() Then
                GestionApplication.EcritLog("Il y a une MAJ locale disponible")
                Dim decompresser As New TelechargementArchive()
                decompresser.ShowDialog()
            Else
                If versionController.IsUpdateAvailable() Then
                    GestionApplication.EcritLog("Il y a une MAJ disponible")

                    Dim AsyncDownloader As VerifierMAJ
                    AsyncDownloader = New VerifierMAJ()
                    AsyncDownloader.ShowDialog()
                Else
                    GestionApplication.EcritLog("Il n'y a pas de la MAJ disponible")
                    GestionApplication.EcritLog("Je lance caltalin")

                    ApplicationManager.RunCaltalin()
                End If
            End If
        Else

            GestionApplication.EcritLog("Caltalin n'est pas installé")

            If ApplicationManager.IsSetupExists(ApplicationType.Caltalin) Then
                Dim decompresser As New TelechargementArchive()
                decompresser.ShowDialog()
            End If

            If versionController.IsUpdateAvailable() Then
                If versionController.IsCaltalinAvailable() Then
                    GestionApplication.EcritLog("Il y a un setup sur le serveur")

                    Dim AsyncDownloader As TelechargementApplication
                    AsyncDownloader = New TelechargementApplication()
                    AsyncDownloader.ShowDialog()
                Else
                    GestionApplication.EcritLog("Il n'y a pas de setup sur le serveur")
                    ApplicationManager.RunError()
                End If
            End If
        End If
    End Sub
End Class
End Namespace
