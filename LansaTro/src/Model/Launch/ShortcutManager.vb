' Makes sure the application has a shortcut on the desktop and in a Start menu program folder,
' unless it runs in developer mode. CreateNewShortcut handles the desktop first, then the menu.
' Each step finds a target folder and passes it to the two-argument CreateShortCut. That method
' builds the link name from the test-version flag and reads any existing link's target through
' Shell32. If the target lacks the launcher executable name, it recreates the link to point at the
' running assembly. Links are written through late-bound WScript.Shell.
Imports System.IO
Imports System.Reflection
Imports LansaTro.Model.Launch
Imports Shell32

Namespace Model.Launch
Public Class ShortcutManager

    ''' <summary>
    ''' Expands the path to a full one, opens its parent as a Shell namespace and reads the link's
    ''' target path; the link must already exist, which the caller checks first.
    ''' </summary>
    Private Shared Function GetLnkTarget(ByVal lnkPath As String) As String
        Dim shl As New Shell()
        lnkPath = IO.Path.GetFullPath(lnkPath)
        Dim dir As Folder = shl.NameSpace(IO.Path.GetDirectoryName(lnkPath))
        Dim itm As FolderItem = dir.Items().Item(IO.Path.GetFileName(lnkPath))
        Dim lnk As ShellLinkObject = CType(itm.GetLink, ShellLinkObject)
        Return lnk.Target.Path
    End Function

    ''' <summary>
    ''' Writes ShortCutPath\ShortCutName.lnk aimed at TargetName with window style 1, and returns
    ''' False instead of throwing if the COM call fails.
    ''' </summary>
    Private Shared Function CreateShortCut(ByVal TargetName As String, ByVal ShortCutPath As String, ByVal ShortCutName As String) As Boolean

        Try
            Dim Shell As Object = CreateObject("WScript.Shell")
            Dim MyShortcut As Object = Shell.CreateShortcut(ShortCutPath & "\" & ShortCutName & ".lnk")
            MyShortcut.TargetPath = TargetName
            MyShortcut.WindowStyle = 1
            MyShortcut.Save()

            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function

    Private Shared Sub ChangeIcon(ByVal cheminIco As String, ByVal ShortCutPath As String, ByVal ShortCutName As String)
        Dim shellObject, fromShortCutPathNamespace, fromShortCutPathParseName, fromShortCutPathLink
        shellObject = CreateObject("Shell.Application")
        fromShortCutPathNamespace = shellObject.NameSpace(ShortCutPath)
        fromShortCutPathParseName = fromShortCutPathNamespace.ParseName(ShortCutName & ".lnk")
        fromShortCutPathLink = fromShortCutPathParseName.GetLink()
        If IO.File.Exists("/Images/" & cheminIco & "/icon.ico") Then
            fromShortCutPathLink.IconLocation = IO.Path.GetFullPath("/Images/" & cheminIco & "/icon.ico")
        End If

        fromShortCutPathLink.Save()
    End Sub

    Shared Sub CreateNewShortcut()
        ' Developer mode returns before either folder is touched.
        If ApplicationManager.IsDeveloperMode() Then
            Return
        End If
        CreateDesctopShortcut()
        CreateMenuShortcut()
    End Sub

    Private Shared Sub CreateDesctopShortcut()
        Dim desktopPath As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Desktop)
        CreateShortCut(desktopPath, 16)
    End Sub

    ''' <summary>
    ''' The per-user Programs folder is tried before the all-users one; if the subfolder exists in
    ''' neither, no menu shortcut is made.
    ''' </summary>
    Private Shared Sub CreateMenuShortcut()
        Dim menuPath As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Programs)
        Dim path As String = "/SOLVIVIA Innovation/Sandifeed"
        If ApplicationManager.IsTestVersion() Then
            ' A test version looks for a folder whose name ends in "test".
            path += "test"
        End If
        Dim fullMenuPath As String = menuPath + path
        If Directory.Exists(fullMenuPath) Then
            CreateShortCut(fullMenuPath, 2)
        Else
            menuPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonPrograms)
            fullMenuPath = menuPath + path
            If Directory.Exists(fullMenuPath) Then
                CreateShortCut(fullMenuPath, 22)
            End If

        End If
    End Sub

    Private Shared Sub CreateShortCut(ByVal shortcutPath As String, ByVal folder As Integer)
        Dim icoFolder As String = ""

        Select Case ApplicationManager.GetApplicationName()
            Case "sandifeed"
                icoFolder = "sandifeed"
            Case "vigafeed"
                icoFolder = "vigafeed"
            Case "ration"
                icoFolder = "sandifeed"
            Case Else
                icoFolder = "sandifeed"

        End Select

        ' Any failure below, including reading an existing link, ends silently and leaves whatever
        ' link is there unchanged.
        Try

            Dim strTestAppendix As String = ""

            If ApplicationManager.IsTestVersion() Then
                strTestAppendix = " - Version de test"
            End If

            ' The test appendix makes the link name differ from the normal one.
            Dim shortcutName As String = "Sandifeed" & strTestAppendix

            Dim lnkPath As String = shortcutPath & "\" & shortcutName & ".lnk"
            Dim target As String = ""
            ' With no existing link, target stays empty, so the check below always fails and a new
            ' link is created.
            If File.Exists(lnkPath) Then target = GetLnkTarget(lnkPath)

            'Si ce n'est pas le bon chemin, on supprime
            If Not target.Contains("SandifeedLanceur.exe") Then

                If File.Exists(lnkPath) Then
                    ' The stale link is deleted before a new one is written under the same name.
                    File.Delete(lnkPath)
                End If

                Dim asm As Reflection.Assembly
                asm = System.Reflection.Assembly.GetExecutingAssembly
                ' Using the executing assembly's location makes the link point at whichever
                ' executable is running this code.
                Dim appPath As String = asm.Location

                CreateShortCut(appPath, shortcutPath, shortcutName)

            End If


        Catch ex As Exception

        End Try

    End Sub

End Class
End Namespace
