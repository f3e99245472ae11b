Imports System.Collections
Imports System.IO
Imports Xunit

Public Class InstallerTests
    ''' <summary>
    ''' Mono's Installer.Install does nothing by itself: its installutil calls the steps, as this
    ''' host does.
    ''' </summary>
    Private Class Hote
        Inherits AssistantInstallation.Installer
        Public Sub Installer()
            OnAfterInstall(New Hashtable())
        End Sub
    End Class

    ''' <summary>
    ''' With both archives beside the exe, only the test one is extracted.
    ''' </summary>
    <Fact>
    Public Sub AfterInstall_ExtractsTheTestArchiveFirst()
        Dim dossier = Path.GetDirectoryName(GetType(AssistantInstallation.Installer).Assembly.Location)
        For Each nom In {"majsandifeedtest", "majsandifeed"}
            Using zip As New Ionic.Zip.ZipFile(Path.Combine(dossier, nom & ".zip"))
                zip.AddEntry(nom & ".txt", nom)
                zip.Save()
            End Using
        Next
        Try
            Call New Hote().Installer()
            Assert.True(File.Exists(Path.Combine(dossier, "majsandifeedtest.txt")))
            Assert.False(File.Exists(Path.Combine(dossier, "majsandifeed.txt")))
        Finally
            For Each nom In {"majsandifeedtest.zip", "majsandifeed.zip", "majsandifeedtest.txt", "majsandifeed.txt"}
                File.Delete(Path.Combine(dossier, nom))
            Next
        End Try
    End Sub
End Class
