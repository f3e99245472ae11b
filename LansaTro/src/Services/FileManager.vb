' Builds the folder and file paths used to install and update the application: the running
' assembly's folder, install folders for each ApplicationType, temporary and old-version folders,
' version and archive file names, and server and desktop locations. Most paths start from
' GetApplicationPath. GetInstallPath, GetTempInstallPath and GetRepTemp create their folder if it
' is missing, so callers can write into it directly. Sandifeed names depend on
' ConfigApplication.Instance.Lornenia and ApplicationManager.IsTestVersion, which gives four
' variants. Renommer names depend only on the test flag, or on nothing at all.
Namespace Services
Public Class FileManager

    ''' <summary>
    ''' Removes the manifest module's file name from the end of the assembly's full location and
    ''' keeps the trailing separator, so C:\App\Prog.exe minus Prog.exe gives C:\App\.
    ''' </summary>
    Public Shared Function GetApplicationPath() As String
        Dim assembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim location As String = Left(assembly.Location, assembly.Location.Length - Len(assembly.ManifestModule.Name))
        Return location
    End Function

    Public Shared Function GetInstallPath(type As ApplicationType) As String
        Dim path As String = GetApplicationPath()
        If Not System.IO.Directory.Exists(path) Then
            IO.Directory.CreateDirectory(path)
        End If
        Select Case type
            Case ApplicationType.Sandifeed
                Return path
            Case ApplicationType.Renommer
                ' Appends with no separator and relies on the trailing separator from
                ' GetApplicationPath, so C:\App\ becomes C:\App\RenommerApplication.
                path &= "RenommerApplication"
                If Not System.IO.Directory.Exists(path) Then
                    IO.Directory.CreateDirectory(path)
                End If
                Return path
        End Select
        ' A type matched by neither case falls back to the application folder.
        Return path
    End Function

    Public Shared Function GetTempInstallPath() As String
        ' The join adds "/" after the trailing backslash, which gives for example
        ' C:\App\/ApplicationTemp.
        Dim path As String = GetApplicationPath() & "/ApplicationTemp"
        If Not System.IO.Directory.Exists(path) Then
            IO.Directory.CreateDirectory(path)
        End If
        Return path
    End Function

    Public Shared Function GetOldVersionPath() As String
        ' Unlike the temporary folder, this folder is not created here.
        Dim path As String = GetApplicationPath() & "/ApplicationOld"
        Return path
    End Function

    Public Shared Function GetApplicationFile(type As ApplicationType) As String
        ' GetInstallPath creates the folder if needed. For an unmatched type the file name is
        ' empty, so the result ends in "/".
        Dim path As String = GetInstallPath(type)
        Return path & "/" & GetApplicationFileName(type)
    End Function

    Public Shared Function GetApplicationRenameFileName() As String
        ' Same text as the Renommer name that GetApplicationFileName returns.
        Return "RenommerApplication.exe"
    End Function

    ''' <summary>
    ''' The name depends on both the Lornenia setting and the test flag. Unmatched types give an
    ''' empty name.
    ''' </summary>
    Public Shared Function GetApplicationFileName(type As ApplicationType) As String
        Select Case type
            Case ApplicationType.Sandifeed
                Dim configApp As ConfigApplication = ConfigApplication.Instance
                If configApp.Lornenia Then
                    If ApplicationManager.IsTestVersion() Then
                        Return "LorneniaTest.exe"
                    Else
                        Return "Lornenia.exe"
                    End If
                Else
                    If ApplicationManager.IsTestVersion() Then
                        Return "SandifeedTest.exe"
                    Else
                        Return "Sandifeed.exe"
                    End If
                End If
            Case ApplicationType.Renommer
                Return "RenommerApplication.exe"
        End Select
        Return ""
    End Function

    Public Shared Function GetRepTemp() As String
        ' Ends with a backslash, so GetVersionFile and GetSqlFile append bare file names to it.
        Dim path As String = GetApplicationPath() & "\temp\"
        If Not System.IO.Directory.Exists(path) Then
            IO.Directory.CreateDirectory(path)
        End If
        Return path
    End Function

    Public Shared Function GetVersionFileName(type As ApplicationType) As String
        Dim name As String = ""
        Select Case type
            Case ApplicationType.Sandifeed
                ' For Sandifeed, the version file name comes from EnvoieMAJApplication, which
                ' receives the test flag. An unmatched type keeps the empty name.
                name = EnvoieMAJApplication.GetVersionName(ApplicationManager.IsTestVersion())
            Case ApplicationType.Renommer
                name = "versionrenommer.txt"
                If ApplicationManager.IsTestVersion() Then name = "versionrenommertest.txt"
        End Select
        Return name
    End Function

    Public Shared Function GetVersionFile(type As ApplicationType) As String
        Return GetRepTemp() & GetVersionFileName(type)
    End Function


    Public Shared Function GetServerArchiveFile(type As ApplicationType) As String
        Return GetServerPath() & GetServerArchiveFileName(type)
    End Function

    ''' <summary>
    ''' Uses the same Lornenia and test split as GetApplicationFileName. An unmatched type gives an
    ''' empty name, so GetServerArchiveFile would return the server folder alone.
    ''' </summary>
    Public Shared Function GetServerArchiveFileName(type As ApplicationType) As String
        Dim name As String = ""
        Select Case type
            Case ApplicationType.Sandifeed
                Dim configApp As ConfigApplication = ConfigApplication.Instance
                If configApp.Lornenia Then
                    name = "majlornenia.zip"
                    If ApplicationManager.IsTestVersion() Then name = "majlorneniatest.zip"
                Else
                    name = "majsandifeed.zip"
                    If ApplicationManager.IsTestVersion() Then name = "majsandifeedtest.zip"
                End If
            Case ApplicationType.Renommer
                name = "majrenommer.zip"
                If ApplicationManager.IsTestVersion() Then name = "majrenommertest.zip"
        End Select
        Return name
    End Function

    Public Shared Function GetSqlFile() As String
        Return GetRepTemp() & "sql.msi"
    End Function

    ''' <summary>
    ''' Installer file names for 32-bit and 64-bit machines.
    ''' </summary>
    Public Shared Function GetDownloadName32() As String
        Return "SSCERuntime_x86-FRA.msi"
    End Function

    Public Shared Function GetDownloadName64() As String
        Return "SSCERuntime_x64-FRA.msi"
    End Function

    Public Shared Function GetLocalUpdatePath() As String
        ' Desktop folder with a trailing "/", so GetLocalUpdateName gives, for example,
        ' ...\Desktop/majsandifeed.zip.
        Return System.Environment.GetFolderPath(Environment.SpecialFolder.Desktop) & "/"
    End Function

    Public Shared Function GetLocalUpdateName(type As ApplicationType) As String
        Return GetLocalUpdatePath() & GetServerArchiveFileName(type)
    End Function


    Public Shared Function GetServerPath() As String
        ' A relative server folder with slashes on both sides, so GetServerArchiveFile gives
        ' /setupsandifeed/majsandifeed.zip.
        Return "/setupsandifeed/"
    End Function


End Class
End Namespace
