' Reads and writes registry values through ANSI Win32 calls declared here, and returns the key
' paths the program looks up: the Sandifeed key, plus the French and English SQL Server Compact
' 3.5 keys under both the 32-bit and 64-bit registry views. ReadRegistreValue opens a key under a
' given hive for reading and queries one value into a fixed 1024-character buffer. It turns
' REG_SZ, REG_EXPAND_SZ and REG_DWORD data into text. WriteRegistreValue writes under
' HKEY_CURRENT_USER, creates the key if it is missing and stores the value as REG_SZ. Once a key
' has been opened, both methods close it on every return path.
Namespace Services
Public Class RegistreManager

    ''' <summary>
    ''' The A aliases take single-byte text in the system code page. The byte counts and buffer
    ''' trimming below depend on that.
    ''' </summary>
    Private Declare Function GetPrivateProfileString Lib "kernel32.dll" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Private Declare Function WritePrivateProfileString Lib "kernel32.dll" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    Private Declare Function RegCloseKey Lib "advapi32" (ByVal hKey As Integer) As Integer
    Private Declare Function RegCreateKeyEx Lib "advapi32" Alias "RegCreateKeyExA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal reserved As Integer, ByVal lpClass As String, ByVal dwOptions As Integer, ByVal samDesired As Integer, ByRef lpSecurityAttributes As SECURITY_ATTRIBUTES, ByRef phkResult As Integer, ByRef lpdwDisposition As Integer) As Integer
    Private Declare Function RegOpenKeyEx Lib "advapi32" Alias "RegOpenKeyExA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal ulOptions As Integer, ByVal samDesired As Integer, ByRef phkResult As Integer) As Integer
    Private Declare Function RegQueryValueEx Lib "advapi32" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData As String, ByRef lpcbData As Integer) As Integer
    Private Declare Function RegSetValueEx Lib "advapi32" Alias "RegSetValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal reserved As Integer, ByVal dwType As Integer, ByVal lpData As String, ByVal cbData As Integer) As Integer

    Private Declare Function FindExecutable Lib "shell32.dll" Alias "FindExecutableA" (ByVal lpFile As String, ByVal lpDirectory As String, ByVal lpResult As String) As Long

    Private Declare Function GetUserName Lib "advapi32.dll" Alias "GetUserNameA" (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer

    Declare Function WNetGetUser Lib "mpr.dll" Alias "WNetGetUserA" (ByVal lpName As String, ByVal lpUserName As String, ByRef lpnLength As Long) As Long

    Private Declare Function GetComputerNameA Lib "kernel32" (ByVal lpBuffer As String, ByVal nSize As Long) As Long

    Private Declare Function WinExec Lib "kernel32.dll" (ByVal lpCmdLine As String) As Long

    Private Const REG_SZ As Integer = 1
    Private Const REG_EXPAND_SZ As Integer = 2
    Private Const REG_DWORD As Integer = 4
    Private Const READ_CONTROL As Integer = &H20000
    Private Const KEY_QUERY_VALUE As Integer = 1
    Private Const KEY_SET_VALUE As Integer = 2
    Private Const KEY_CREATE_SUB_KEY As Integer = 4
    Private Const KEY_ENUMERATE_SUB_KEYS As Integer = 8
    Private Const KEY_NOTIFY As Integer = 16
    Private Const KEY_CREATE_LINK As Integer = 32
    ''' <summary>
    ''' Evaluates to &amp;H20019. The And Not terms clear bits that the Or terms never set.
    ''' </summary>
    Private Const KEY_READ As Integer = ((READ_CONTROL Or KEY_QUERY_VALUE _
                   Or KEY_ENUMERATE_SUB_KEYS Or KEY_NOTIFY) _
                  And (Not KEY_SET_VALUE) _
                  And (Not KEY_CREATE_SUB_KEY))
    ''' <summary>
    ''' Evaluates to &amp;H20006.
    ''' </summary>
    Private Const KEY_WRITE As Integer = ((READ_CONTROL Or KEY_SET_VALUE _
                   Or KEY_CREATE_SUB_KEY) _
                  And (Not KEY_QUERY_VALUE) _
                  And (Not KEY_ENUMERATE_SUB_KEYS) _
                  And (Not KEY_NOTIFY) _
                  And (Not KEY_CREATE_LINK))
    Private Const KEY_EXECUTE As Integer = KEY_READ
    ''' <summary>
    ''' Evaluates to &amp;H2003F, which is READ_CONTROL plus the six key rights.
    ''' </summary>
    Private Const KEY_ALL_ACCESS As Integer = (READ_CONTROL _
                   Or KEY_QUERY_VALUE Or KEY_SET_VALUE _
                   Or KEY_CREATE_SUB_KEY Or KEY_ENUMERATE_SUB_KEYS _
                   Or KEY_NOTIFY Or KEY_CREATE_LINK)
    Private Const ERROR_NONE As Integer = 0
    Private Const ERROR_BADKEY As Integer = 2
    Private Const ERROR_ACCESS_DENIED As Integer = 5
    Private Const ERROR_SUCCESS As Integer = 0
    Private Const REG_OPTION_NON_VOLATILE As Integer = 0

    ''' <summary>
    ''' Predefined hive handles. Typed as Integer, these hex literals are negative values that keep
    ''' the 32-bit pattern the API expects.
    ''' </summary>
    Public Const HKEY_CURRENT_USER As Integer = &H80000001
    Public Const HKEY_LOCAL_MACHINE As Integer = &H80000002

    Public Shared Function GetSandifeedPath() As String
        ' A path relative to a hive, to be combined with a hive handle such as HKEY_CURRENT_USER.
        Return "Software\Microsoft\Windows\CurrentVersion\WallobeeS2"
    End Function

    Public Shared Function GetSqlCe64Path() As String()
        ' The Wow6432Node path is the 64-bit registry view of keys written by 32-bit programs.
        ' Each call returns the French key first and then the English one.
        Dim key As String = "SOFTWARE\Wow6432Node\Microsoft\Microsoft SQL Server Compact Edition\v3.5\"
        Return New String() {key & "FRA", key & "ENU"}
    End Function

    Public Shared Function GetSqlCe32Path() As String()
        Dim key As String = "SOFTWARE\Microsoft\Microsoft SQL Server Compact Edition\v3.5\"
        Return New String() {key & "FRA", key & "ENU"}
    End Function


    ''' <summary>
    ''' key is a hive handle, keyName is the path under it, and subKeyRef is the value name. The
    ''' result is empty text when the key or value cannot be read or the value type is not handled.
    ''' </summary>
    Public Shared Function ReadRegistreValue(key As Integer, keyName As String, subKeyRef As String) As String
        Dim i As Integer
        Dim lValueType As Integer

        Dim rVal As String
        Dim Ret_Val As Integer
        Dim subKeyValue As String
        Dim dataLength As Integer
        Dim handle As Integer
        Dim S As Integer


        Ret_Val = RegOpenKeyEx(key, keyName, 0, KEY_READ, handle)


        ' The close result is ignored. The caller only sees empty text.
        If Ret_Val <> ERROR_SUCCESS Then
            Ret_Val = RegCloseKey(handle)
            Return String.Empty
        End If


        ' dataLength gives the API the buffer size and on return holds the byte count written. A
        ' value larger than 1024 bytes makes the query fail, so the method returns empty text.
        subKeyValue = Space(1024)
        dataLength = 1024

        Ret_Val = RegQueryValueEx(handle, subKeyRef, 0, lValueType, subKeyValue, dataLength)

        If Ret_Val <> ERROR_SUCCESS Then
            Ret_Val = RegCloseKey(handle)
            Return String.Empty
        End If

        ' Keeps the text up to the first null terminator. If none is found, InStr returns 0 and
        ' Left gets -1, which throws. A DWORD keeps its dataLength bytes, zero bytes included.
        If lValueType = REG_DWORD Then subKeyValue = Left(subKeyValue, dataLength) Else subKeyValue = Left(subKeyValue, InStr(subKeyValue, Chr(0)) - 1)


        Select Case lValueType

            Case REG_EXPAND_SZ
                rVal = subKeyValue
            Case REG_SZ
                rVal = subKeyValue
            Case REG_DWORD

                rVal = ""

                S = Len(subKeyValue)

                ' A DWORD is stored little-endian, so the bytes are walked from last to first and
                ' each becomes two hex digits. For example, bytes 0A 01 00 00 give 0000010A.
                For i = S To 1 Step -1
                    rVal = rVal & Right("0" & Hex(Asc(Mid(subKeyValue, i, 1))), 2)
                Next
                rVal = Format$("&h" + rVal, "")
            ' Binary and other value types give empty text even though the query succeeded.
            Case Else
                rVal = ""
        End Select

        Ret_Val = RegCloseKey(handle)


        ReadRegistreValue = rVal

    End Function


    ''' <summary>
    ''' Writes only under HKEY_CURRENT_USER. RegCreateKeyEx also opens a key that already exists.
    ''' Returns False if the key cannot be created or opened, or if the value cannot be set.
    ''' </summary>
    Public Shared Function WriteRegistreValue(KeyName As String, SubKeyName As String, SubKeyValue As String) As Boolean
        Dim ret As Long
        Dim handle As Integer
        Dim disposition As Integer
        Dim KeyValue As String
        Dim sa As SECURITY_ATTRIBUTES

        sa.nLength = 50
        sa.lpSecurityDescriptor = 0
        sa.bInheritHandle = True


        ret = RegCreateKeyEx(HKEY_CURRENT_USER, KeyName, 0, 1, 0, KEY_ALL_ACCESS, sa, handle, disposition)


        ' Any non-zero status is a Win32 error code and counts as failure.
        If ret Then
            ret = RegCloseKey(handle)
            WriteRegistreValue = False
            Exit Function
        End If

        ' An empty value is replaced by one space, so the stored string is never empty.
        If SubKeyValue = "" Then SubKeyValue = " "

        KeyValue = StrConv(SubKeyValue, VbStrConv.None)

        ' cbData is the text's byte count in the system ANSI code page plus one for the
        ' terminating null, which matches the ANSI call. For "abc" it is 4.
        ret = RegSetValueEx(handle, SubKeyName, 0, REG_SZ, SubKeyValue, System.Text.Encoding.Default.GetByteCount(KeyValue) + 1)

        If ret Then
            ret = RegCloseKey(handle)
            WriteRegistreValue = False
            Exit Function
        End If

        ' The handle is closed on success as well, before True is returned.
        ret = RegCloseKey(handle)

        WriteRegistreValue = True

    End Function

End Class
End Namespace
