' Repairs an installed program by reinstalling it from a zip archive embedded in the executable's
' resources. Main runs fixed steps in order: it restores installer files from the ApplicationOld
' backup, resets the ApplicationOld, temp and ApplicationTemp folders, writes the archive into
' temp, extracts it into ApplicationTemp, swaps the files through MoveFolder and finally deletes
' both staging folders. Each step has its own Try, so a failure is logged, sets the shared erreur
' flag and lets the later steps still run. At the end the flag decides between opening the err.txt
' log and showing a success message.
Imports System.IO
Imports System.Diagnostics
Imports System.Runtime.InteropServices

Module ModuleRepair
    Declare Function WinExec Lib "kernel32" Alias "WinExec" (ByVal lpCmdLine As String) As Long
    ''' <summary>
    ''' Shared failure flag. Main, DownloadFile, MoveFolder, DeleteFilesAndFoldersRecursively and
    ''' the inner handlers of ExtractAll set it. Main reads it once at the end.
    ''' </summary>
    Dim erreur As Boolean = False
    Sub Main()
        '----------------------------------------
        'VARIABLES
        '----------------------------------------
        Dim dossierProgramme As String = RenvoieDossierProgramme() + "/SOLVIVIA Innovation/Caltalin/"
        Dim dossierAppOld As String = dossierProgramme + "ApplicationOld"
        Dim dossierAppTemp As String = dossierProgramme + "ApplicationTemp"
        Dim dossierTemp As String = dossierProgramme + "temp"
        Dim fichierDownload As String = "majcaltalin.zip"
        ' The log lives in the temp folder, which InitLog creates when it does not exist yet.
        InitLog()
        '----------------------------------------------
        'RECUPERE LES FICHIERS IMPORTANTS POUR L'EXE
        '----------------------------------------------
        Try
            ' These files are restored before ApplicationOld is wiped below. MoveFolder never
            ' moves files with these names, so they must already sit in the program folder.
            For Each fichier In New String() {"Ionic.Zip.dll", "AssistantInstallation.exe", "AssistantInstallation.exe.config", "AssistantInstallation.InstallState"}
                If Not File.Exists(dossierProgramme + "/" + fichier) AndAlso File.Exists(dossierAppOld + "/" + fichier) Then
                    File.Copy(dossierAppOld + "/" + fichier, dossierProgramme + "/" + fichier)
                    EcritLog("Le fichier " + fichier + " a été récupéré")
                End If
            Next
        Catch ex As Exception
            EcritLog(ex.Message)
            erreur = True
        End Try
        '------------------------------------------------
        'RECREE DOSSIER APPLICATION
        '----------------------------------------------
        Try
            ' The backup folder is emptied and recreated so that MoveFolder can move the current
            ' program files into it.
            If Directory.Exists(dossierAppOld) Then
                Directory.Delete(dossierAppOld, True)
            End If
            Dim updateAppReturn As DirectoryInfo = Directory.CreateDirectory(dossierAppOld)
            EcritLog("Le repertoire 'ApplicationOld' a été supprimé")
        Catch ex As Exception
            EcritLog(ex.Message)
            erreur = True
        End Try
        '----------------------------------------------
        'RECREE DOSSIER TEMP / SUPPRIME ANCIEN FICHIER
        '----------------------------------------------
        Try
            ' InitLog has normally created temp already, so the usual path is the Else branch,
            ' which removes an archive left by an earlier run.
            If Not Directory.Exists(dossierTemp) Then
                Dim createDirectory As DirectoryInfo = Directory.CreateDirectory(dossierTemp)
                EcritLog("Le repertoire 'ApplicationOld' a été créé")
            Else
                If File.Exists(dossierTemp + "/" + fichierDownload) Then
                    File.Delete(dossierTemp + "/" + fichierDownload)
                    EcritLog("Le fichier '" + fichierDownload + "' a été supprimé")
                End If
            End If
        Catch ex As Exception
            EcritLog(ex.Message)
            erreur = True
        End Try
        '----------------------------------------------
        'RECREE DOSSIER APPLICATION
        '----------------------------------------------
        Try
            If Directory.Exists(dossierAppTemp) Then
                Directory.Delete(dossierAppTemp, True)
            End If
            Dim updateAppReturn As DirectoryInfo = Directory.CreateDirectory(dossierAppTemp)
            EcritLog("Le repertoire 'ApplicationTemp' a été créé")
        Catch ex As Exception
            EcritLog(ex.Message)
            erreur = True
        End Try
        '----------------------------------------------
        'RECUPERE FICHIER MAJ
        '----------------------------------------------
        Try
            ' The archive comes from the executable's own resources, so this step needs no network
            ' access.
            File.WriteAllBytes(dossierTemp + "/" + fichierDownload, My.Resources.majcaltalin)
            EcritLog("Le fichier 'majcaltalin.zip' a été copié dans le repertoire 'temp'")
        Catch ex As Exception
            EcritLog(ex.Message)
            erreur = True
        End Try
        '----------------------------------------------
        'DECOMPRESSE MAJ
        '----------------------------------------------
        Try
            If File.Exists(dossierTemp + "/" + fichierDownload) Then
                ModuleRepair.ExtractAll(dossierTemp + "/" + fichierDownload, dossierAppTemp)
                EcritLog("Le fichier 'majcaltalin.zip' a été dezippé dans le repertoire 'ApplicationTemp'")
            End If
        Catch ex As Exception
            EcritLog(ex.Message)
            erreur = True
        End Try
        '----------------------------------------------
        'DEPLACE LES FICHIERS ET DOSSIERS DE L'APPLICATION
        '----------------------------------------------
        Try
            ' The order matters. File.Move throws when the target already exists, so the current
            ' files are moved out to ApplicationOld before the extracted files are moved in.
            MoveFolder(dossierProgramme, dossierAppOld)
            MoveFolder(dossierAppTemp, dossierProgramme)
            EcritLog("L'application est installé")
        Catch ex As Exception
            EcritLog(ex.Message)
            erreur = True
        End Try
        Try
            ' If the first delete throws, the second is skipped and ApplicationOld stays on disk.
            Directory.Delete(dossierAppTemp, True)
            Directory.Delete(dossierAppOld, True)
            EcritLog("Les fichiers temporaires sont été supprimés")
        Catch ex As Exception
            EcritLog(ex.Message)
            erreur = True
        End Try
        If erreur Then
            ' Process.Start on a .txt path lets the shell open the log in the default text viewer.
            If File.Exists(dossierTemp + "/" + "err.txt") Then
                System.Diagnostics.Process.Start(dossierTemp + "/" + "err.txt")
            End If
        Else
            MsgBox("La récupération est réussi")
        End If

    End Sub

#Region "FONCTION INSTALLATION"

    Public Function Is64Bit() As Boolean
        ' IntPtr is 8 bytes only in a 64-bit process, so this tests the running process, not the
        ' operating system.
        Is64Bit = (Marshal.SizeOf(GetType(IntPtr)) = 8)
    End Function

    ''' <summary>
    ''' Both branches give the 32-bit Program Files folder. A 64-bit process reads it from the
    ''' ProgramFiles(x86) variable, and a 32-bit process gets it from the ProgramFiles special
    ''' folder, which Windows maps to the same place.
    ''' </summary>
    Public Function RenvoieDossierProgramme() As String
        If Is64Bit() Then
            RenvoieDossierProgramme = Environment.GetEnvironmentVariable("ProgramFiles(x86)")
        Else
            RenvoieDossierProgramme = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
        End If
    End Function

    Public Sub DownloadFile(ByVal fileName As String, ByVal destination As String)
        Try
            Dim myWebClient As New System.Net.WebClient
            Dim url = GetUrlUpdate()
            ' The file name is appended under a fixed subpath of the decoded base address. A
            ' failure is shown in a message box and flagged rather than thrown.
            myWebClient.DownloadFile(New Uri(url + "/setupcaltalin/" + fileName), destination)
        Catch ex As Exception
            MsgBox(ex.Message)
            erreur = True
        End Try
    End Sub


    Public Function GetUrlUpdate() As String
        ' The address is stored encoded in the source and decoded with Krypt at run time.
        Dim Page As String = Krypt("55>~j};=p""/=jgi" & vbNullChar & "<16:2" & vbFormFeed & "wxr" & ChrW(5) & "ckfo|jq|ajn>1'>:0" & ChrW(30) & "(05}'6-+'-3!4$#!+&|    " _
         & " 3 *")
        Return Page
    End Function

    ''' <summary>
    ''' XOR with a repeating key is its own inverse, so the same routine both encodes and decodes
    ''' text.
    ''' </summary>
    Private Function Krypt(ByVal texte As String) As String

        Dim i As Integer
        Dim lkey As Integer
        Dim key As String = "CYNOBEX"
        Dim trans As String
        Dim c As String

        trans = ""
        lkey = 0

        ' Mid is 1-based and lkey wraps after the seventh key character. The 8th text character
        ' therefore uses key character 1 again, and the 15th does too.
        For i = 1 To Len(texte)
            lkey = lkey + 1
            If lkey > Len(key) Then
                lkey = 1
            End If
            c = (Chr(Asc(Mid(texte, i, 1)) Xor Asc(Mid(key, lkey, 1))))
            trans = trans & c
        Next
        Krypt = trans
    End Function
#End Region

#Region "FONCTIONS FICHIERS"


    Public Sub ExtractAll(ByVal zipFilename As String, ByVal extractDir As String)
        Try
            ' A path that is not a valid zip is skipped without any message or flag.
            If Ionic.Zip.ZipFile.IsZipFile(zipFilename) Then

                'DELETING ALL PendingOverwrite files if any
                If extractDir <> "" Then
                    Try
                        ' Leftover *.tmp and *.PendingOverwrite files under the target are deleted
                        ' first. GetFiles throws if extractDir does not exist, which is why Main
                        ' creates ApplicationTemp beforehand.
                        Dim tfiles() As String = _
                          Directory.GetFiles(extractDir, "*.tmp", _
                          SearchOption.AllDirectories)
                        Dim xfile As String
                        For Each xfile In tfiles
                            File.Delete(xfile)
                        Next
                        Dim pfiles() As String = _
                          Directory.GetFiles(extractDir, "*.PendingOverwrite", _
                          SearchOption.AllDirectories)
                        Dim pfile As String
                        For Each pfile In pfiles
                            File.Delete(pfile)
                        Next

                    Catch ex As Exception
                        MsgBox(ex.Message)
                        erreur = True
                    End Try
                End If
                Try
                    Using zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(zipFilename)
                        Dim e As Ionic.Zip.ZipEntry
                        For Each e In zip
                            ' OverwriteSilently lets entries replace files that already exist in
                            ' the target, keeping their relative folder paths.
                            e.Extract(extractDir, Ionic.Zip.ExtractExistingFileAction.OverwriteSilently)
                        Next
                    End Using
                Catch ex As Exception
                    MsgBox(ex.Message)
                    erreur = True
                End Try
            End If
        Catch ex1 As Exception
            MsgBox(ex1.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The function has no As clause, so it returns its Boolean result as Object. It moves the
    ''' top-level files and subfolders of source into destination and returns True once both loops
    ''' have run.
    ''' </summary>
    Private Function MoveFolder(ByVal source As String, ByVal destination As String)
        Try
            Const EXC As String = "app.publish;" & "application;" & "applicationold;" & "temp;" & "applicationtemp"
            Dim listable() As String
            listable = Split(EXC, ";")
            Dim listefichierexc() As String
            listefichierexc = Split("caltalinrenommer.exe;" & "majcaltalintest.zip;" & "InstallationHelper.CA.dll;" & "AssistantInstallation.exe;" & "AssistantInstallation.exe.config;" & "AssistantInstallation.InstallState;" & "Ionic.Zip.dll", ";")

            Dim fichiercible() As String
            fichiercible = System.IO.Directory.GetFiles(source)
            ' A source with no top-level files returns False at once, so its subfolders are not
            ' moved either.
            If fichiercible.Count = 0 Then
                Return False
            End If
            Dim dossiercible() As String
            dossiercible = System.IO.Directory.GetDirectories(source)
            Dim ok As Boolean
            For Each item In fichiercible
                If Dir(item) <> "" Then
                    ok = True
                    For Each excFichier In listefichierexc
                        ' The match is a substring test on the whole lowercased path. An excluded
                        ' name anywhere in the path keeps the file in place.
                        If LCase(item).Contains(LCase(excFichier)) Then
                            ok = False
                        End If
                    Next
                    If ok Then
                        ' File.Move throws if the destination name already exists, which sends
                        ' control to the outer Catch and stops the remaining moves.
                        System.IO.File.Move(item, destination + "/" + System.IO.Path.GetFileName(item))
                    End If
                End If
            Next
            For Each item In dossiercible
                ' This strips the source prefix to get the folder's name. For example, source
                ' "C:\P/" and item "C:\P/data" give nombase "data", which is then checked against
                ' the excluded folder names.
                Dim nombase As String = Microsoft.VisualBasic.Right(item, item.Length - source.Length)
                If Not listable.Contains(LCase(nombase)) Then
                    Try
                        ' A folder is copied with overwrite and then deleted, rather than moved,
                        ' so that it can merge into an existing destination folder.
                        My.Computer.FileSystem.CopyDirectory(source + nombase, destination + "/" + nombase, True) 'soit copie_et_ecrase soit copie_et_nécris_pas
                        System.Threading.Thread.Sleep(5)
                        DeleteFilesAndFoldersRecursively(source + nombase)
                    Catch ex As Exception
                        MsgBox(ex.ToString())
                        erreur = True
                    End Try

                End If
            Next
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
            erreur = True
        End Try
        Return False
    End Function

    Sub DeleteFilesAndFoldersRecursively(ByVal path As String)
        Dim Files As String() = System.IO.Directory.GetFiles(path)

        ' Each file gets up to six tries, with i running from 0 to 5, and 1000 ms sleeps between
        ' them. Setting i to iteration ends the loop after a successful delete. A file that still
        ' fails after the sixth try is left behind.
        For index = 0 To Files.Count - 1
            Dim iteration As Integer = 5
            Dim tMS As Integer = 1000
            For i As Integer = 0 To iteration
                Try
                    ' Attributes are reset to Normal first, because File.Delete refuses read-only
                    ' files.
                    File.SetAttributes(Files(index), IO.FileAttributes.Normal)
                    System.IO.File.Delete(Files(index))
                    i = iteration
                Catch ex As Exception
                    System.Threading.Thread.Sleep(tMS)
                End Try
            Next
        Next
        Dim Folders As String() = System.IO.Directory.GetDirectories(path)

        For Each Folder As String In Folders
            DeleteFilesAndFoldersRecursively(Folder)
        Next
        System.Threading.Thread.Sleep(1)
        Try
            ' This delete is non-recursive, so any file or folder still present makes it throw,
            ' which is then reported and flagged.
            System.IO.Directory.Delete(path)
        Catch ex As Exception
            MsgBox(ex.Message)
            erreur = True
        End Try
    End Sub
#End Region

    Private Sub EcritLog(ByVal message As String)
        ' Each line is prefixed with the short date and the long time.
        Trace.WriteLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + " " + message)
    End Sub

    Private Sub InitLog()
        Dim dossierProgramme = RenvoieDossierProgramme()
        Dim _path As String = "/Solvivia Innovation/Caltalin/temp"
        Dim fs As FileStream = Nothing
        Try
            Dim logpath As String = "err.txt"
            Directory.CreateDirectory(dossierProgramme + "\" + _path)
            ' OpenOrCreate followed by SetLength(0) truncates any earlier log, so err.txt holds
            ' only the current run. FileShare.ReadWrite lets the log be opened while the stream is
            ' still held.
            fs = New FileStream(dossierProgramme + "\" + _path + "\" + logpath, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
            fs.SetLength(0)
            Dim tl As New TextWriterTraceListener(fs)
            Trace.Listeners.Add(tl)
            ' AutoFlush writes each message at once, so the log is complete when Main opens it.
            Trace.AutoFlush = True
            EcritLog("Je commence la récupération")
        Catch x As Exception
        End Try
    End Sub

End Module
