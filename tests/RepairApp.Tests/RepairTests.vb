Imports System.IO
Imports Xunit

Public Class RepairTests
    <Fact>
    Public Sub ExtractAllUnpacksTheEmbeddedPackage()
        Dim dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(dir)
        File.WriteAllBytes(dir & "/maj.zip", RepairApp.My.Resources.majcaltalin)
        RepairApp.ModuleRepair.ExtractAll(dir & "/maj.zip", dir)
        Assert.True(File.Exists(dir & "/version.txt"))
    End Sub
End Class
