''' <summary>
''' Packages the files of a fixed sibling build folder into a zip and publishes it over FTP,
''' together with a version text file holding the file version of the executable in that folder.
''' ControleAccessibilite must run first, because it stores the write URL that EnvoieMAJ prefixes to
''' every remote path. EnvoieMAJ then rebuilds the archive through PreparerFichier and uploads only
''' when the _archivePreparee flag set there is True. The test build switch selects separate archive
''' and version file names.
''' </summary>
Public Class EnvoieMAJRenommer
    Implements IEnvoieMAJDonnees
    Private _fichierAEnvoyer As FichierAEnvoyer
    Private _fichierVersion As FichierAEnvoyer
    ''' <summary>
    ''' Filled by ControleAccessibilite; until then remote paths are built without any server
    ''' prefix.
    ''' </summary>
    Private _cheminURL As String = ""
    ''' <summary>
    ''' True only after the last PreparerFichier call saved the archive without error.
    ''' </summary>
    Private _archivePreparee As Boolean = False

    Public Sub New()
        ' The archive is built in the temp upload folder and keeps the same file name on the
        ' server, since GetApplicationName and GetArchiveName return identical names.
        _fichierAEnvoyer = New FichierAEnvoyer(GetArchivePath() + GetArchiveName(), GetServerPath(), GetApplicationName())
        ' The version file's local path is a bare file name, so it is written and uploaded
        ' relative to the process's current directory.
        _fichierVersion = New FichierAEnvoyer(GetVersionName(), GetServerPath(), GetVersionName())
    End Sub

    Private Function GetApplicationName() As String
        Dim strNameFic As String = "majrenommer.zip"
        If VERSION_TEST Then
            strNameFic = "majrenommertest.zip"
        End If
        Return strNameFic
    End Function

    Private Function GetAppPath() As String
        Dim assInfoFichier As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
        ' Strips the module file name from the assembly location to keep its folder, e.g.
        ' C:\w\App\bin\Debug\App.exe minus App.exe gives C:\w\App\bin\Debug\.
        Dim sPathApplication As String = Left$(assInfoFichier.Location, assInfoFichier.Location.Length - Len(assInfoFichier.ManifestModule.Name))
        Dim directoryPath As String

        ' GetParent on a path ending in a separator returns that same folder, so the three Parent
        ' steps climb from Debug to bin, App and then C:\w in the example above, and the fixed
        ' build folder name is appended to that.
        directoryPath = System.IO.Directory.GetParent(sPathApplication).Parent.Parent.Parent.FullName + "/RenommerApplicationSandifeed/bin/debug/"
        Return directoryPath
    End Function

    Public Function ValiderEnvoie() As Boolean Implements IEnvoieMAJDonnees.ValiderEnvoie
        ' Only a developer session may publish; any other user sees a message and gets False.
        If DEVELOPPEUR Then
            Return True
        Else
            FunctionsApplication.MsgBox(TraitementChaines.Traduire(("Pas de fichier d'application !")))
            Return False
        End If
    End Function

    Private Function GetArchivePath() As String
        ' The shared temp upload folder is created on demand and reused when it already exists.
        Dim pathEnvoieAppliMaj As String = REP_TEMP + "Envoie_maj_appli\"
        If Not System.IO.Directory.Exists(pathEnvoieAppliMaj) Then
            System.IO.Directory.CreateDirectory(pathEnvoieAppliMaj)
        End If
        Return pathEnvoieAppliMaj
    End Function

    Private Function GetArchiveName() As String
        Dim strNameFic As String = "majrenommer.zip"
        If VERSION_TEST Then
            strNameFic = "majrenommertest.zip"
        End If
        Return strNameFic
    End Function

    Private Function GetServerPath() As String
        Return "/setupsandifeed/"
    End Function

    Private Function GetVersionName() As String
        Dim strNameFic As String = "versionrenommer.txt"
        If VERSION_TEST Then
            strNameFic = "versionrenommertest.txt"
        End If
        Return strNameFic
    End Function

    Public Sub PreparerFichier() Implements IEnvoieMAJDonnees.PreparerFichier
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Reset first so a failed build leaves EnvoieMAJ refusing to send a stale archive.
        _archivePreparee = False
        Try
            ' The previous archive is removed so that a failure later on leaves no old archive at
            ' this path.
            If System.IO.File.Exists(_fichierAEnvoyer.GetLocalPath) Then System.IO.File.Delete(_fichierAEnvoyer.GetLocalPath)
            Dim fileNames = System.IO.Directory.GetFiles(GetAppPath()) ' liste des noms de fichier de l'application situés dans self.appli_path


            ' An empty build folder ends here with the flag still False, so nothing is sent.
            If fileNames.Count = 0 Then
                Exit Sub
            End If

            Using zipper As Ionic.Zip.ZipFile = New Ionic.Zip.ZipFile()
                zipper.Comment = "Exemple Logiciels - Jean Martin"

                For Each Ffic As String In fileNames
                    ' Dir returns an empty string for a path that no longer exists, so files
                    ' removed since the listing are skipped; only top-level files are taken, each
                    ' placed at the archive root.
                    If Dir(Ffic) <> "" Then
                        zipper.AddFile(Ffic, String.Empty)
                    End If
                Next

                ' A threshold of -1 turns off parallel compression in the zip library.
                zipper.ParallelDeflateThreshold = -1
                zipper.Save(_fichierAEnvoyer.GetLocalPath)
            End Using
            ' Reached only after Save returned; any exception is shown to the user and leaves the
            ' flag False.
            _archivePreparee = True
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message)
        End Try
    End Sub

    Private Function SupprimerFichierVersion(ByVal cheminURL As String) As Boolean
        Return Connexion.EffaceFichierFTP(cheminURL + GetServerPath(), GetVersionName())
    End Function

    Private Function MettreAJourFichierVersion(ByVal cheminURL As String) As Boolean
        GenererFichierVersion()
        ' Regenerates the local version text and uploads it, building the remote folder from the
        ' _cheminURL field plus the server path.
        Return Connexion.EcritureFichier(_fichierVersion.GetLocalPath, _fichierVersion.GetServerName(), _cheminURL + _fichierVersion.GetServerPath(), False)
    End Function

    Private Sub GenererFichierVersion()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim version As String = ""

        ' The version is read from the executable inside the same folder that is zipped, so
        ' archive and version file describe the same build.
        Dim pathApplication As String = GetAppPath() + "/RenommerApplicationSandifeed.exe"

        version = FileVersionInfo.GetVersionInfo(pathApplication).FileVersion

        Dim fileName As String = GetVersionName()
        ' Any older local version file is deleted so the new one holds exactly one line.
        If System.IO.File.Exists(fileName) Then
            System.IO.File.Delete(fileName)
        End If


        Using writer As System.IO.StreamWriter = New System.IO.StreamWriter(fileName, False)
            writer.WriteLine(version)
        End Using
    End Sub

    Public Function EnvoieMAJ() As Boolean Implements IEnvoieMAJDonnees.EnvoieMAJ
        ' The archive is always rebuilt before sending, so a send never reuses an earlier zip.
        PreparerFichier()
        If Not _archivePreparee Then
            Return False
        End If

        ' The remote version file is deleted before the archive upload and rewritten last, so a
        ' new version file appears only after the archive was sent; a False at any step skips the
        ' later ones and returns False.
        If SupprimerFichierVersion(_cheminURL) Then
            If Connexion.EcritureFichier(_fichierAEnvoyer.GetLocalPath, _fichierAEnvoyer.GetServerName, _cheminURL + _fichierAEnvoyer.GetServerPath, False) Then
                If MettreAJourFichierVersion(_cheminURL) Then
                    Return True
                End If

            End If
        End If


        Return False
    End Function

    ''' <summary>
    ''' Does nothing for this kind of update.
    ''' </summary>
    Public Sub VerifierMAJ() Implements IEnvoieMAJDonnees.VerifierMAJ

    End Sub

    Public Function ControleAccessibilite() As Boolean Implements IEnvoieMAJDonnees.ControleAccessibilite
        ' An empty result means no writable server was found, and the method returns False.
        _cheminURL = Connexion.ControleURLAccessibleEcriture(URLEcriture.SolviviaFtpPublique)
        If _cheminURL = "" Then
            Return False
        End If
        Return True
    End Function
End Class
