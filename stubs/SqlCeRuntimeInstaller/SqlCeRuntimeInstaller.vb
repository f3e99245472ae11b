' Stand-in for the SQL Server Compact 3.5 runtime installers (SSCERuntime_x86-FRA.msi, SSCERuntime_x64-FRA.msi): records its version in the registry.
Module SqlCeRuntimeInstaller
    Private Declare Function RegCreateKeyEx Lib "advapi32" Alias "RegCreateKeyExA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal reserved As Integer, ByVal lpClass As String, ByVal dwOptions As Integer, ByVal samDesired As Integer, ByVal lpSecurityAttributes As IntPtr, ByRef phkResult As Integer, ByRef lpdwDisposition As Integer) As Integer
    Private Declare Function RegSetValueEx Lib "advapi32" Alias "RegSetValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal reserved As Integer, ByVal dwType As Integer, ByVal lpData As String, ByVal cbData As Integer) As Integer
    Private Declare Function RegCloseKey Lib "advapi32" (ByVal hKey As Integer) As Integer
    Private Const HKEY_LOCAL_MACHINE As Integer = &H80000002
    Private Const REG_SZ As Integer = 1

    ''' <summary>
    ''' The package is told by the name it was started under: x86 or x64, and its language after
    ''' the dash. A 32-bit package on 64-bit Windows lands in the Wow6432Node view, and the x64 one
    ''' records DesktopRuntimeVersion_x64 beside it. Returns 0 on success, else the registry error.
    ''' </summary>
    Function Main() As Integer
        Dim nom As String = IO.Path.GetFileNameWithoutExtension(Environment.GetCommandLineArgs()(0))
        Dim langue As String = If(nom.Contains("-"), nom.Substring(nom.LastIndexOf("-") + 1), "ENU")
        Dim x64 As Boolean = nom.ToLower().Contains("x64")
        Dim cle As String = "SOFTWARE\" & If(Environment.Is64BitOperatingSystem, "Wow6432Node\", "") & "Microsoft\Microsoft SQL Server Compact Edition\v3.5\" & langue
        Dim valeur As String = "DesktopRuntimeVersion" & If(x64, "_x64", "")
        Dim version As String = Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
        Dim handle, disposition As Integer
        Dim ret As Integer = RegCreateKeyEx(HKEY_LOCAL_MACHINE, cle, 0, "", 0, &H2003F, IntPtr.Zero, handle, disposition)
        If ret = 0 Then
            ret = RegSetValueEx(handle, valeur, 0, REG_SZ, version, version.Length + 1)
            RegCloseKey(handle)
        End If
        Console.WriteLine(If(ret = 0, "Installed " & nom & " " & version, "Registry error " & ret))
        Return ret
    End Function
End Module
