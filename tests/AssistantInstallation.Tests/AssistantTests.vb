Imports System.IO
Imports Xunit

''' <summary>
''' Runs AssistantInstallation.exe as the installer host's commit step starts it, from a program folder
''' whose temp/ holds the runtime packages (the SQL CE installer stand-ins), on an empty registry.
''' </summary>
Public Class AssistantTests

    <Fact>
    Public Sub ExeInstallsTheMissingRuntimeThenDoesNothingMore()
        Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
        Dim paquets As String = Path.GetFullPath(Path.Combine(bin, "..", "..", "..", "..", "..", "stubs", "SqlCeRuntimeInstaller", "bin", New DirectoryInfo(bin).Parent.Name, "net48"))
        Dim dossier As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Dim registre As String = dossier & "-registre"
        Directory.CreateDirectory(dossier & "/temp")
        For Each f In {"AssistantInstallation.exe", "AssistantInstallation.exe.config", "DotNetZip.dll"}
            File.Copy(Path.Combine(bin, f), Path.Combine(dossier, f))
        Next
        For Each f In Directory.GetFiles(paquets, "*.msi")
            File.Copy(f, Path.Combine(dossier, "temp", Path.GetFileName(f)))
        Next
        Dim cle As String = registre & "/HKEY_LOCAL_MACHINE/SOFTWARE/" & If(Environment.Is64BitOperatingSystem, "Wow6432Node/", "") & "Microsoft/Microsoft SQL Server Compact Edition/v3.5/FRA/"

        ' The first run installs the runtime and shows a result box, which Lancer closes by
        ' pressing Return.
        Assert.True(Lancer(dossier, registre, True), "the result box was not shown or not closed")
        ' EndsWith and TrimEnd are needed because a value file starts with its type line and may
        ' end with a null terminator.
        Assert.EndsWith("3.5.8080.0", File.ReadAllText(cle & "DesktopRuntimeVersion").TrimEnd(ChrW(0)))
        If Environment.Is64BitOperatingSystem Then
            Assert.EndsWith("3.5.8080.0", File.ReadAllText(cle & "DesktopRuntimeVersion_x64").TrimEnd(ChrW(0)))
        End If
        ' Installed now: the exe ends at once, with no box to close.
        Assert.True(Lancer(dossier, registre, False))
    End Sub

    ''' <summary>
    ''' Polls for up to 60 seconds; when fermerBoite is set, it sends Return through xdotool after
    ''' each second without exit, and it kills the process and returns False on timeout.
    ''' </summary>
    Private Shared Function Lancer(dossier As String, registre As String, fermerBoite As Boolean) As Boolean
        Dim info As New ProcessStartInfo(Path.Combine(dossier, "AssistantInstallation.exe")) With {.UseShellExecute = False, .WorkingDirectory = dossier}
        ' This gives the child process the test's own registry folder instead of the machine's.
        info.EnvironmentVariables("ADVAPI32_REGISTRY") = registre
        Using p As Process = Process.Start(info)
            For i As Integer = 1 To 60
                If p.WaitForExit(1000) Then Return True
                If fermerBoite Then Process.Start("xdotool", "key Return").WaitForExit()
            Next
            p.Kill()
            Return False
        End Using
    End Function
End Class
