Imports LansaTro.Services

Namespace Model.Prerequisites
''' <summary>
''' Checks for and installs the 32-bit runtime prerequisite, which is detected through the registry
''' value DesktopRuntimeVersion.
''' </summary>
Public Class Sql32CompactPrerequisite
    Implements IPrerequisite

    Public Function CheckIfInstalled() As Boolean Implements IPrerequisite.CheckIfInstalled
        If IsV35Installed() Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Function GetDownloadName() As String() Implements IPrerequisite.GetDownloadName
        Return New String() {FileManager.GetDownloadName32}
    End Function

    Public Function InstallPrerequisite() As Boolean Implements IPrerequisite.InstallPrerequisite
        ' Runs the installer already placed in the temp folder and blocks until it exits. Success
        ' is judged by rereading the registry, not by the exit code.
        Dim talrolinSetupProcess As Process = Process.Start(FileManager.GetRepTemp() & GetDownloadName()(0))
        talrolinSetupProcess.WaitForExit()
        talrolinSetupProcess.Close()
        If CheckIfInstalled() Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Shared Function IsV35Installed() As Boolean
        Dim Value As String
        Dim ValueName As String = "DesktopRuntimeVersion"
        For Each key As String In RegistreManager.GetSqlCe32Path()
            Value = RegistreManager.ReadRegistreValue(&H80000002, key, ValueName)
            ' Only this exact version string counts, so any other build reads as not installed.
            ' Each key from GetSqlCe32Path is tried in turn.
            If Value = "3.5.8080.0" Then
                Return True
            End If
        Next

        Return False
    End Function


End Class
End Namespace
