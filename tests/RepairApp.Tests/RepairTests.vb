Imports System.IO
Imports Xunit

''' <summary>
''' Runs RepairApp.exe as the user starts it, on a fake Program Files folder, under the X display
''' that the test run provides (the success box is closed with xdotool).
''' </summary>
Public Class RepairTests

    ''' <summary>
    ''' Builds a temporary root holding an outdated install: files that the repair must replace or
    ''' remove, plus AssistantInstallation.exe and Ionic.Zip.dll, whose content must survive.
    ''' </summary>
    Private Shared Function NewProgramFolder(withTemp As Boolean) As String
        Dim root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        ' The path ends in a slash, so file and folder names are appended directly.
        Dim prog As String = root & "/SOLVIVIA Innovation/Caltalin/"
        Directory.CreateDirectory(prog & "plugins")
        Directory.CreateDirectory(prog & "ApplicationOld")
        ' Without the temp folder, the repair must create it before writing its log.
        If withTemp Then Directory.CreateDirectory(prog & "temp")
        File.WriteAllText(prog & "version.txt", "old")
        File.WriteAllText(prog & "plugins/p.txt", "old")
        File.WriteAllText(prog & "ApplicationOld/stale.txt", "old")
        File.WriteAllText(prog & "AssistantInstallation.exe", "kept")
        File.WriteAllText(prog & "Ionic.Zip.dll", "kept")
        ' The log path names the folder in another casing: on this file system it needs its own name.
        Process.Start("ln", "-s ""SOLVIVIA Innovation"" """ & root & "/Solvivia Innovation""").WaitForExit()
        ' The root is returned, not the program folder, because RunRepair hands it over as
        ' ProgramFiles(x86).
        Return root
    End Function

    Private Shared Sub RunRepair(root As String)
        ' UseShellExecute must be False for the EnvironmentVariables set below to reach the
        ' process.
        Dim info As New ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RepairApp.exe")) With {.UseShellExecute = False}
        ' The repair reaches the fake install only through this variable.
        info.EnvironmentVariables("ProgramFiles(x86)") = root
        ' MONO_IOMAP set to all makes Mono map path casing and backslashes onto the file system.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(info)
            ' The process gets up to sixty one-second waits; once ApplicationOld is gone, each
            ' second without exit sends Return through xdotool to close the success box.
            For i As Integer = 1 To 60
                If p.WaitForExit(1000) Then Exit For
                If Not Directory.Exists(root & "/SOLVIVIA Innovation/Caltalin/ApplicationOld") Then
                    Process.Start("xdotool", "key Return").WaitForExit()
                End If
            Next
            ' A process still running after sixty seconds fails the test.
            Assert.True(p.HasExited, "the success box was not shown or not closed")
        End Using
    End Sub

    <Fact>
    Public Sub RepairInstallsThePackageAndKeepsTheToolsOwnFiles()
        Dim root As String = NewProgramFolder(True)
        RunRepair(root)
        Dim prog As String = root & "/SOLVIVIA Innovation/Caltalin/"
        ' version.txt must be replaced by the package's copy, text ending in a line feed.
        Assert.Equal("placeholder" & vbLf, File.ReadAllText(prog & "version.txt"))
        Assert.True(File.Exists(prog & "Donnees/lisezmoi.txt"))
        ' The old plugins folder must be removed, not merged with the package.
        Assert.False(Directory.Exists(prog & "plugins"))
        Assert.Equal("kept", File.ReadAllText(prog & "AssistantInstallation.exe"))
        Assert.Equal("kept", File.ReadAllText(prog & "Ionic.Zip.dll"))
        Assert.False(Directory.Exists(prog & "ApplicationOld"))
        ' Neither the old backup nor a working ApplicationTemp folder may be left behind.
        Assert.False(Directory.Exists(prog & "ApplicationTemp"))
        ' The success message must be written to the log in temp.
        Assert.Contains("L'application est installé", File.ReadAllText(prog & "temp/err.txt"))
    End Sub

    <Fact>
    Public Sub RepairWithoutTempFolderCreatesItAndWritesTheLog()
        Dim root As String = NewProgramFolder(False)
        RunRepair(root)
        Dim prog As String = root & "/SOLVIVIA Innovation/Caltalin/"
        Assert.True(File.Exists(prog & "Donnees/lisezmoi.txt"))
        ' The repair must have created the temp folder that held no log before.
        Assert.True(Directory.Exists(prog & "temp"))
        Assert.Contains("L'application est installé", File.ReadAllText(prog & "temp/err.txt"))
    End Sub
End Class
