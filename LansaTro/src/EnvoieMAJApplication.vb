' Builds a zip update package from the running application's folder, uploads it by FTP with a
' version text file, then copies the package into a local installer folder. EnvoieMAJ drives the
' sequence: PreparerFichier writes the archive and sets _preparationReussie; the server's version
' file is deleted; the archive is uploaded; a new version file holding the executing assembly's
' file version is written and uploaded; and the archive is copied locally. ControleAccessibilite
' must run first, because it fills _cheminURL, which prefixes every server path.
' GestionInterfaces.ApplicationJalveLio.Icownic picks which of the two archives is built and sent,
' and VERSION_TEST switches every file name to its test variant.
Imports System.IO
Imports System.IO.Packaging
Imports Ionic
Imports Ionic.Zip
Imports System.Reflection

Public Class EnvoieMAJApplication
    Implements IEnvoieMAJDonnees
    ''' <summary>
    ''' Both archive descriptors share the server folder from GetServerPath, and their local paths
    ''' sit in the work folder returned by GetArchivePath.
    ''' </summary>
    Dim _fichierAEnvoyerSandifeed As FichierAEnvoyer
    Dim _fichierAEnvoyerIcownic As FichierAEnvoyer
    ''' <summary>
    ''' The local path is only the bare file name, so the version file is written to and read from
    ''' the process's current directory.
    ''' </summary>
    Dim _fichierVersion As FichierAEnvoyer
    ''' <summary>
    ''' This stays empty until ControleAccessibilite succeeds, and EnvoieMAJ puts it in front of
    ''' each server path.
    ''' </summary>
    Dim _cheminURL As String = ""
    ''' <summary>
    ''' PreparerFichier resets this to True on each call and sets it to False when the folder is
    ''' empty or a step throws. EnvoieMAJ checks it right after preparation.
    ''' </summary>
    Dim _preparationReussie As Boolean = True

    Sub New()
        ' GetArchivePath creates the work folder if it is missing, so building this object creates
        ' that folder on disk.
        _fichierAEnvoyerSandifeed = New FichierAEnvoyer(GetArchivePath() & GetArchiveName(), GetServerPath(), GetArchiveName())
        _fichierAEnvoyerIcownic = New FichierAEnvoyer(GetArchivePath() & GetArchiveIcownicName(), GetServerPath(), GetArchiveIcownicName())
        _fichierVersion = New FichierAEnvoyer(GetVersionName(), GetServerPath(), GetVersionName())
    End Sub

    Private Function GetApplicationName() As String
        Dim applicationName As String = "sandifeed.exe"
        If VERSION_TEST Then
            applicationName = "sandifeedtest.exe"
        End If
        Return applicationName
    End Function

    Private Function GetApplicatioIcownicName() As String
        Dim applicationName As String = "icownic.exe"
        If VERSION_TEST Then
            applicationName = "icownictest.exe"
        End If
        Return applicationName
    End Function

    Private Function GetAppPath() As String
        Dim MonAssembly As Assembly = System.Reflection.Assembly.GetExecutingAssembly
        ' Removes the module file name from the assembly location and keeps the directory with its
        ' trailing separator. For example, C:\app\bin\x.exe minus x.exe gives C:\app\bin\.
        Dim racinePath = Left(MonAssembly.Location, MonAssembly.Location.Length - Len(MonAssembly.ManifestModule.Name))

        Return racinePath
    End Function

    Public Function ValiderEnvoie() As Boolean Implements IEnvoieMAJDonnees.ValiderEnvoie
        ' Sending is allowed only when DEVELOPPEUR is set; otherwise the user sees a message and
        ' gets False.
        If DEVELOPPEUR Then
            Return True
        Else
            MsgBox(Traduire("Pas de fichier d'application !"))
            Return False
        End If
    End Function

    Private Function GetArchivePath() As String
        Dim path = REP_TEMP & "Envoie_maj_appli\"
        If Not Directory.Exists(path) Then
            Directory.CreateDirectory(path)
        End If
        Return path
    End Function

    Private Function GetArchiveName() As String
        Dim versionName = "majsandifeed.zip"
        If VERSION_TEST Then
            versionName = "majsandifeedtest.zip"
        End If
        Return versionName
    End Function

    Private Function GetArchiveIcownicName() As String
        Dim versionName = "majicownic.zip"
        If VERSION_TEST Then
            versionName = "majicownictest.zip"
        End If
        Return versionName
    End Function

    Private Function GetServerPath() As String
        Return "/setupsandifeed/"
    End Function

    ''' <summary>
    ''' test is a nullable Boolean, and when it is left as Nothing it falls back to VERSION_TEST.
    ''' For example, with Icownic set and test True the result is version_icownictest.txt, and with
    ''' neither it is version.txt.
    ''' </summary>
    Public Shared Function GetVersionName(Optional test? As Boolean = Nothing) As String
        Dim versionName = "version"

        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            versionName = "version_icownic"
        End If

        If IsNothing(test) Then
            test = VERSION_TEST
        End If

        If test Then
            versionName = versionName + "test.txt"
        Else
            versionName = versionName & ".txt"
        End If

        Return versionName
    End Function

    Sub PreparerFichier() Implements IEnvoieMAJDonnees.PreparerFichier
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim listeFichiers() As String
        Dim listeFichiersNonTemporaires As List(Of String)
        Dim subFolderNames() As String

        _preparationReussie = True
        Try
            If File.Exists(_fichierAEnvoyerSandifeed.GetLocalPath) Then
                File.Delete(_fichierAEnvoyerSandifeed.GetLocalPath())
            End If
            If File.Exists(_fichierAEnvoyerIcownic.GetLocalPath) Then
                File.Delete(_fichierAEnvoyerIcownic.GetLocalPath())
            End If

            ' Climbs parent directories from the executable folder to reach the SandifeedRenommer
            ' build output, then removes stale copies of both archives there.
            Dim parentPath As String = Directory.GetParent(GetAppPath()).FullName
            parentPath = Directory.GetParent(parentPath).FullName
            parentPath = Directory.GetParent(parentPath).FullName
            parentPath = Directory.GetParent(parentPath).FullName
            parentPath = Directory.GetParent(parentPath).FullName + "/SandifeedRenommer/bin/debug"
            If File.Exists(parentPath + "/" + GetArchiveName()) Then
                File.Delete(parentPath + "/" + GetArchiveName())
            End If
            If File.Exists(parentPath + "/" + GetArchiveIcownicName()) Then
                File.Delete(parentPath + "/" + GetArchiveIcownicName())
            End If


            Dim fichierAEnvoyer As FichierAEnvoyer
            If GestionInterfaces.ApplicationJalveLio.Icownic Then
                fichierAEnvoyer = _fichierAEnvoyerIcownic
            Else
                fichierAEnvoyer = _fichierAEnvoyerSandifeed
            End If

            Dim appDirectory As String
            ' fichierAEnvoyer was just chosen from the same flag, so one of the first two branches
            ' matches and the running application's own folder is packaged.
            If GestionInterfaces.ApplicationJalveLio.Icownic And fichierAEnvoyer.Equals(_fichierAEnvoyerIcownic) Then
                appDirectory = GetAppPath()
            ElseIf Not GestionInterfaces.ApplicationJalveLio.Icownic And fichierAEnvoyer.Equals(_fichierAEnvoyerSandifeed) Then
                appDirectory = GetAppPath()
            ElseIf GestionInterfaces.ApplicationJalveLio.Icownic Then
                'ajout automatique de l'application icownic
                appDirectory = Directory.GetParent(GetAppPath()).FullName
                appDirectory = Directory.GetParent(appDirectory).FullName + "/Sandifeed/"
            Else
                'ajout automatique de l'application sandifeed
                appDirectory = Directory.GetParent(GetAppPath()).FullName
                appDirectory = Directory.GetParent(appDirectory).FullName + "/Icownic/"
            End If

            'determiner les données à mettre à jour
            listeFichiers = Directory.GetFiles(appDirectory)
            ' With no files in the folder, no archive is written, and EnvoieMAJ stops before the
            ' upload.
            If listeFichiers.Count = 0 Then
                _preparationReussie = False
                Exit Sub
            End If

            ' The Using block disposes the ZipFile even when a later step throws into the Catch
            ' below.
            Using zip1 As Ionic.Zip.ZipFile = New Ionic.Zip.ZipFile
                zip1.Comment = "Northwind Editions - Jean Exemple"

                subFolderNames = Directory.GetDirectories(appDirectory)

                Dim AppliToSkip As String
                ' Files of the other variant are left out by name: its .exe and a manifest name
                ' made by replacing "exe" with "application". For example, packaging the default
                ' variant skips icownic.exe and icownic.application.
                If fichierAEnvoyer.Equals(_fichierAEnvoyerSandifeed) Then
                    AppliToSkip = GetApplicatioIcownicName()
                Else
                    AppliToSkip = GetApplicationName()
                End If
                Dim otherApplicationNameWithoutExe As String = Replace(AppliToSkip, "exe", "application")

                For Each path_ In listeFichiers
                    If Not (Dir(path_, FileAttribute.Normal) = "") Then
                        ' Logs, debug symbols and the zip library are left out. The tests run on
                        ' the lower-cased full path, so a folder name that contains one of these
                        ' strings also excludes the file.
                        If Not LCase(path_).Contains("trace.txt") _
                        And Not LCase(path_).Contains("tracelog.txt") _
                        And Not LCase(path_).EndsWith(".pdb") _
                        And Not LCase(path_).Contains("ionic.zip.dll") _
                        And Not LCase(path_).Contains(AppliToSkip) _
                        And Not LCase(path_).Contains(otherApplicationNameWithoutExe) Then
                            ' An empty archive directory places each file at the root of the
                            ' archive.
                            zip1.AddFile(path_, String.Empty)
                        End If
                    End If
                Next
                ' A threshold of -1 turns off the library's parallel deflate.
                zip1.ParallelDeflateThreshold = -1

                'liste des dossier à ne pas traiter: 
                '-application
                '-application old
                '-temp
                '-application tempo

                listeFichiersNonTemporaires = New List(Of String)
                ' These are compared with lower-cased relative folder names, so every entry must
                ' be lower case.
                listeFichiersNonTemporaires.Add("app.publish")
                listeFichiersNonTemporaires.Add("application")
                listeFichiersNonTemporaires.Add("applicationold")
                listeFichiersNonTemporaires.Add("applicationtemp")
                listeFichiersNonTemporaires.Add("temp")

                For Each nom As String In subFolderNames
                    Dim path As String
                    ' Right trims the appDirectory prefix to leave a relative name. For example,
                    ' C:\app\data with C:\app\ gives data. This depends on appDirectory ending
                    ' with a separator, as GetAppPath's result does.
                    path = Right(nom, nom.Length - appDirectory.Length)
                    If Not listeFichiersNonTemporaires.Contains(LCase(path)) Then
                        zip1.AddDirectory(nom, path)
                    End If
                Next

                Dim racinePath = Directory.GetParent(appDirectory).FullName
                racinePath = Directory.GetParent(racinePath).FullName
                racinePath = Directory.GetParent(racinePath).FullName
                racinePath = Directory.GetParent(racinePath).FullName
                racinePath = Directory.GetParent(racinePath).FullName + "/SandifeedRenommer/bin/debug"
                ' The renaming helper's build output goes into the archive under
                ' RenommerApplication.
                zip1.AddDirectory(racinePath, "RenommerApplication")
                ' The archive is written to the local path of the chosen descriptor, which
                ' EnvoieMAJ uploads next.
                zip1.Save(fichierAEnvoyer.GetLocalPath)
            End Using

        Catch ex As Exception
            ' Any failure shows its message and marks preparation as failed, so EnvoieMAJ returns
            ' False before any FTP call.
            _preparationReussie = False
            MsgBox(ex.Message)
            Exit Sub

        End Try

    End Sub

    Private Function SupprimerFichierVersion(cheminURL As String) As Boolean
        ' Deleting the version file before the archive upload means the server gets a version file
        ' again only after the archive upload succeeds.
        Return EffaceFichierFTP(cheminURL + GetServerPath, GetVersionName())
    End Function

    Private Function MettreAJourFichierVersion(cheminURL As String) As Boolean
        'recuperer le numéro de version
        GenererFichierVersion()

        'envoi du fichier version.txt
        Return EcritureFichier(_fichierVersion.GetLocalPath, _fichierVersion.GetServerName, _cheminURL + _fichierVersion.GetServerPath, False)

    End Function

    Private Sub MettreAJourFichierInstallation()
        Dim MonAssembly As Assembly = System.Reflection.Assembly.GetExecutingAssembly
        Dim racinePath = Left(MonAssembly.Location, MonAssembly.Location.Length - Len(MonAssembly.ManifestModule.Name))

        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            ' The installer folder is found by a case-sensitive substring replace on
            ' REP_EXECUTABLE. File.Copy fails when the target exists, so the old archive is
            ' deleted first.
            Dim parentPath As String = REP_EXECUTABLE.Replace("\Sandifeed\bin\Debug\Icownic", "\SandifeedRenommer")
            System.IO.File.Delete(parentPath + "\" + GetArchiveIcownicName)

            'copie du fichier à envoyer dans le dossier install
            System.IO.File.Copy(REP_TEMP + "Envoie_maj_appli\" + GetArchiveIcownicName, parentPath + "\" + GetArchiveIcownicName)
        Else
            Dim parentPath As String = REP_EXECUTABLE.Replace("\Sandifeed\bin\Debug\Sandifeed", "\SandifeedRenommer")
            System.IO.File.Delete(parentPath + "\" + GetArchiveName)

            'copie du fichier à envoyer dans le dossier install
            System.IO.File.Copy(REP_TEMP + "Envoie_maj_appli\" + GetArchiveName, parentPath + "\" + GetArchiveName)
        End If
    End Sub

    Private Sub GenererFichierVersion()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim versionName = ""

        Dim myAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly

        ' If the assembly file is not found, versionName stays empty and an empty line is written.
        If System.IO.File.Exists(myAssembly.Location) Then
            versionName = System.Diagnostics.FileVersionInfo.GetVersionInfo(myAssembly.Location).FileVersion
        End If


        'création d'un fichier version sur le pc local
        Dim cheminVersion = GetVersionName()
        ' The name comes from GetVersionName, so it matches the local path _fichierVersion
        ' uploads.
        If File.Exists(cheminVersion) Then
            File.Delete(cheminVersion)
        End If
        Using sw As New StreamWriter(cheminVersion, False)
            sw.WriteLine(versionName)
        End Using

    End Sub

    Public Function EnvoieMAJ() As Boolean Implements IEnvoieMAJDonnees.EnvoieMAJ
        PreparerFichier()
        ' Nothing is uploaded when preparation failed or found no files.
        If Not _preparationReussie Then
            Return False
        End If

        Dim FichierCopie As Boolean = True
        FichierCopie = False

        'si fichier sur le ftp, le copier
        If FichierCopie Then
            MettreAJourFichierInstallation()
            Return True
        End If

        ' Steps run in order and each must succeed: delete the version file, upload the archive,
        ' upload the new version file, then copy locally. A failure at any step returns False and
        ' skips the rest.
        If SupprimerFichierVersion(_cheminURL) Then
            If GestionInterfaces.ApplicationJalveLio.Icownic Then
                If EcritureFichier(_fichierAEnvoyerIcownic.GetLocalPath, _fichierAEnvoyerIcownic.GetServerName, _cheminURL + _fichierAEnvoyerIcownic.GetServerPath, False) Then
                    If MettreAJourFichierVersion(_cheminURL) Then
                        MettreAJourFichierInstallation()
                        Return True
                    End If
                End If
            Else
                If EcritureFichier(_fichierAEnvoyerSandifeed.GetLocalPath, _fichierAEnvoyerSandifeed.GetServerName, _cheminURL + _fichierAEnvoyerSandifeed.GetServerPath, False) Then
                    If MettreAJourFichierVersion(_cheminURL) Then
                        MettreAJourFichierInstallation()
                        Return True
                    End If
                End If
            End If
        End If
        Return False
    End Function

    Sub VerifierMAJ() Implements IEnvoieMAJDonnees.VerifierMAJ
    End Sub

    Public Function ControleAccessibilite() As Boolean Implements IEnvoieMAJDonnees.ControleAccessibilite
        _cheminURL = ControleURLAccessibleEcriture(URLEcriture.SolviviaFtpPublique)
        ' An empty path means no writable FTP location was found.
        If _cheminURL = "" Then
            Return False
        Else
            Return True
        End If
    End Function


End Class
