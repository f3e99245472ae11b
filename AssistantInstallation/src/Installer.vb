' Runs as a setup custom action. After install it clears a folder through the shared services and
' extracts the application archive found beside the program. Only if that extraction reports
' success does it replace the desktop and Start-menu links. After uninstall it clears the same
' folder and removes the links. Once the install is committed it starts the assistant executable.
' Every path starts from GetApplicationPath, so the archives, the executables and the assistant
' are all looked up in that one directory.
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.IO
Imports AssistantInstallation.Services

''' <summary>
''' RunInstaller(True) lets setup tooling find this class and call its overrides.
''' </summary>
<RunInstaller(True)>
Public Class Installer
    Inherits System.Configuration.Install.Installer
    Protected Overrides Sub OnAfterInstall(savedState As IDictionary)
        MyBase.OnAfterInstall(savedState)
        Services.Services.NettoyerDossier()
        ' Links are changed only after a successful extraction. If neither archive exists, the old
        ' links stay untouched.
        If DesarchiverAplication() Then
            DeleteIcons()
            CreateShortcuts()
        End If
    End Sub
    Protected Overrides Sub OnAfterUninstall(savedState As IDictionary)
        MyBase.OnAfterUninstall(savedState)
        Services.Services.NettoyerDossier()
        DeleteIcons()
    End Sub
    
    ''' <summary>
    ''' Tries the test archive first, then the regular one, and returns the result of the first one
    ''' that exists. If both exist, only the test archive is extracted; if neither does, the result
    ''' is False. No return type is declared, so the value comes back as an Object that callers
    ''' treat as a Boolean.
    ''' </summary>
    Private Shared Function DesarchiverAplication()
        Dim CurrentProgramPath As String = Services.Services.GetApplicationPath()
        For Each ZipName As String In {"/majsandifeedtest.zip", "/majsandifeed.zip"}
            If File.Exists(CurrentProgramPath & ZipName) Then
                Return Services.Services.ExtractArchive(CurrentProgramPath & ZipName, CurrentProgramPath)
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Builds the link through the late-bound WScript.Shell COM object held in the untyped
    ''' variable. Any exception is caught and dropped, so the caller gets no sign that the link was
    ''' not written.
    ''' </summary>
    Public Shared Sub Create_ShortCut(TargetPath As String, ShortCutPath As String, ShortCutname As String, Optional WorkPath As String = "", Optional Window_Style As Integer = 0, Optional IconNum As Integer = 0)
        Dim shortcut

        Try
            ' Create a New Shortcut
            shortcut = CreateObject("WScript.Shell").CreateShortcut(ShortCutPath & "\" & ShortCutname & ".lnk")
            ' Set the Properties
            shortcut.TargetPath = TargetPath
            shortcut.WindowStyle = 1
            ' IconLocation takes "path,index". With IconNum 0, this uses the first icon embedded
            ' in the target executable.
            shortcut.IconLocation() = TargetPath & "," & IconNum

            ' Write the Shortcut
            shortcut.Save()

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' For each executable present, makes one link on the all-users desktop and one in a vendor
    ''' subfolder of the current user's Start menu. A name containing "test" gets a distinct display
    ''' name, and its folder name is the regular one plus "Test". These are the same names and
    ''' folders that DeleteIcons removes.
    ''' </summary>
    Private Shared Sub CreateShortcuts()

        Dim CurrentProgramPath As String = Services.Services.GetApplicationPath()
        For Each progname In {"/SandifeedTest.exe", "/Sandifeed.exe"}
            If File.Exists(CurrentProgramPath & progname) Then
                Dim programName = "Sandifeed"
                Dim programSection = "Sandifeed"
                If LCase(progname).Contains("test") Then
                    programName = programName + " - Version de test"
                    programSection = programSection + "Test"
                End If
                'Raccourci sur le bureau
                Create_ShortCut(CurrentProgramPath & progname, Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory), programName, "", 0, 0)

                'Raccourci dans le menu Démarrer
                Dim commonPrograms = Environment.GetFolderPath(Environment.SpecialFolder.Programs) & "/SOLVIVIA Innovation/"
                Dim pathPrograms = commonPrograms & programSection & "/"
                If Not Directory.Exists(commonPrograms) Then
                    Directory.CreateDirectory(commonPrograms)
                End If
                If Not Directory.Exists(pathPrograms) Then
                    Directory.CreateDirectory(pathPrograms)
                End If
                Create_ShortCut(CurrentProgramPath & progname, pathPrograms, programName, "", 0, 0)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Deletes .appref-ms and .LNK links for each known name from both the user and the common
    ''' desktop, then the two program folders. Dir returns an empty string for a missing file, which
    ''' guards each delete. Each delete has its own Try, so one failure does not stop the rest. The
    ''' .LNK check matches the .lnk files made by Create_ShortCut because Windows file names ignore
    ''' case.
    ''' </summary>
    Private Shared Sub DeleteIcons()


        For Each Repertoire In {Environment.GetFolderPath(Environment.SpecialFolder.Desktop), Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory)}
            For Each Names In {"Sandifeed", "Sandifeed - Version de test", "Vigafeed", "Ration"}
                Try
                    If Dir(Repertoire & "\" & Names & ".appref-ms") <> "" Then
                        File.Delete(Repertoire & "\" & Names & ".appref-ms")
                    End If
                Catch ex As Exception

                End Try

                Try
                    If Dir(Repertoire & "\" & Names & ".LNK") <> "" Then
                        File.Delete(Repertoire & "\" & Names & ".LNK")
                    End If
                Catch ex As Exception

                End Try

            Next
        Next
        ' These recursive folder deletes are outside any Try, so a failure here propagates to the
        ' install or uninstall step.
        For Each Repertoire In {Environment.GetFolderPath(Environment.SpecialFolder.Programs)}
            If Directory.Exists(Repertoire & "\SOLVIVIA Innovation\Sandifeed") Then
                Directory.Delete(Repertoire & "\SOLVIVIA Innovation\Sandifeed", True)
            End If
            If Directory.Exists(Repertoire & "\SOLVIVIA Innovation\SandifeedTest") Then
                Directory.Delete(Repertoire & "\SOLVIVIA Innovation\SandifeedTest", True)
            End If
        Next

    End Sub
    ''' <summary>
    ''' Runs only after the whole transaction has committed. A failure to start the assistant is
    ''' shown in a message box instead of failing the install.
    ''' </summary>
    Protected Overrides Sub OnCommitted(savedState As IDictionary)
        MyBase.OnCommitted(savedState)
        Try
            Dim path As String = Services.Services.GetApplicationPath()
            Dim newProcess As Process = Process.Start(path & "\AssistantInstallation.exe")
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
End Class
