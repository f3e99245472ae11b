' Stand-in for the Shell32 COM library (no COM here): the members ShortcutManager calls to read the target of a .lnk file.
Public Class Shell
    Public Function [NameSpace](dossier As Object) As Folder
        If Not Directory.Exists(CStr(dossier)) Then Return Nothing
        Return New Folder With {.Path = CStr(dossier)}
    End Function
End Class

Public Class Folder
    Public Property Path As String
    Public Function Items() As FolderItems
        Return New FolderItems With {.Dossier = Path}
    End Function
End Class

Public Class FolderItems
    Public Property Dossier As String
    ''' <summary>Nothing when the folder holds no file of that name, as the shell answers.</summary>
    Public Function Item(nom As Object) As FolderItem
        Dim chemin As String = System.IO.Path.Combine(Dossier, CStr(nom))
        If Not File.Exists(chemin) Then Return Nothing
        Return New FolderItem With {.Path = chemin}
    End Function
End Class

Public Class FolderItem
    Public Property Path As String
    Public ReadOnly Property GetLink As Object
        Get
            Return New ShellLinkObject With {.Target = New FolderItem With {.Path = ShellLinkObject.LireCible(Path)}}
        End Get
    End Property
End Class

Public Class ShellLinkObject
    Public Property Target As FolderItem

    ''' <summary>
    ''' The target path of a Shell Link file: the LinkInfo's local base path and common path
    ''' suffix, after the 76-byte header and the optional ID list. Empty when the link holds none.
    ''' </summary>
    Friend Shared Function LireCible(chemin As String) As String
        Dim octets As Byte() = File.ReadAllBytes(chemin)
        Dim flags As Integer = BitConverter.ToInt32(octets, 20)
        Dim position As Integer = 76
        If (flags And 1) <> 0 Then position += 2 + BitConverter.ToUInt16(octets, position)
        If (flags And 2) = 0 Then Return ""
        If (BitConverter.ToInt32(octets, position + 8) And 1) = 0 Then Return ""
        Return LireChaine(octets, position + BitConverter.ToInt32(octets, position + 16)) &
               LireChaine(octets, position + BitConverter.ToInt32(octets, position + 24))
    End Function

    Private Shared Function LireChaine(octets As Byte(), debut As Integer) As String
        Dim fin As Integer = Array.IndexOf(octets, CByte(0), debut)
        Return System.Text.Encoding.Default.GetString(octets, debut, fin - debut)
    End Function
End Class
