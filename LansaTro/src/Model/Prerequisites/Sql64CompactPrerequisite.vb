Imports LansaTro.Services

Namespace Model.Prerequisites
''' <summary>
''' On 64-bit Windows the prerequisite needs both a 32-bit part (DesktopRuntimeVersion) and a 64-bit
''' part (DesktopRuntimeVersion_x64), and both are looked up under the keys from GetSqlCe64Path.
''' </summary>
Public Class Sql64CompactPrerequisite
    Implements IPrerequisite

    Public Function CheckIfInstalled() As Boolean Implements IPrerequisite.CheckIfInstalled
        If IsWindows64Sql32BitsInstalled() And IsWindows64Sql64BitsInstalled() Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function GetDownloadName() As String() Implements IPrerequisite.GetDownloadName
        Dim res() As String
        ' The 32-bit installer is listed first when it is missing. The 64-bit installer is listed
        ' in every case, even when already present.
        If Not IsWindows64Sql32BitsInstalled() Then
            res = New String() {FileManager.GetDownloadName32(), FileManager.GetDownloadName64()}
        Else
            res = New String() {FileManager.GetDownloadName64}
        End If
        Return res
    End Function

    Public Function InstallPrerequisite() As Boolean Implements IPrerequisite.InstallPrerequisite
        ' Written before any installer runs, so the value is set even if installation fails.
        RegistreManager.WriteRegistreValue(RegistreManager.GetSandifeedPath(), "TalrolinInstallSQL", "OUI")

        Dim talrolinSetupProcess As Process
        ' The 32-bit installer runs first, and only if its file is in the temp folder.
        If Not IsWindows64Sql32BitsInstalled() Then
            If IO.File.Exists(FileManager.GetRepTemp() & FileManager.GetDownloadName32()) Then
                talrolinSetupProcess = Process.Start(FileManager.GetRepTemp & FileManager.GetDownloadName32())
                talrolinSetupProcess.WaitForExit()
                talrolinSetupProcess.Close()
            End If
        End If
        ' The 64-bit installer runs only once the 32-bit part reads as installed, so a failed or
        ' skipped 32-bit install also skips it.
        If IsWindows64Sql32BitsInstalled() Then
            If IO.File.Exists(FileManager.GetRepTemp() & FileManager.GetDownloadName64()) Then
                talrolinSetupProcess = Process.Start(FileManager.GetRepTemp & FileManager.GetDownloadName64())
                talrolinSetupProcess.WaitForExit()
                talrolinSetupProcess.Close()
            End If
        End If
        ' Both parts must read as installed; no installer's exit code is consulted.
        If CheckIfInstalled() Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Shared Function IsWindows64Sql32BitsInstalled() As Boolean
        Dim Value As String
        Dim ValueName As String = "DesktopRuntimeVersion"
        For Each key As String In RegistreManager.GetSqlCe64Path()
            Value = RegistreManager.ReadRegistreValue(&H80000002, key, ValueName)
            If Value = "3.5.8080.0" Then
                Return True
            End If
        Next

        Return False
    End Function
    Private Shared Function IsWindows64Sql64BitsInstalled() As Boolean
        Dim Value As String
        ' Uses the same keys and version string as the 32-bit check; only the value name differs.
        Dim ValueName As String = "DesktopRuntimeVersion_x64"
        For Each key As String In RegistreManager.GetSqlCe64Path()
            Value = RegistreManager.ReadRegistreValue(&H80000002, key, ValueName)
            If Value = "3.5.8080.0" Then
                Return True
            End If
        Next

        Return False
    End Function

End Class
End Namespace
