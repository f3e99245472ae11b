Imports System.Runtime.InteropServices
Imports System.IO
Imports WinSCP
Imports System.Security.Cryptography
Imports System.Text
Imports System.Data.SqlServerCe
Imports System.Globalization
Imports Ionic.Zip
Imports System.Linq
Imports ICSharpCode.SharpZipLib.Core
Imports System.Windows
Imports System.Windows.Forms

Module General
    ''' <summary>Nombre maximal de caractères que peut contenir le chemin d'un fichier.</summary>
    Private Const MAX_PATH As Integer = 260
    Declare Function GetPrivateProfileString Lib "kernel32.dll" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Declare Function WritePrivateProfileString Lib "kernel32.dll" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer


    ''' <summary>
    ''' Fermeture d'une clé de base de registre.
    ''' </summary>
    ''' <param name="hKey">Handle de la clé à fermer.</param>
    ''' <returns>Zéro si on a réussi à fermer la clé, ou tous autres codes d'erreur Win32.</returns>
    Private Declare Function RegCloseKey Lib "advapi32" (ByVal hKey As Integer) As Integer
    ''' <summary>
    ''' Créer ou ouvre une clé de base de registre.
    ''' </summary>
    ''' <param name="hKey">Handle sur une clé déjà ouverte ou une des constantes prédéclarées.</param>
    ''' <param name="lpSubKey">Nom ou chemin relatif de la sous-clé à créer ou à ouvrir. La casse est sans importance.</param>
    ''' <param name="reserved">Valeur réservée ; doit être zéro.</param>
    ''' <param name="lpClass">Chaîne de définition de la classe ; vous pouvez spécifier une chaîne vide (elle est ignorée par l'API sous les plates-formes Win32).</param>
    ''' <param name="dwOptions">Les options de création de la clé. Ce paramètre peut avoir la valeur REG_OPTION_NON_VOLATILE ou REG_OPTION_VOLATILE.
    ''' Les clés volatiles sont stockées en mémoire et ne sont pas préservées lorsque le système d'exploitation est redémarré.</param>
    ''' <param name="samDesired">Masque d'accès de sécurité pour contrôler l'accès à la clé. Les constantes sont nombreuses.
    ''' Vous pouvez spécifier KEY_ALL_ACCESSA pour obtenir un accès total.</param>
    ''' <param name="lpSecurityAttributes">Pointeur sur une structure de sécurité ; vous pouvez spécifier Nothing pour utiliser les attributs par défaut.</param>
    ''' <param name="phkResult">Contiendra le handle de la clé créée ou ouverte.</param>
    ''' <param name="lpdwDisposition">Si Nothing est spécifié, vous pouvez pas obtenir d'informations supplémentaires concernant l'opération.
    ''' S'il varie, cette valeur indique que la clé existait déjà, ou indique une création de clé.
    ''' Les valeurs possibles sont : REG_CREATED_NEW_KEY ou REG_OPENED_EXISTING_KEY.</param>
    ''' <returns>Zéro si la clé a été créée ou ouverte, ou tous autres codes d'erreur Win32.</returns>
    Private Declare Function RegCreateKeyEx Lib "advapi32" Alias "RegCreateKeyExA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal reserved As Integer, ByVal lpClass As String, ByVal dwOptions As Integer, ByVal samDesired As Integer, ByRef lpSecurityAttributes As SECURITY_ATTRIBUTES, ByRef phkResult As Integer, ByRef lpdwDisposition As Integer) As Integer
    ''' <summary>
    ''' Ouverture ou création d'une clé de base de registre.
    ''' </summary>
    ''' <param name="hKey">Handle sur une clé déjà ouverte ou une des constantes prédéclarées.</param>
    ''' <param name="lpSubKey">Nom ou chemin relatif de la sous-clé à ouvrir. La casse est sans importance. S'il s'agit d'un chemin, les noeuds sont séparés par "\".</param>
    ''' <param name="ulOptions">Options. Il faut toujours spécifier 0.</param>
    ''' <param name="samDesired">Spécifie les droits d'accès à la clé. Utilisez KEY_ALL_ACCESSA pour ouvrir la clé à tous les accès.</param>
    ''' <param name="phkResult">Intialisé au handle de la clé ouverte en cas de succès.</param>
    ''' <returns>Zéro en cas de succès, ou un code d'erreur Win32 dans le cas contraire.</returns>
    Private Declare Function RegOpenKeyEx Lib "advapi32" Alias "RegOpenKeyExA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal ulOptions As Integer, ByVal samDesired As Integer, ByRef phkResult As Integer) As Integer

    ''' <summary>
    ''' Récupère les données associées avec un nom de valeur de clé de registre.
    ''' </summary>
    ''' <param name="hKey">Handle d'une clé de registre déjà ouverte.</param>
    ''' <param name="lpValueName">Nom de la valeur à interroger.</param>
    ''' <param name="lpReserved">Valeur réservée ; doit être zéro.</param>
    ''' <param name="lpType">Reçoit le type de la valeur (REG_DWORD, REG_BINARY, etc...). Vous pouvez passer Nothing si vous ne voulez pas ces informations.</param>
    ''' <param name="lpData">Reçoit les données de la valeur. Vous pouvez spécifier dans ce paramètre Nothing pour ne pas récupérer les données.</param>
    ''' <param name="lpcbData">Contient le nombre d'octets écrits dans la mémoire pointée par pvData. Vous pouvez spécifier 0 pour ne pas récupérer les données.</param>
    ''' <returns>Zéro en cas de succès, ou un code Win32 d'erreur si une erreur survient.</returns>
    Private Declare Function RegQueryValueEx Lib "advapi32" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData As String, ByRef lpcbData As Integer) As Integer

    ''' <summary>
    ''' Définit ou crée (ajoute) la valeur d'une valeur de la base de registre.
    ''' </summary>
    ''' <param name="hKey">Handle de la clé à modifier.</param>
    ''' <param name="lpValueName">Nom de la valeur.</param>
    ''' <param name="reserved">Valeur réservée ; doit être zéro.</param>
    ''' <param name="dwType">Spécifie le type de données associé à la valeur. Il peut valoir REG_DWORD pour une valeur numérique ou REG_SZ pour une valeur alphanumérique.</param>
    ''' <param name="lpData">Données de la valeur.</param>
    ''' <param name="cbData">Nombre des données de la valeur, en octets.</param>
    ''' <returns>Retourne zéro en cas de succès ou tout autre code d'erreur Win32 en cas d'échec.</returns>
    Private Declare Function RegSetValueEx Lib "advapi32" Alias "RegSetValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal reserved As Integer, ByVal dwType As Integer, ByVal lpData As String, ByVal cbData As Integer) As Integer

    Declare Function FindExecutable Lib "shell32.dll" Alias "FindExecutableA" (ByVal lpFile As String, ByVal lpDirectory As String, ByVal lpResult As String) As Long

    Declare Function GetUserName Lib "advapi32.dll" Alias "GetUserNameA" (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer
    Declare Function WNetGetUser Lib "mpr.dll" Alias "WNetGetUserA" (ByVal lpName As String, ByVal lpUserName As String, ByRef lpnLength As Long) As Long
    Private Declare Function GetComputerNameA Lib "kernel32" Alias "GetComputerNameA" (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer
    Declare Function WinExec Lib "kernel32.dll" (ByVal lpCmdLine As String) As Long

    Public Function Is64Bit() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Return Marshal.SizeOf(GetType(System.IntPtr)) = 8
    End Function

    Public Function RenvoieDossierProgramme() As String
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If Is64Bit() Then
            Return Environment.GetEnvironmentVariable("ProgramW6432")
        Else
            Return Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
        End If

    End Function

    ''' <summary>
    ''' Retourne une valeur de base de registre.
    ''' </summary>
    ''' <param name="keyRoot">Chemin d'accès racine, constante HK_LOCAL_MACHINE, HK_CLASSES_ROOT, HK_USERS ou autre.</param>
    ''' <param name="keyName">Nom de la clé dont on veut voir les valeurs, par exemple "Control Panel\Desktop".</param>
    ''' <param name="subKeyRef">Nom de la valeur que l'on veut récupérer. Si non spécifiée, retourne la valeur par défaut.</param>
    ''' <returns>Retourne la donnée lue dans la base de registres.</returns>
    Public Function LitValeurRegistre(ByVal keyRoot As Integer, ByVal keyName As String, ByVal subKeyRef As String) As String

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim hKey As Integer
        Dim valueKey As String
        Dim lResult As Integer
        ' Ouvre la clé pour lecture/écriture
        Dim i As Integer
        Dim lValueType As Integer
        Dim lDataBufferSize As Integer
        ' Initialize nuler
        Dim lNull As Integer = 0
        lResult = RegOpenKeyEx(keyRoot, keyName, 0, &H2003F, hKey)
        ' Sortir en retournant le code d'erreur en cas d'échec
        If lResult <> 0 Then
            lResult = RegCloseKey(hKey)
            Return String.Empty
        End If
        ' Sinon, valeur par défaut
        valueKey = Space(1024)
        lDataBufferSize = 1024
        '
        lResult = RegQueryValueEx(hKey, subKeyRef, 0, lValueType, valueKey, lDataBufferSize)
        ' En cas d'erreur, fermer la clé
        ' et retourner un code d'erreur
        If lResult <> 0 Then
            lResult = RegCloseKey(hKey)
            Return String.Empty
        End If
        'récupérer les valeurs
        ' et terminer
        Select Case lValueType
            ' REG_SZ / REG_EXPAND_SZ string termniée par un nul
            Case 1, 2
                ' Enlever les caractères nuls de fin superflus
                valueKey = Left(valueKey, (InStr(valueKey, vbNullChar) - 1))
                LitValeurRegistre = valueKey
                ' REG_DWORD valeur double word
            Case 4
                ' Retourner l'équivalent
                ' hexadécimal du nombre :
                LitValeurRegistre = ""
                valueKey = Left(valueKey, lDataBufferSize)
                For i = Len(valueKey) To 1 Step -1
                    LitValeurRegistre = LitValeurRegistre _
                        + Right("0" & Hex(Asc(Mid(valueKey, i, 1))), 2)
                Next
                LitValeurRegistre = Format("&h" + LitValeurRegistre)
                ' Autres types : chaîne vide
            Case Else
                LitValeurRegistre = ""
        End Select
        '
        lResult = RegCloseKey(hKey)
    End Function

    ''' <summary>Ecrit une valeur dans la base de registres.</summary>
    ''' <param name="KeyRoot">Neoud racine de base de registres à utiliser.</param>
    ''' <param name="KeyName">Clé à ouvrir.</param>
    ''' <param name="SubKeyName">Valeur à ouvrir ou créer.</param>
    ''' <param name="SubKeyValue">Nouvelle valeur à écrire.</param>
    ''' <returns>Retourne True si l'opération est réussie, False dans le cas contraire.</returns>
    Public Function EcritValeurRegistre(ByVal KeyRoot As Integer, ByVal KeyName As String, _
        ByVal SubKeyName As String, ByVal SubKeyValue As String) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim lResult As Long
        Dim hKey As Integer
        Dim lDisp As Integer
        Dim MySecurityAttributes As New SECURITY_ATTRIBUTES
        'Définit les attributs de sécurité par défaut
        MySecurityAttributes.nLength = 50
        MySecurityAttributes.lpSecurityDescriptor = 0
        MySecurityAttributes.bInheritHandle = True

        lResult = RegCreateKeyEx(hKey:=KeyRoot, lpSubKey:=KeyName, reserved:=0, lpClass:=1,
        dwOptions:=0, samDesired:=&H2003F, lpSecurityAttributes:=MySecurityAttributes,
        phkResult:=hKey, lpdwDisposition:=lDisp)
        'en cas d'erreur, la fonction retourne la valeur False
        If lResult <> 0 Then
            lResult = RegCloseKey(hKey)
            Return False
        End If
        'La chaîne nulle est traduite en espace
        If SubKeyValue = "" Then SubKeyValue = " "
        'convertir la valeur dans le format requis pour valeur chaîne
        Dim v1 As String = StrConv(SubKeyValue, VbStrConv.None)
        'Ajout de la valeur de la sous-clé pour une valeur de chaîne
        lResult = RegSetValueEx(hKey, SubKeyName, 0, 1, SubKeyValue, Encoding.Default.GetByteCount(v1) + 1)
        If lResult <> 0 Then
            lResult = RegCloseKey(hKey)
            Return False
        End If

        lResult = RegCloseKey(hKey)
        Return True

    End Function

    Function RenvoieUserName() As String
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim Ret As Int32
        Dim buffer As String = Space(256)
        Dim BufferSize As Int32 = 255

        Ret = GetUserName(buffer, BufferSize)
        If Ret Then
            buffer = Left(buffer, InStr(buffer, vbNullChar) - 1)
        End If

        GestionApplication.EcritLog("UserName : " & buffer)
        Return buffer
    End Function

    Public Function RenvoieComputerName() As String
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim strComputerName As String = Space(256)
        Dim taille As Integer = 255
        If GetComputerNameA(strComputerName, taille) <> 0 Then
            Return Left(strComputerName, InStr(strComputerName, vbNullChar) - 1)
        End If
        Return ""
    End Function


    ''' <summary>
    ''' Ecrit dans la base de registres la demande d'ouvertute de l'activeX de Crystal System.
    ''' </summary>
    ''' <param name="etat">True pour l'activer, False pour la supprimer.</param>
    Public Sub EnregistreDroitCristalSystem(ByVal etat As Boolean)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim cle As String
        Dim valeur As String

        If etat Then
            valeur = "OUI"
        Else
            valeur = "NON"
        End If

        cle = "Software\Microsoft\Windows\CurrentVersion\WallobeeS2"
        If Not EcritValeurRegistre(&H80000001, cle, "WallobeeCS", valeur) Then
            FunctionsApplication.MsgBox(Traduire("Impossible d'écrire le statut cristal System dans la base de registre !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
        End If

    End Sub
    ''' <summary>
    ''' Extrait le contenu d’un fichier Zip à l’endroit indiqué. Attaché à la librairie Ionic, utilisée dans le cadre de l’application Wallobee Commandes.
    ''' </summary>
    ''' <param name="zipFilename">Lien du fichier à extraire.</param>
    ''' <param name="extractDir">Lien du dossier où extraire les fichiers.</param>
    ''' <param name="action">Action en cas d'extraction de fichiers existants : écraser, lever une erreur ou ne rien faire.</param>
    ''' <returns> 
    ''' 0 : Succès.
    ''' 1 : Erreur a l'entrée. 
    ''' 2 : Erreur interne. 
    ''' </returns>
    Public Function ExtractArchive(ByVal zipFilename As String, Optional ByVal extractDir As String = "",
        Optional ByVal action As ExtractExistingFileAction = ExtractExistingFileAction.OverwriteSilently) As Integer
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim res As Integer
        If ZipFile.IsZipFile(zipFilename) Then
            If extractDir <> "" Then
                'On supprime tous les fichiers d'overwritePendingFiles pour ne pas avoir de surprise plus tard
                Try
                    Dim fichiers() As String = Directory.GetFiles(extractDir, "*.tmp", SearchOption.AllDirectories)
                    For Each fichier As String In fichiers
                        File.Delete(fichier)
                    Next

                    fichiers = Directory.GetFiles(extractDir, "*.PendingOverwrite", SearchOption.AllDirectories)
                    For Each fichier As String In fichiers
                        File.Delete(fichier)
                    Next
                Catch ex As Exception
                    Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                End Try

            End If
            'tip if you do not re-use the ZipFile object you can just instantiate your file in the using statement and there's no need to call Dispose() explicitly
            Using zipFile As ZipFile = ZipFile.Read(zipFilename)
                For Each ze As ZipEntry In zipFile
                    Try
                        ze.Extract(extractDir, action)

                    Catch BRE As BadReadException
                        Logger.ErrorWithoutMessage(BRE, System.Reflection.MethodBase.GetCurrentMethod())
                        Return 1
                    Catch zipEx As ZipException
                        Logger.ErrorWithoutMessage(zipEx, System.Reflection.MethodBase.GetCurrentMethod())
                        Return 2
                    End Try
                Next
            End Using
            Return 0
        Else
            FunctionsApplication.MsgBox(Traduire("Attention, le fichier n'est pas un zip valide !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Return 1
        End If

    End Function
    ''' <summary>
    ''' Renvoie la liste des fichiers ou dossiers contenus dans un fichier zip.
    ''' </summary>
    ''' <param name="zipFilename">Nom (avec chemin complet) du fichier zip.</param>
    ''' <returns>Listes des éléments trouvés.</returns>
    Public Function RenvoieNomFichierArchive(ByVal zipFilename As String) As List(Of String)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If ZipFile.IsZipFile(zipFilename) Then
            Dim L As List(Of String)
            Using zipFile As ZipFile = ZipFile.Read(zipFilename)
                L = zipFile.EntryFileNames.ToList
                For i As Integer = 0 To (L.Count - 1)
                    L(i) = UCase(L(i))
                Next

                Return L
            End Using
        Else
            Return Nothing
        End If

    End Function
    ''' <summary>
    ''' Zippe un dossier avec tout son contenu. Attaché à la librairie Ionic, utilisée dans le cadre de l’application Wallobee Commandes.
    ''' </summary>
    ''' <param name="sourceFolder">Lien du dossier que l’on souhaite compresser.</param>
    ''' <param name="destFile">Lien du fichier compressé.</param>
    Public Sub CompressFolder(ByVal sourceFolder As String, ByVal destFile As String)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim strings As List(Of String)
        strings = System.IO.Directory.GetFiles(sourceFolder).ToList
        Using zip As ZipFile = New ZipFile()
            zip.AddFiles(strings, String.Empty)
            For Each sousDossier As String In System.IO.Directory.GetDirectories(sourceFolder)
                zip.AddDirectory(sousDossier, Path.GetFileName(sousDossier))
            Next
            zip.Save(destFile)
        End Using

    End Sub

    ''' <summary>
    ''' Zippe un fichier. Attaché à la librairie Ionic, utilisée dans le cadre de l’application Wallobee Commandes.
    ''' </summary>
    ''' <param name="sourceFile">Lien du fichier que l’on souhaite compresser.</param>
    ''' <param name="destFile">Lien du fichier compressé.</param>
    ''' <param name="commentaire">Commentaire éventuel.</param>
    ''' <param name="test">Usage interne.</param>
    ''' <returns>Retourne True si l'opération réussit, False dans le cas contraire.</returns>
    Public Function CompressFile(ByVal sourceFile As String, ByVal destFile As String, Optional ByVal commentaire As String = "", Optional ByVal test As Boolean = False) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try

            If File.Exists(destFile) Then File.Delete(destFile)
            If Directory.Exists(destFile) Then
                Try
                    Directory.Delete(destFile)
                Catch ex As Exception
                    Dim txt As String
                    txt = Left(destFile, destFile.Length - 4) & "1" & Right(destFile, 4)
                    destFile = txt
                End Try

            End If

            If Not test Then
                Using zip As ZipFile = New ZipFile()
                    If commentaire <> "" Then zip.Comment = commentaire
                    zip.AddFile(sourceFile, String.Empty)
                    zip.Save(destFile)
                End Using
            Else
                Dim OkCompress As Boolean = False
                Dim stFile As FileStream = File.Create(destFile)
                Dim stZipStream As New ICSharpCode.SharpZipLib.Zip.ZipOutputStream(stFile)
                Dim st1 As String = Path.GetDirectoryName(sourceFile)
                stZipStream.SetLevel(3)

                Dim folderOffset As Integer = st1.Length + (If(st1.EndsWith("\"), 0, 1))
                Try
                    CompressFileZip(sourceFile, stZipStream, folderOffset)
                    stZipStream.IsStreamOwner = True
                    OkCompress = True
                    stZipStream.Close()
                Catch ex As Exception
                    Try
                        stZipStream.CloseEntry()
                        stZipStream.Close()
                    Catch
                        stZipStream = Nothing
                        stFile.Close()
                    End Try
                End Try

                If Not OkCompress Then
                    If File.Exists(destFile) Then File.Delete(destFile)
                    Return CompressFile(sourceFile, destFile, commentaire, False)
                End If

            End If
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try

        Return True
    End Function

    Private Sub CompressFileZip(ByVal filename As String, ByVal zipStream As ICSharpCode.SharpZipLib.Zip.ZipOutputStream, ByVal folderOffset As Integer)
        Dim fi As New FileInfo(filename)

        Dim entryName As String = filename.Substring(folderOffset) ' Makes the name in zip based 
        entryName = ICSharpCode.SharpZipLib.Zip.ZipEntry.CleanName(entryName) ' Removes drive from name and fixes slash 
        Dim newEntry As ICSharpCode.SharpZipLib.Zip.ZipEntry = New ICSharpCode.SharpZipLib.Zip.ZipEntry(entryName)
        newEntry.DateTime = fi.LastWriteTime ' Note the zip format stores 2 second granularity 
        newEntry.Size = fi.Length
        zipStream.PutNextEntry(newEntry)
        ' Zip the file in buffered chunks
        ' the "using" will close the stream even if an exception occurs 
        Dim buffer As Byte() = New Byte(4095) {}
        Using streamReader As FileStream = File.OpenRead(filename)
            StreamUtils.Copy(streamReader, zipStream, buffer)
        End Using
        zipStream.CloseEntry()

    End Sub

    ''' <summary>
    ''' Indique si un programme donné est lancé ou non.
    ''' </summary>
    ''' <param name="nomProcessus">Nom de l'executable à verifier.</param>
    ''' <returns>Retourn True si le programme est actif, False dans le cas contraire.</returns>
    Public Function ProcessusExistant(ByVal nomProcessus As String) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim objWMIService As Object = GetObject("winmgmts:root\cimv2")
        Dim sWQL As String = "select * from win32_process"

        For Each objItem As Object In objWMIService.ExecQuery(sWQL)
            If UCase(nomProcessus) = UCase(objItem.Name) Then
                objWMIService = Nothing
                Return True
            End If
        Next
        objWMIService = Nothing
        Return False


    End Function

    Function VerifBasesPresentes() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        'Il faut au moins une base présente, sinon quitter l'application
        Dim basePresente As Boolean = False
        If File.Exists(REP_EXECUTABLE & "\BaseVide.sdf") Then
            If Not File.Exists(REP_APPLI & "/Bases/BaseVide.sdf") Then
                My.Computer.FileSystem.CopyFile(REP_EXECUTABLE & "\BaseVide.sdf", REP_APPLI & "/Bases/BaseVide.sdf", True)
            End If
        End If

        Dim di As New IO.DirectoryInfo(REP_APPLI & "\BASES")
        Dim nomBasesDispo() As IO.FileInfo = di.GetFiles("*.sdf")
        For Each Fi As IO.FileInfo In nomBasesDispo
            basePresente = True
            Exit For
        Next
        If Not basePresente Then
            If CultureInfo.CurrentCulture.IetfLanguageTag = "fr-FR" Then
                FunctionsApplication.MsgBox("Aucune base présente, " & NOM_APPLI & " ne peut pas continuer !", MsgBoxStyle.OkOnly, Nothing)
            Else
                FunctionsApplication.MsgBox("No database found, " & NOM_APPLI & " can't continue !", MsgBoxStyle.OkOnly, Nothing)
            End If

        End If

        Return basePresente
    End Function


End Module
