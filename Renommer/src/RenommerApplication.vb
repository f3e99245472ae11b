' Replaces an installed application's files with a staged copy found in the "applicationtemp"
' folder, then restarts it. Main first checks that it can write next to its own executable. It
' then attaches the err.txt trace log and takes the first known executable name found under the
' root. Next it stops or renames the running copy and calls InstalleApplication, which uses
' MoveFolder twice: the current files go into ApplicationOld, and the staged files go into the
' root. The module fields applicationPath, applicationName and deplacementIncomplet must be set in
' that order, because FermerProcessus and MoveFolder read them. The log is uploaded whether or not
' the install succeeds, but the application is relaunched only on success.
Imports System.IO
Imports System.Threading


Module RenommerApplication
    ''' <summary>
    ''' Root folder, which is the parent of this executable's folder, ending in "/"; every installed
    ''' path is built by plain concatenation onto it.
    ''' </summary>
    Dim applicationPath As String

    ''' <summary>
    ''' Name of the first executable found from the list in Main; MoveFolder holds it back and moves
    ''' it last, and FermerProcessus derives the process name from it.
    ''' </summary>
    Dim applicationName As String = ""
    ''' <summary>
    ''' Set True by MoveFolder whenever a file or folder still fails after its one retry;
    ''' InstalleApplication clears it before the second move and checks it afterwards.
    ''' </summary>
    Dim deplacementIncomplet As Boolean = False
    Sub Main()
        Try


            Try
                ' InitLog has not run yet, so these early messages reach only the default trace
                ' output, not err.txt.
                EcritLog("J'essaie d'ecrire sur le dossier Caltalin")
                ' The write probe targets the executable's own folder
                ' (FileManagerGetApplicationPath), not the parent root that the install later
                ' rewrites.
                Dim pathFichierTest As String = FileManagerGetApplicationPath() & "/test.txt"
                Dim fichiertest As New StreamWriter(pathFichierTest, False)
                fichiertest.WriteLine("test")
                fichiertest.Close()
                Dim fichierTestRead As New StreamReader(pathFichierTest)
                Dim line As String = fichierTestRead.ReadLine()
                ' If the first line read back is anything other than "test", the run ends here
                ' with no install and no upload.
                If line = "test" Then
                    EcritLog("L'ecriture a réussi")

                Else
                    Exit Sub

                End If

                fichierTestRead.Close()
            Catch ex As Exception
                ' Any exception in the probe is treated as missing write rights, and End stops the
                ' process immediately.
                EcritLog("Il n'y pas de droits d'access")
                MsgBox("Vous devez d’abord demander les droits d’écriture dans le dossier " & FileManagerGetApplicationPath() & ", et seulement après vous pourrez démarrer cette application.")
                End
            End Try

            ' err.txt lives in root\temp, which InitLog creates when it is missing.
            InitLog()
            applicationPath = GetApplicationPath()
            EcritLog(applicationPath)

            ' The names are checked in this order and only the first match is used, so an earlier
            ' name wins when several exist.
            Dim ApplicationList As String() = {"Caltalin.exe", "CaltalinTest.exe", "Lornenia.exe", "LorneniaTest.exe"}
            For Each appPath As String In ApplicationList

                If File.Exists(applicationPath & appPath) Then
                    applicationName = appPath
                    EcritLog(applicationName)
                    Exit For
                End If
            Next
            ' With no known executable present, nothing is closed, installed or uploaded.
            If applicationName <> "" Then
                FermerProcessus()
                EcritLog("Le processus est ferme")

                ' The staging folder is deleted only after a successful install, and a failure to
                ' delete it is ignored.
                If InstalleApplication() Then
                    Try
                        If Directory.Exists(applicationPath & "/applicationtemp") Then
                            System.IO.Directory.Delete(applicationPath & "/applicationtemp", True)
                        End If
                    Catch ex As Exception

                    End Try


                    ' The upload must come before RunApplication, because RunApplication ends the
                    ' process with End.
                    EnvoieLogInstallation()

                    RunApplication()
                Else
                    EnvoieLogInstallation()

                End If
            End If
        Catch ex As Exception
            ' Any unexpected failure is still logged, shown to the user and uploaded.
            EcritLog(ex.Message)
            MsgBox(ex.Message)
            EnvoieLogInstallation()
        End Try
    End Sub
    ''' <summary>
    ''' Copies err.txt to a name stamped with the current time as an OLE Automation number,
    ''' overwriting any file of that name, then uploads the copy to "clients/LogInstallation".
    ''' Returns the uploader's result, or Nothing if any step throws.
    ''' </summary>
    Private Function EnvoieLogInstallation()
        Try
            Dim currentFolder As String = GetApplicationPath()
            Dim dossierTemp As String = "temp"
            Dim logFile As String = "err.txt"
            Dim logFileDate As String = "Installation - " & System.DateTime.Now.ToOADate & ".txt"
            File.Copy(currentFolder & "\" & dossierTemp & "\" & logFile, currentFolder & "\" & dossierTemp & "\" & logFileDate, True)

            Dim up As New HttpUploader()
            Return up.EcrireFichier(currentFolder & "\" & dossierTemp & "\" & logFileDate, "clients/LogInstallation", logFileDate)
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Subtracts the module file name from the assembly location, so "C:\App\Renommer\Tool.exe"
    ''' gives "C:\App\Renommer\", keeping the trailing separator.
    ''' </summary>
    Public Function FileManagerGetApplicationPath() As String
        Dim oAssembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
        Return Left(oAssembly.Location, oAssembly.Location.Length - Len(oAssembly.ManifestModule.Name))
    End Function
    ''' <summary>
    ''' Directory.GetParent on "C:\App\Renommer\" returns "C:\App\Renommer" because of the trailing
    ''' separator, and the second call gives "C:\App", which is returned as "C:\App/".
    ''' </summary>
    Private Function GetApplicationPath() As String
        Dim oAssembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
        Dim strAppPath As String = Left(oAssembly.Location, oAssembly.Location.Length - Len(oAssembly.ManifestModule.Name))
        Dim di As IO.DirectoryInfo = IO.Directory.GetParent(strAppPath)
        Return IO.Directory.GetParent(di.FullName).FullName & "/"
    End Function

    ''' <summary>
    ''' Returns True when nothing is staged. Returns False when the second move fails, leaves items
    ''' behind, or an exception occurs.
    ''' </summary>
    Private Function InstalleApplication() As Boolean


        Try
            EcritLog("Installation")

            Dim applicationTempFolder As String
            If (Directory.Exists(applicationPath & "applicationtemp")) Then
                ' Any earlier backup is deleted, so only one previous version is kept.
                applicationTempFolder = applicationPath & "ApplicationOld"
                If Directory.Exists(applicationTempFolder) Then

                    Directory.Delete(applicationTempFolder, True)

                End If
                Directory.CreateDirectory(applicationTempFolder)
                EcritLog("Dossier cree : " & applicationTempFolder)
                ' If this first move returns False, for example because the root holds no files,
                ' the staged files are not moved and the function still returns True.
                If MoveFolder(applicationPath, applicationTempFolder) Then
                    EcritLog("Dossier deplace : " & applicationPath)
                    ' Cleared here so that only failures from the staged-to-root move count.
                    deplacementIncomplet = False
                    If Not MoveFolder(applicationPath & "ApplicationTemp", applicationPath) OrElse deplacementIncomplet Then
                        EcritLog("Installation incomplete")
                        Return False
                    End If
                    EcritLog("Dossier deplace : " & applicationPath & "ApplicationTemp")


                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
            EcritLog(ex.Message)
            Return False
        End Try
        EcritLog("Installation fini")
        Return True
    End Function
    Private Sub RunApplication()
        ' End terminates the updater as soon as the application has been started.
        Diagnostics.Process.Start(applicationPath & applicationName)

        End
    End Sub
    ''' <summary>
    ''' Moves the top-level files of source, except the excluded names, then copies and deletes
    ''' every subfolder not in the excluded list, and moves the executable last. Returns False when
    ''' source has no files or an unexpected error occurs; per-item failures set
    ''' deplacementIncomplet instead.
    ''' </summary>
    Private Function MoveFolder(ByVal source As String, ByVal destination As String)
        Try
            EcritLog("Deplacement : " & source)
            EcritLog("Deplacement vers : " & destination)
            ' Subfolders that stay in place, compared in lowercase; they include "temp", which
            ' holds the open trace log, and the staging and backup folders themselves.
            Dim directoriesToMoveThatContainFiles() As String = New String() {"app.publish", "application", "applicationold", "temp", "applicationtemp", "renommerapplication"}
            ' applicationName is included, so the loop below skips the executable, and the
            ' executable is moved only after all the folders.
            Dim filesToNotMove() As String = New String() {"caltalinrenommer.exe", "majcaltalin.zip", "majlornenia.zip", "majcaltalintest.zip", "majlorneniatest.zip", "InstallationHelper.CA.dll", "AssistantInstallationLornenia.exe", "AssistantInstallationLornenia.exe.config", "AssistantInstallationLornenia.InstallState", "AssistantInstallation.exe", "AssistantInstallation.exe.config", "AssistantInstallation.InstallState", "Ionic.Zip.dll", applicationName}

            Dim files() As String = IO.Directory.GetFiles(source)
            If files.Count = 0 Then
                Return False
            End If

            Dim dirs() As String = IO.Directory.GetDirectories(source)

            For Each file As String In files

                ' Only files that Dir reports under the Normal attribute filter are considered.
                If Dir(file, FileAttribute.Normal) <> "" Then

                    Dim toMove As Boolean = True
                    For Each fileNotToMove As String In filesToNotMove

                        Dim fileName As String
                        fileName = IO.Path.GetFileName(file)
                        ' The lowercase comparison already makes the match case-insensitive, so
                        ' the second test adds nothing.
                        If fileName.ToLowerInvariant = fileNotToMove.ToLowerInvariant Or fileName = fileNotToMove Then
                            toMove = False
                            EcritLog("Exclusion : " & file)
                        End If
                    Next
                    If toMove Then
                        Try
                            ' On failure, FermerProcessus is run, which may wait 60 seconds and
                            ' kill the process, and the move is tried once more.
                            IO.File.Move(file, destination & "/" & IO.Path.GetFileName(file))
                            EcritLog("Fichier deplace : " & file)
                        Catch ex As Exception
                            Try
                                EcritLog(ex.Message)
                                FermerProcessus()
                                IO.File.Move(file, destination & "/" & IO.Path.GetFileName(file))
                                EcritLog("Fichier deplace : " & file)
                            Catch ex2 As Exception

                                EcritLog(ex2.Message)
                                EcritLog("Fichier n'est pas deplace : " & file)
                                deplacementIncomplet = True
                            End Try
                        End Try
                    End If
                End If
            Next

            For Each dir As String In dirs
                ' Strips the source prefix and then removes separators; for example, source
                ' "C:\App/" and folder "C:\App/bin" give "bin".
                Dim name As String = Microsoft.VisualBasic.Right(dir, dir.Length - source.Length)
                name = Replace(Replace(name, "\", ""), "/", "") ' pour l'appeller par son nom
                EcritLog(name)

                If Not directoriesToMoveThatContainFiles.Contains(name.ToLowerInvariant) Then

                    Try
                        ' Copying with overwrite merges into an existing destination folder, and
                        ' the source folder is deleted only after the copy succeeds.
                        My.Computer.FileSystem.CopyDirectory(source & "/" & name, destination & "/" & name, True)
                        Thread.Sleep(500)
                        DeleteFilesAndFoldersRecursively(source & "/" & name)
                        EcritLog("Nettoyage fini : " & source & "/" & name)
                    Catch ex As Exception
                        EcritLog(ex.Message)
                        Try
                            FermerProcessus()
                            My.Computer.FileSystem.CopyDirectory(source & "/" & name, destination & "/" & name, True)
                            Thread.Sleep(5000)
                            DeleteFilesAndFoldersRecursively(source & "/" & name)
                            EcritLog("Nettoyage fini : " & source & "/" & name)
                        Catch ex2 As Exception
                            EcritLog(ex2.Message)
                            deplacementIncomplet = True
                        End Try


                    End Try
                End If
            Next
            If File.Exists(IO.Path.Combine(source, applicationName)) Then
                EcritLog("Ficher exe existe")
                Try
                    IO.File.Move(IO.Path.Combine(source, applicationName), IO.Path.Combine(destination, applicationName))
                    EcritLog("Fichier deplace : " & IO.Path.Combine(source, applicationName))
                Catch ex As Exception
                    Try
                        EcritLog(ex.Message)
                        FermerProcessus()
                        IO.File.Move(IO.Path.Combine(source, applicationName), IO.Path.Combine(destination, applicationName))
                        EcritLog("Fichier deplace : " & IO.Path.Combine(source, applicationName))
                    Catch ex2 As Exception

                        EcritLog(ex2.Message)
                        EcritLog("Fichier n'est pas deplace : " & IO.Path.Combine(source, applicationName))
                        deplacementIncomplet = True
                    End Try
                End Try
                EcritLog("Ficher exe n'existe pas")
            End If
            EcritLog("Deplacement fini")
            Return True
        Catch e As Exception
            MsgBox(e.Message)
            EcritLog(e.Message)
        End Try
        Return False
    End Function

    ''' <remarks>This method is used to first delete all the files within the folder beginning with the root folder in recursive manner and later remove the directory itself. This ordering is important.</remarks>
    Public Sub DeleteFilesAndFoldersRecursively(ByVal path As String)
        'supprime les fichiers récursivement
        EcritLog("path nettoye : " & path)
        ' Each file is tried up to six times (j runs from 0 to 5), with a 2-second pause after
        ' each failure. Setting j to maxRetry ends the loop on success. Attributes are reset first
        ' so that read-only files can be deleted.
        Dim strTempArray = Directory.GetFiles(path)
        For i = 0 To strTempArray.Count - 1

            Dim maxRetry As Integer = 5
            Dim timeWait As Integer = 2000
            EcritLog(strTempArray(i))

            For j = 0 To maxRetry

                Try
                    EcritLog("Retry : " & j)
                    File.SetAttributes(strTempArray(i), IO.FileAttributes.Normal)

                    File.Delete(strTempArray(i))
                    EcritLog("delete : " & strTempArray(i))
                    j = maxRetry
                Catch ex As Exception
                    EcritLog(ex.Message)
                    Thread.Sleep(timeWait)
                End Try

            Next

        Next

        EcritLog("path nettoye : " & path)
        ' Subfolders are emptied depth-first before this folder is removed, because
        ' Directory.Delete without the recursive flag only removes an empty folder; a failure
        ' there is only logged.
        Dim strTempArray2 = Directory.GetDirectories(path)

        For Each DirectoryName As String In strTempArray2
            DeleteFilesAndFoldersRecursively(DirectoryName)
        Next

        Thread.Sleep(1)

        Try
            EcritLog("Suppression : " & path)
            Directory.Delete(path)
        Catch ex As Exception
            EcritLog(ex.Message)
        End Try
    End Sub

    Private Sub EcritLog(ByVal message As String)
        ' Written to every registered trace listener, which includes err.txt only after InitLog
        ' has run.
        Trace.WriteLine(Date.Now.ToShortDateString & " " & Date.Now.ToLongTimeString & " " & message)
    End Sub

    Private Sub InitLog()


        Dim currentFolder As String = GetApplicationPath()
        Dim dossierTemp As String = "temp"
        Dim logFile As String = "err.txt"
        Dim TraceStream As FileStream = Nothing
        Try
            Directory.CreateDirectory(currentFolder & "\" & dossierTemp)
            ' FileShare.ReadWrite lets EnvoieLogInstallation copy the file while this stream still
            ' holds it open.
            TraceStream = New FileStream(currentFolder & "\" & dossierTemp & "\" & logFile, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)

            ' Truncated on every run, so the log covers only the current install.
            TraceStream.SetLength(0)
            Dim listener As New TextWriterTraceListener(TraceStream)

            Trace.Listeners.Add(listener)
            ' AutoFlush pushes each line to disk immediately, so the copy made for upload is
            ' complete; any setup failure just leaves logging off.
            Trace.AutoFlush = True

        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Renames the executable, waits a minute if a process of that name is still running, kills
    ''' whatever remains, then tries the rename again; each stage catches its own errors.
    ''' </summary>
    Private Sub FermerProcessus()


        Try
            RenommerApplicationPelvano()


        Catch ex As Exception

        End Try
        Try
            Dim listeProcess() As Process = Process.GetProcessesByName(IO.Path.GetFileNameWithoutExtension(applicationName))


            If Not IsNothing(listeProcess) AndAlso listeProcess.Length > 0 Then

                EcritLog("Le processus exist")
                ' Gives the application 60 seconds to exit on its own before it is killed.
                Threading.Thread.Sleep(60000)

                listeProcess = Process.GetProcessesByName(IO.Path.GetFileNameWithoutExtension(applicationName))
                If Not IsNothing(listeProcess) AndAlso listeProcess.Length > 0 Then
                    EcritLog("Le processus exist apres la pause")
                    For Each proccess As Process In listeProcess
                        EcritLog("Je ferme le processus" & proccess.ProcessName)
                        proccess.Kill()
                    Next
                    listeProcess = Process.GetProcessesByName(IO.Path.GetFileNameWithoutExtension(applicationName))
                    If Not IsNothing(listeProcess) AndAlso listeProcess.Length > 0 Then
                        EcritLog("Le processus exist apres la fermeture")
                    End If
                End If

            Else
                EcritLog("Le processus n'exist pas")
            End If

        Catch ex As Exception
            EcritLog(ex.Message)
        End Try

        Try
            ' If the first rename succeeded, the original file no longer exists and this call does
            ' nothing.
            RenommerApplicationPelvano()


        Catch ex As Exception

            EcritLog(ex.Message)
        End Try
    End Sub
    Private Sub RenommerApplicationPelvano()
        If File.Exists(applicationPath & applicationName) Then
            ' For example, "Caltalin.exe" becomes "Caltalin_a_supprimer.exe". File.Move throws if
            ' that name already exists, and callers catch the exception.
            Dim newName As String = Replace(applicationName, ".exe", "") & "_a_supprimer.exe"
            File.Move(applicationPath & applicationName, applicationPath & newName)
        End If
    End Sub


End Module
