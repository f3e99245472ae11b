Imports System.IO
Imports System.Windows.Input
Imports Ionic.Zip

''' <summary>
''' Publishes the local translation database as a zip plus a timestamp file over FTP, and on the
''' receiving side VerifierMAJ downloads and unpacks a newer archive into the translation folder.
''' ControleAccessibilite must be called before EnvoieMAJ because it fills the URL prefix used for
''' all uploads.
''' </summary>
Public Class EnvoieMAJTraduction
    Implements IEnvoieMAJDonnees
    Private _fichierAEnvoyer As FichierAEnvoyer
    Private _fichierVersion As FichierAEnvoyer
    ''' <summary>
    ''' Set by ControleAccessibilite; empty until then.
    ''' </summary>
    Private _cheminURL As String = ""

    Public Sub New()
        ' The archive is built in the temp folder and uploaded under the same file name into the
        ' data folder.
        _fichierAEnvoyer = New FichierAEnvoyer(REP_TEMP + "maj_traduction.zip", GetServerPath(), "maj_traduction.zip")
        ' Bare local name: the timestamp file is written to and uploaded from the current
        ' directory.
        _fichierVersion = New FichierAEnvoyer("versionTraduction.txt", GetServerPath(), "versionTraduction.txt")
    End Sub

    Private Function GetTraductionName() As String
        Return REP_TRADUCTION + "/Traduction.sdf"
    End Function

    Public Function ValiderEnvoie() As Boolean Implements IEnvoieMAJDonnees.ValiderEnvoie
        ' Sending is refused with a message when the translation database file is absent.
        If Not System.IO.File.Exists(GetTraductionName()) Then
            FunctionsApplication.MsgBox(TraitementChaines.Traduire(("Pas de fichier traduction !")))
            Return False
        End If
        Return True
    End Function

    Private Function GetServerPath() As String
        Return "/donneesappli/"
    End Function

    Public Sub PreparerFichier() Implements IEnvoieMAJDonnees.PreparerFichier
        ' Only the one database file is zipped, at the archive root; no exception is caught here,
        ' so a zip failure leaves EnvoieMAJ as an exception.
        Using zipper As ZipFile = New ZipFile()
            zipper.Comment = "Exemple Logiciels - Jean Martin"
            zipper.AddFile(GetTraductionName(), String.Empty)
            zipper.Save(_fichierAEnvoyer.GetLocalPath)
        End Using
    End Sub

    Private Function SupprimerFichierVersion(ByVal cheminURL As String) As Boolean
        Return Connexion.EffaceFichierFTP(cheminURL + _fichierVersion.GetServerPath(), _fichierVersion.GetServerName())
    End Function

    Private Function MettreAJourFichierVersion(ByVal cheminURL As String) As Boolean
        GenererFichierVersion()
        ' The local path and the server name are the same bare name that GenererFichierVersion
        ' just wrote.
        Return Connexion.EcritureFichier(_fichierVersion.GetServerName(), _fichierVersion.GetServerName(), cheminURL + GetServerPath(), False)
    End Function

    Private Sub GenererFichierVersion()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim fileName As String = _fichierVersion.GetServerName()
        If System.IO.File.Exists(fileName) Then
            System.IO.File.Delete(fileName)
        End If


        Using writer As System.IO.StreamWriter = New System.IO.StreamWriter(fileName, False)
            ' The file holds the current local date and time as text; VerifierMAJ reads this line
            ' back with IsDate and CDate to decide whether to download.
            writer.WriteLine(Date.Now)
        End Using
    End Sub

    Public Sub UpdateDateMAJ()
        ' The send time goes both into the global and into the APPLICATIONS section of the ini
        ' file; being later than the timestamp just uploaded, it keeps this machine's own
        ' VerifierMAJ from downloading the same archive back.
        DATE_MAJ_TRADUCTION_INTERNET = Date.Now

        WritePrivateProfileString("APPLICATIONS", "DATE_MAJ_TRADUCTION_INTERNET", DATE_MAJ_TRADUCTION_INTERNET, NOM_FICHIER_INI)
    End Sub


    Public Function EnvoieMAJ() As Boolean Implements IEnvoieMAJDonnees.EnvoieMAJ
        PreparerFichier()

        ' Same order as the other senders: the old timestamp file is removed first and the new one
        ' is uploaded only after the archive, and any False returns False without the date update
        ' or reminder.
        If SupprimerFichierVersion(_cheminURL) Then
            If Connexion.EcritureFichier(_fichierAEnvoyer.GetLocalPath, _fichierAEnvoyer.GetServerName, _cheminURL + _fichierAEnvoyer.GetServerPath, False) Then
                If MettreAJourFichierVersion(_cheminURL) Then
                    UpdateDateMAJ()
                    ' The arrow cursor is shown for the reminder dialog and the wait cursor is set
                    ' back afterwards.
                    Mouse.OverrideCursor = Cursors.Arrow
                    FunctionsApplication.MsgBox(TraitementChaines.Traduire(("Avez-vous bien pensé à envoyer les fichiers de référence pour la traduction des paramètres ? Faites-le si ça n'est pas le cas.")))
                    Mouse.OverrideCursor = Cursors.Wait
                    Return True
                End If
            End If
        End If

        Return False
    End Function

    Public Sub VerifierMAJ() Implements IEnvoieMAJDonnees.VerifierMAJ
        Dim serverDateMaj As String
        Dim bRes As Boolean
        Dim bForceMAJ As Boolean = False

        ' A missing local database forces a download regardless of dates, but only for a
        ' non-French language, a developer or an administrator session.
        If Dir(REP_TRADUCTION & "\TRADUCTION.SDF") = "" And
            (LANGUE_TXT <> "FRANCAIS" Or DEVELOPPEUR Or ADMINISTRATEUR) Then
            bForceMAJ = True
            EcritLog("MAJDonneesApplication:On force")
        End If


        Try
            ' The translation database is closed for the whole update so its file can be
            ' overwritten; the first Try swallows every exception, so the reopen in the second Try
            ' always runs.
            CloseBaseTraduction()
            ' Without an open internet connection nothing is downloaded, and the database is still
            ' reopened below.
            If CONNEXION_ADSL_OUVERTE Then
                EcritLog("MAJDonneesApplication:Connexion ouverte")

                Dim URL As String
                Dim _path As String = _fichierVersion.GetServerPath()
                URL = Connexion.RenvoieURL(URLEcriture.SolviviaFtpPublique)
                ' Downloads the timestamp file into the temp folder; only a successful read leads
                ' to the date comparison.
                bRes = Connexion.LectureFichierInternet(URL + _fichierVersion.GetServerPath(), _fichierVersion.GetServerName(), REP_TEMP)

                If bRes Then
                    EcritLog("MAJDonneesApplication:Lecture Ok ")
                Else
                    EcritLog("MAJDonneesApplication:Lecture Not ok ")
                End If
                If bRes Then
                    If Dir(REP_TEMP & _fichierVersion.GetServerName()) <> "" Then
                        ' Only the first line is read, the date written by GenererFichierVersion
                        ' on the sending side.
                        Using reader As System.IO.StreamReader = New System.IO.StreamReader(REP_TEMP & _fichierVersion.GetServerName())
                            serverDateMaj = reader.ReadLine()
                        End Using

                        If IsDate(serverDateMaj) Then
                            EcritLog("MAJDonneesApplication:Date lue - " & serverDateMaj)
                            ' The server date must exceed the stored date by more than one second:
                            ' with a stored 10:00:00, a server 10:00:01 is ignored and 10:00:02
                            ' triggers the download; bForceMAJ bypasses the comparison.
                            If CDate(serverDateMaj) > DateAdd("s", 1, DATE_MAJ_TRADUCTION_INTERNET) Or bForceMAJ Then
                                bRes = Connexion.LectureFichierInternet(URL + _fichierAEnvoyer.GetServerPath(), _fichierAEnvoyer.GetServerName(), REP_TEMP)
                                If bRes Then
                                    EcritLog("MAJDonneesApplication:Lecture archive Ok")
                                    If Dir(REP_TEMP & _fichierAEnvoyer.GetServerName()) <> "" Then
                                        EcritLog("MAJDonneesApplication:Dezzipage")
                                        Try
                                            ' Before anything is extracted, every entry's resolved
                                            ' path is checked to stay inside the translation
                                            ' folder; otherwise nothing is extracted and the
                                            ' update counts as failed.
                                            If Not ArchiveResteDansDossier(REP_TEMP & _fichierAEnvoyer.GetServerName(), REP_TRADUCTION) Then
                                                EcritLog("MAJDonneesApplication:Probleme de dezzipage")
                                                bRes = False
                                                Exit Try
                                            End If
                                            ' Existing files are overwritten without prompting,
                                            ' then the downloaded archive is removed from the temp
                                            ' folder.
                                            ExtractArchive(REP_TEMP & _fichierAEnvoyer.GetServerName(), REP_TRADUCTION, Ionic.Zip.ExtractExistingFileAction.OverwriteSilently)
                                            File.Delete(REP_TEMP & _fichierAEnvoyer.GetServerName())
                                        Catch ex As Exception
                                            EcritLog("MAJDonneesApplication:Probleme de dezzipage")
                                            bRes = False
                                        End Try
                                    End If
                                End If
                                ' bRes is False when the archive download, the folder check or the
                                ' extraction failed, and then the stored date stays unchanged so
                                ' the next check tries again.
                                If bRes Then
                                    ' The server's text is stored as read and persisted to the ini
                                    ' file under the same key that UpdateDateMAJ writes.
                                    DATE_MAJ_TRADUCTION_INTERNET = serverDateMaj

                                    WritePrivateProfileString("APPLICATIONS", "DATE_MAJ_TRADUCTION_INTERNET", DATE_MAJ_TRADUCTION_INTERNET, NOM_FICHIER_INI)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
        Try
            OpenBaseTraduction()
        Catch ex As Exception

        End Try
    End Sub

    Private Shared Function ArchiveResteDansDossier(ByVal cheminArchive As String, ByVal dossier As String) As Boolean
        ' An empty folder means the current directory; a trailing separator is added so that a
        ' sibling such as C:\t2 is not taken as lying inside C:\t.
        Dim racine As String = Path.GetFullPath(If(String.IsNullOrEmpty(dossier), ".", dossier))
        If Not racine.EndsWith(Path.DirectorySeparatorChar.ToString()) Then racine += Path.DirectorySeparatorChar
        Using archive As ZipFile = ZipFile.Read(cheminArchive)
            For Each entree As ZipEntry In archive
                ' Combining and normalising resolves .. segments, e.g. entry ..\x.txt under C:\t\
                ' resolves to C:\x.txt and fails the prefix test; the test ignores letter case.
                Dim cible As String = Path.GetFullPath(Path.Combine(racine, entree.FileName))
                If Not cible.StartsWith(racine, StringComparison.OrdinalIgnoreCase) Then Return False
            Next
        End Using
        Return True
    End Function

    Public Function ControleAccessibilite() As Boolean Implements IEnvoieMAJDonnees.ControleAccessibilite
        ' An empty result means no writable server was found, and the method returns False.
        _cheminURL = Connexion.ControleURLAccessibleEcriture(URLEcriture.SolviviaFtpPublique)
        If _cheminURL = "" Then
            Return False
        End If
        Return True
    End Function
End Class
