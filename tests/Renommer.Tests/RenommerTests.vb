Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Threading.Tasks
Imports Renommer
Imports Renommer.Services.Connexion
Imports Xunit

Public Class RenommerTests
    ''' <summary>
    ''' Flags for the private Shared members of RenommerApplication that these tests reach through
    ''' reflection.
    ''' </summary>
    Private Shared ReadOnly Prive As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Static

    Private Shared Function MoveFolder(source As String, destination As String) As Boolean
        ' MoveFolder reads the Shared applicationName field, so it is set before each call; a file
        ' of that name is still expected to be moved.
        GetType(RenommerApplication).GetField("applicationName", Prive).SetValue(Nothing, "Caltalin.exe")
        ' Invoke returns Object, which the function converts to its Boolean result.
        Return GetType(RenommerApplication).GetMethod("MoveFolder", Prive).Invoke(Nothing, {source, destination})
    End Function

    Private Shared Function Dossier() As String
        ' Each call makes a fresh randomly named folder under the temp path, so the tests share no
        ' files.
        Dim d = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(d)
        Return d
    End Function

    Private Shared Function Noms(d As String) As String()
        ' Only the names are kept, sorted ordinally, so upper-case names come first: Caltalin.exe
        ' sorts before a.dll in the expected arrays.
        Return Directory.GetFileSystemEntries(d).Select(AddressOf Path.GetFileName).OrderBy(Function(n) n, StringComparer.Ordinal).ToArray()
    End Function

    <Fact>
    Public Sub MoveFolder_KeepsExcludedFilesAndFolders_MovesTheRest()
        Dim racine = Dossier(), ancien = Dossier()
        ' The entries cover both cases: a.dll, Caltalin.exe and plugins must move, while
        ' Ionic.Zip.dll, MAJCALTALIN.ZIP, Temp, ApplicationOld and renommerapplication must stay.
        For Each f In {"a.dll", "Ionic.Zip.dll", "MAJCALTALIN.ZIP", "Caltalin.exe", "plugins/p.txt", "Temp/err.txt", "ApplicationOld/x.txt", "renommerapplication/Renommer.exe"}
            ' The parent folder is created first so that nested entries such as plugins/p.txt can
            ' be written.
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(racine, f)))
            File.WriteAllText(Path.Combine(racine, f), f)
        Next

        ' The source is given with a trailing slash, and MoveFolder must report true once it has
        ' moved the rest.
        Assert.True(MoveFolder(racine & "/", ancien))

        Assert.Equal({"Caltalin.exe", "a.dll", "plugins"}, Noms(ancien))
        ' The plugins folder moves whole, with its content.
        Assert.True(File.Exists(Path.Combine(ancien, "plugins", "p.txt")))
        Assert.Equal({"ApplicationOld", "Ionic.Zip.dll", "MAJCALTALIN.ZIP", "Temp", "renommerapplication"}, Noms(racine))
    End Sub

    <Fact>
    Public Sub MoveFolder_SourceWithoutFiles_FailsAndMovesNothing()
        Dim racine = Dossier(), ancien = Dossier()
        Directory.CreateDirectory(Path.Combine(racine, "plugins"))

        ' With no file to move, MoveFolder returns false and leaves even the movable plugins
        ' folder in place.
        Assert.False(MoveFolder(racine & "/", ancien))
        Assert.True(Directory.Exists(Path.Combine(racine, "plugins")))
        Assert.Empty(Noms(ancien))
    End Sub

    ''' <summary>
    ''' The answer must be exactly ok: a single trailing line feed already makes the result false.
    ''' </summary>
    <Theory>
    <InlineData("ok", True)>
    <InlineData("ok" & vbLf, False)>
    Public Sub EcrireFichier_IsTrueOnlyWhenTheServerAnswersExactlyOk(reponse As String, attendu As Boolean)
        ' The file content, journal, must reach the server in the request body.
        Dim fichier = Path.Combine(Dossier(), "err.txt")
        File.WriteAllText(fichier, "journal")
        Dim ecoute As New HttpListener()
        ' The listener receives the request only if HttpUploader sends it to this address and
        ' port.
        ecoute.Prefixes.Add("http://127.0.0.1:8766/")
        ecoute.Start()
        Try
            ' The listener runs on another task so that EcrireFichier can send and await its
            ' answer meanwhile; the task returns the request body for the checks below.
            Dim serveur = Task.Run(Function()
                                       Dim c = ecoute.GetContext()
                                       Dim corps = New StreamReader(c.Request.InputStream).ReadToEnd()
                                       ' The response body is exactly the case's text in UTF-8,
                                       ' with nothing added.
                                       Dim octets = Text.Encoding.UTF8.GetBytes(reponse)
                                       c.Response.OutputStream.Write(octets, 0, octets.Length)
                                       c.Response.Close()
                                       Return corps
                                   End Function)

            Assert.Equal(attendu, New HttpUploader().EcrireFichier(fichier, "clients/LogInstallation", "Installation.txt"))
            ' Wait returns false after five seconds if the task has not finished, which fails the
            ' test.
            Assert.True(serveur.Wait(5000))
            Assert.Contains("journal", serveur.Result)
            ' The folder path must appear with a trailing slash.
            Assert.Contains("clients/LogInstallation/", serveur.Result)
        Finally
            ' Closing the listener frees the port for the next case, even when an assertion fails.
            ecoute.Close()
        End Try
    End Sub
End Class
