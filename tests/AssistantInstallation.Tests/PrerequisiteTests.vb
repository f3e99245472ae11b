Imports System.IO
Imports AssistantInstallation.Model.Prerequisites
Imports Xunit

''' <summary>
''' Each test gets an empty registry: the advapi32 stand-in keeps HKEY_LOCAL_MACHINE under a fresh
''' folder named by ADVAPI32_REGISTRY.
''' </summary>
Public Class PrerequisiteTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own random, empty registry
    ''' folder.
    ''' </summary>
    Private ReadOnly racine As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private Const Wow As String = "SOFTWARE\Wow6432Node\Microsoft\Microsoft SQL Server Compact Edition\v3.5\FRA"

    Public Sub New()
        Environment.SetEnvironmentVariable("ADVAPI32_REGISTRY", racine)
    End Sub

    Private Sub Ecrire(cle As String, nom As String, valeur As String)
        Dim dossier = Path.Combine(racine, "HKEY_LOCAL_MACHINE", cle.Replace("\", "/"))
        Directory.CreateDirectory(dossier)
        ' A value is stored as "1", a line feed, then the text, in the same file layout that
        ' AssistantTests reads back.
        File.WriteAllText(Path.Combine(dossier, nom), "1" & vbLf & valeur)
    End Sub

    <Fact>
    Public Sub Sql32_CountsOnlyTheExactVersion()
        ' 3.5.5692.0 is not the version sought, so the check fails even though the key exists.
        Ecrire("SOFTWARE\Microsoft\Microsoft SQL Server Compact Edition\v3.5\FRA", "DesktopRuntimeVersion", "3.5.5692.0")
        Assert.False(New Sql32CompactPrerequisite().CheckIfInstalled())
        ' The exact version under ENU is enough, so the check is not tied to the FRA key.
        Ecrire("SOFTWARE\Microsoft\Microsoft SQL Server Compact Edition\v3.5\ENU", "DesktopRuntimeVersion", "3.5.8080.0")
        Assert.True(New Sql32CompactPrerequisite().CheckIfInstalled())
    End Sub

    <Fact>
    Public Sub Sql64_With32BitOnly_IsMissingAndAsksFor64BitOnly()
        ' Only the 32-bit value is present, so the check fails and the download list holds the x64
        ' package alone.
        Ecrire(Wow, "DesktopRuntimeVersion", "3.5.8080.0")
        Dim prerequis As New Sql64CompactPrerequisite()
        Assert.False(prerequis.CheckIfInstalled())
        Assert.Equal({"SSCERuntime_x64-FRA.msi"}, prerequis.GetDownloadName())
    End Sub

    <Fact>
    Public Sub Sql64_WithBoth_IsInstalled()
        Ecrire(Wow, "DesktopRuntimeVersion", "3.5.8080.0")
        Ecrire(Wow, "DesktopRuntimeVersion_x64", "3.5.8080.0")
        Assert.True(New Sql64CompactPrerequisite().CheckIfInstalled())
    End Sub
End Class
