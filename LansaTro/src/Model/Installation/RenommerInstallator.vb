Imports LansaTro.Services

Namespace Model.Installation
    Public Class RenommerInstallator

    ''' <summary>
    ''' Downloads the Renommer archive into the temp folder. InstallerApplication runs only when
    ''' LectureFichierInternet returns True and the archive is then found in the temp folder.
    ''' </summary>
    Public Shared Sub TelechargerArchive()
        Try
            Dim fileName = FileManager.GetServerArchiveFileName(ApplicationType.Renommer)
            Dim folder = FileManager.GetServerPath()


            Dim genericRenamedConnexion = RenvoieURL(URLEcriture.SolviviaFtpPublique)


            If LectureFichierInternet(genericRenamedConnexion & folder,
                                      FileManager.GetServerArchiveFileName(ApplicationType.Renommer),
                                      FileManager.GetRepTemp(), False) Then
                ' The temp folder and the file name are joined with no separator, so this test
                ' matches only when GetRepTemp() ends with one.
                If IO.File.Exists(FileManager.GetRepTemp() & fileName) Then
                    InstallerApplication()
                End If
            End If

        Catch ex As Exception
            EcritLog(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Extracts the temp archive into temp/Renommer, replaces the install folder, then moves the
    ''' extracted content into it. The extraction copy is removed only when MoveFolder returns True.
    ''' </summary>
    Public Shared Sub InstallerApplication()


        Dim appDir = FileManager.GetRepTemp()

        Dim appArchive = appDir & FileManager.GetServerArchiveFileName(ApplicationType.Renommer)

        Try

            Dim rootFolder = appDir & "/Renommer"
            ' Clearing the previous extraction keeps files from an older archive from being moved
            ' into the new install.
            If (IO.Directory.Exists(rootFolder)) Then '' Suppression old copy repertoire
                IO.Directory.Delete(rootFolder, True)
            End If

            IO.Directory.CreateDirectory(rootFolder) '' Creation

            ' When the file is not a zip, or extraction throws, the method returns before the
            ' install folder is touched, so the current installation stays in place.
            If Ionic.Zip.ZipFile.IsZipFile(appArchive) Then '' Extraction
                Try
                    Using zip = Ionic.Zip.ZipFile.Read(appArchive)
                        For Each e In zip
                            e.Extract(rootFolder, Ionic.Zip.ExtractExistingFileAction.OverwriteSilently)
                        Next
                    End Using
                Catch exExtraction As Exception
                    EcritLog(exExtraction.Message)
                    Return
                End Try
            Else
                Return
            End If

            Dim appDirPath = FileManager.GetInstallPath(ApplicationType.Renommer)

            ' The install folder is deleted whole, so files missing from the new archive do not
            ' survive the update.
            If (IO.Directory.Exists(appDirPath)) Then
                IO.Directory.Delete(appDirPath, True)
            End If

            IO.Directory.CreateDirectory(appDirPath)

            '' La copie DOIT avoir réussie pour poursuivre
            If MoveFolder(rootFolder, appDirPath) Then
                '' Suppression double
                IO.Directory.Delete(rootFolder, True)
            End If

        Catch ex As Exception
            EcritLog(ex.Message)
        End Try

    End Sub

    '' Fonction qui déplace un répertoire et ses fichiers
    Private Shared Function MoveFolder(ByVal source As String, ByVal destination As String)
        ' Moves top-level files, and copies then deletes subfolders, from source into destination,
        ' skipping the listed files and folders. Returns False when source has no top-level files
        ' or an uncaught error occurs, and True otherwise, even if some subfolder copies failed.
        Try
            Dim specialFolders As String() = {"app.publish", "application", "applicationold", "temp", "applicationtemp"}
            ' Files are excluded by a case-insensitive substring test on the whole path, so any
            ' path whose lowercased form contains ionic.zip.dll, for example, stays in source.
            Dim notSpecialFiles As String() = {"caltalinrenommer.exe", "majadelortest.zip", "InstallationHelper.CA.dll", "AssistantInstallation.exe", "AssistantInstallation.exe.config", "AssistantInstallation.InstallState", "Ionic.Zip.dll"}


            Dim filePaths() As String = IO.Directory.GetFiles(source)

            ' A source that holds only subfolders also ends here with False, and
            ' InstallerApplication then keeps the extracted copy.
            If filePaths.Count = 0 Then
                Return False
            End If


            '' Move all the files.
            Dim folders() As String = IO.Directory.GetDirectories(source)
            For Each filePath As String In filePaths
                ' A path for which Dir returns an empty string is skipped and left in source.
                If Dir(filePath) = "" Then
                    '' File cannot be accessed.
                Else

                    Dim specialFile = True
                    For Each fileName In notSpecialFiles
                        If LCase(filePath).Contains(LCase(fileName)) Then
                            specialFile = False
                        End If
                    Next

                    If specialFile Then
                        '' Deplacement
                        IO.File.Move(filePath, destination & "/" & IO.Path.GetFileName(filePath))
                    End If
                End If
            Next

            '' Copy all the sub-directories.
            For Each subFolder As String In folders
                ' Keeps the part of the path after source, with its leading separator: source
                ' "X/Renommer" and subFolder "X/Renommer\data" give "\data".
                Dim afterCopyFolder = Right(subFolder, subFolder.Length - source.Length)

                ' The separator is trimmed and the name is lowercased before the exact match, so
                ' "\Temp" is skipped just like "temp".
                If Not specialFolders.Contains(LCase(afterCopyFolder.TrimStart("\"c, "/"c))) Then


                    '' Copy the sub-directory, then delete the source.
                    Try
                        My.Computer.FileSystem.CopyDirectory(source & afterCopyFolder, destination & "/" & afterCopyFolder, True)
                        Threading.Thread.Sleep(5)
                        DeleteFilesAndFoldersRecursively(source & afterCopyFolder)
                    Catch ex1 As Exception
                        FunctionsApplication.MsgBox(ex1.ToString, MsgBoxStyle.OkOnly, Nothing)
                        EcritLog(ex1.Message)
                    End Try
                End If

            Next

            Return True
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            EcritLog(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes each file with retries, recurses into the subfolders, then deletes the folder
    ''' itself, which succeeds only if everything inside was removed.
    ''' </summary>
    Public Shared Sub DeleteFilesAndFoldersRecursively(ByVal path As String)
        Dim filePaths() As String = System.IO.Directory.GetFiles(path)
        For i = 0 To filePaths.Count - 1
            Dim maxTentative = 5
            Dim delaiAttente = 1000
            ' j runs from 0 to 5, giving up to six attempts one second apart. On success j becomes
            ' 5 and Next ends the loop. A file that fails every attempt is left in place.
            For j = 0 To maxTentative
                Try
                    ' Resetting the attributes to Normal lets read-only files be deleted.
                    System.IO.File.SetAttributes(filePaths(i), IO.FileAttributes.Normal)
                    System.IO.File.Delete(filePaths(i))
                    j = maxTentative
                Catch ex As Exception
                    Threading.Thread.Sleep(delaiAttente)
                End Try
            Next
        Next

        Dim subfolderPaths() As String = System.IO.Directory.GetDirectories(path)
        For Each folder In subfolderPaths
            DeleteFilesAndFoldersRecursively(folder)
        Next

        Threading.Thread.Sleep(1)
        Try
            ' This delete is non-recursive, so it fails if any file survived its retries; that
            ' failure is only logged.
            System.IO.Directory.Delete(path)
        Catch ex As Exception
            EcritLog(ex.Message)
        End Try
    End Sub

End Class
End Namespace
