' Test fixture standing for the program that Renommer updates: started, it writes its version to
' demarre.txt beside itself.
Imports System.IO
Imports System.Reflection

Module Caltalin
    Sub Main()
        Dim moi = Assembly.GetExecutingAssembly()
        File.WriteAllText(Path.Combine(Path.GetDirectoryName(moi.Location), "demarre.txt"), moi.GetName().Version.ToString())
    End Sub
End Module
