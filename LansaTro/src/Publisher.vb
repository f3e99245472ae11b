Imports Ionic.Zip

''' <summary>
''' Publishes a new build of the running application: after user confirmation it writes a local
''' version file, zips the application folder and uploads the archive and version file over FTP.
''' </summary>
Public Class Publisher
    Public Shared Function GenererMAJ() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' récupere le dossier en cours
        Dim assInfoFichier As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
        ' Strips the module file name from the location to keep the folder with its trailing
        ' separator, e.g. C:\a\App.exe gives C:\a\.
        Dim pathApplication As String = Left$(assInfoFichier.Location, assInfoFichier.Location.Length - Len(assInfoFichier.ManifestModule.Name))
        Dim version As String = ""

        ' recupere la version du fichier
        If pathApplication <> "" Then
            ' The version stays empty when the folder or the assembly file is not found, and the
            ' confirmation then shows an empty version.
            If System.IO.File.Exists(assInfoFichier.Location) Then version = FileVersionInfo.GetVersionInfo(assInfoFichier.Location).FileVersion
        End If

        Dim appName As String = "Sandifeed"
        ' The test switch changes both the name shown to the user and, in CreerArchive, the
        ' archive file name.
        If VERSION_TEST Then
            appName = "SandifeedTest"

        End If
        ' A No answer returns False before anything is written; Yes writes the local version file
        ' first, which EnvoieMAJ uploads later.
        If FunctionsApplication.MsgBox(TraitementChaines.Traduire("Est-ce que vous voulez publier la mise a jour de ") + appName + TraitementChaines.Traduire(" version ") + version, vbYesNo) = vbYes Then
            ' supprimer aussi ce fichier si alpha
            GenererFichierVersion(version)
        Else
            Return False
        End If
        'generer le fichier zip 
        Dim nomArchive As String = CreerArchive(pathApplication)
        ' CreerArchive returns only the file name, or an empty string on any failure, in which
        ' case nothing is sent.
        If nomArchive <> "" Then
            Return EnvoieMAJ(nomArchive)
        End If

        Return False
    End Function

    Private Shared Function CreerArchive(ByVal appPath As String) As String
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'parano + trés important des que le nom est fixé ne plus le modifier
        Try
            Dim pathEnvoieAppliMaj As String = REP_TEMP + "Envoie_maj_appli\"
            If Not System.IO.Directory.Exists(pathEnvoieAppliMaj) Then
                System.IO.Directory.CreateDirectory(pathEnvoieAppliMaj)
            End If
            Dim strNameFic As String = "majsandifeed.zip"
            If VERSION_TEST Then
                strNameFic = "majsandifeedtest.zip"
            End If
            ' The previous archive is deleted so a failure later on leaves no old archive at this
            ' path.
            If System.IO.File.Exists(pathEnvoieAppliMaj + strNameFic) Then System.IO.File.Delete(pathEnvoieAppliMaj + strNameFic)
            Dim fileNames = System.IO.Directory.GetFiles(appPath) ' liste des noms de fichier de l'application situés dans self.appli_path


            ' An empty application folder yields an empty name, so GenererMAJ sends nothing.
            If fileNames.Count = 0 Then
                Return ""
            End If

            Using zipper As ZipFile = New ZipFile()
                zipper.Comment = "Exemple Logiciels - Jean Martin"

                ' Only the direct subfolders are listed; each is added whole by AddDirectory
                ' below.
                Dim directoryNames() As String = System.IO.Directory.GetDirectories(appPath) 'liste des noms de dossiers dans self.appli_path

                ' mise dans le ZipFile des fichers de base
                For Each Ffic As String In fileNames
                    If Dir(Ffic) <> "" Then
                        ' Lower-cased full paths are matched by substring, so any file whose path
                        ' contains trace.txt or tracelog.txt, such as mytrace.txt, stays out of
                        ' the archive.
                        If Not LCase(Ffic).Contains("trace.txt") And Not LCase(Ffic).Contains("tracelog.txt") Then
                            zipper.AddFile(Ffic, String.Empty)
                        End If
                    End If
                Next

                ' A threshold of -1 turns off parallel compression in the zip library.
                zipper.ParallelDeflateThreshold = -1

                ' mise dans le ZipFile des fichers dans les repertoires de base
                For Each dir As String In directoryNames
                    ' The archive folder name is the tail after appPath, e.g. appPath C:\a\ and
                    ' folder C:\a\fr give fr; app.publish is skipped in any letter case.
                    Dim strSousDir As String = Right(dir, dir.Length - appPath.Length)
                    If LCase(strSousDir) <> "app.publish" Then
                        zipper.AddDirectory(dir, strSousDir)
                    End If
                Next
                zipper.AddDirectory("RenommerApplication") ' sert à mettre le nom du dossier à crer
                ' mise des fichiers l'application pour le renommeur
                Dim directoryPath As String


                directoryPath = System.IO.Directory.GetParent(appPath).FullName
                directoryPath = System.IO.Directory.GetParent(appPath).FullName
                ' Each file found in the folder built here is added under the RenommerApplication
                ' folder of the archive; a missing folder throws, and the catch then returns an
                ' empty name.
                directoryPath = System.IO.Directory.GetParent(appPath).FullName + "/RenommerApplicationSandifeed/bin/debug"

                For Each filename As String In System.IO.Directory.GetFiles(directoryPath)
                    zipper.AddFile(filename, "RenommerApplication")
                Next

                zipper.Save(pathEnvoieAppliMaj + strNameFic)
            End Using

            ' Only the name is returned; EnvoieMAJ rebuilds the full path from the temp upload
            ' folder.
            Return strNameFic
        Catch ex As Exception
            ' Any failure is logged and reported as an empty name, which stops the publication.
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return ""
        End Try
    End Function


    Private Shared Function EnvoieMAJ(ByVal nomArchive As String) As Boolean

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' An empty URL means no writable server, and the method returns False without touching any
        ' file.
        Dim cheminURL As String = Connexion.ControleURLAccessibleEcriture(URLEcriture.SolviviaFtpPublique)
        If cheminURL <> "" Then
            Try
                ' adresse du serveur
                Dim serverPath As String = "/setupsandifeed/"
                Dim fichierVersion As String = EnvoieMAJApplication.GetVersionName()
                ' The remote version file is deleted first, the archive is uploaded next and the
                ' new version file last, so a new version file appears only after the archive
                ' arrived; any False stops the chain and returns False.
                If Connexion.EffaceFichierFTP(cheminURL + serverPath, fichierVersion) Then
                    If Connexion.EcritureFichier(Declarations.REP_TEMP & "Envoie_maj_appli\" + nomArchive, nomArchive, cheminURL + serverPath, False) Then
                        ' The local version file from GetVersionFile is uploaded under the name
                        ' returned by EnvoieMAJApplication.GetVersionName.
                        If Connexion.EcritureFichier(GetVersionFile(), fichierVersion, cheminURL + serverPath, False) Then
                            Dim assInfoFichier As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
                            Dim sPathApplication As String = Left$(assInfoFichier.Location, assInfoFichier.Location.Length - Len(assInfoFichier.ManifestModule.Name))
                            ' When the running folder equals one fixed path, the sent archive is
                            ' moved into a fixed folder, replacing any file of that name there;
                            ' otherwise the local copy is deleted.
                            If sPathApplication = "C:\Users\Utilisateur\Documents\Dev\Sandifeed\SandifeedTest\bin\Debug\" Then
                                Dim strAppliPath As String = "C:\Users\Utilisateur\Documents\Dev\Sandifeed\SandifeedInstaller\SandifeedInstaller\ApplicationSandifeed\"

                                System.IO.File.Delete(strAppliPath + nomArchive)
                                System.IO.File.Move(REP_TEMP & "Envoie_maj_appli\" + nomArchive, strAppliPath + nomArchive)
                            Else
                                System.IO.File.Delete(REP_TEMP & "Envoie_maj_appli\" + nomArchive)
                            End If

                            Return True
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Exceptions from the uploads or the file moves are logged and turned into False.
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return False
            End Try
        End If

        Return False
    End Function


    Private Shared Sub GenererFichierVersion(ByVal version As String)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim fileName As String = GetVersionFile()
        ' The old file is removed so the new one holds just the one version line.
        If System.IO.File.Exists(fileName) Then
            System.IO.File.Delete(fileName)
        End If


        Using writer As System.IO.StreamWriter = New System.IO.StreamWriter(fileName, False)
            writer.WriteLine(version)
        End Using
    End Sub

    Private Shared Function GetVersionFile() As String
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Fixed path in the temp folder, shared by GenererFichierVersion and the upload in
        ' EnvoieMAJ.
        Return REP_TEMP + "version.txt"
    End Function


End Class
