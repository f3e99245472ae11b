' Entry point for remote file operations: each shared method picks a connection object through
' RenvoieConnexion, forwards one call to it and turns any exception into a logged False or an
' empty list. The synchro flag selects the SFTP connection; otherwise the Ecriture_HTTP flag
' chooses between the HTTPS and the plain FTP connection, and the delete and listing helpers
' always pass False. A new connection object is created for every call, so no connection state is
' kept between operations. Two probes test reading and writing by downloading and uploading a
' small test file through the temporary folder REP_TEMP.
Imports System.IO

Namespace Services.Connexion
Public Class GestionConnexion
    ''' <summary>
    ''' Tests reading by downloading toto.txt from the remote root folder into REP_TEMP; the answer
    ''' is whatever DownloadFile of the chosen connection reports.
    ''' </summary>
    Friend Shared Function ValiderPossibiliteLecture(Optional ByVal synchro As Boolean = False) As Boolean
        Try
            Dim conn As IConnexion = GestionConnexion.RenvoieConnexion(synchro)
            Return LectureFichier("", "toto.txt", REP_TEMP, synchro)
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try
    End Function
    Friend Shared Function ValiderPossibiliteEcriture(Optional ByVal synchro As Boolean = False) As Boolean
        Try
            Const nomfichierTestEcriture As String = "TOTO.TXT"
            ' The local path is REP_TEMP joined by plain concatenation, so REP_TEMP needs a
            ' trailing separator; a failure to write the file is only logged and the upload is
            ' still attempted.
            GenererFichierTest(REP_TEMP + nomfichierTestEcriture)
            Dim conn As IConnexion = GestionConnexion.RenvoieConnexion(synchro)
            ' Uploads to the remote root under the same name, and the Boolean from UploadFile is
            ' the result of the probe.
            Return conn.UploadFile(REP_TEMP + nomfichierTestEcriture, "", nomfichierTestEcriture)
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try
    End Function
    Friend Shared Function EcritureFichier(ByVal cheminFichierLocal As String, ByVal sousDossierInternet As String, ByVal nomFichierInternet As String, Optional ByVal synchro As Boolean = False) As Boolean
        Try
            Dim conn As IConnexion = GestionConnexion.RenvoieConnexion(synchro)
            Return conn.UploadFile(cheminFichierLocal, sousDossierInternet, nomFichierInternet)
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try
    End Function
    Friend Shared Function EffacerFichier(ByVal sousDossierInternet As String, ByVal nomFichierInternet As String) As Boolean
        Try
            ' Deletion and both listing helpers never use the synchro connection; the choice is
            ' left to Ecriture_HTTP.
            Dim conn As IConnexion = GestionConnexion.RenvoieConnexion(False)
            Return conn.DeleteFile(sousDossierInternet, nomFichierInternet)
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try
    End Function
    Friend Shared Function EffacerDossier(ByVal sousDossierInternet As String) As Boolean
        Try
            Dim conn As IConnexion = GestionConnexion.RenvoieConnexion(False)
            Return conn.DeleteFolder(sousDossierInternet)
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try
    End Function
    Friend Shared Function LectureFichier(ByVal sousDossierInternet As String, ByVal nomFichierInternet As String, ByVal cheminLocal As String, Optional ByVal synchro As Boolean = False) As Boolean
        Try
            Dim conn As IConnexion = GestionConnexion.RenvoieConnexion(synchro)
            Return conn.DownloadFile(sousDossierInternet, nomFichierInternet, cheminLocal)
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try
    End Function
    Friend Shared Function LectureListeNomsFichiers(ByVal sousDossierInternet As String) As List(Of String)
        Try
            Dim conn As IConnexion = GestionConnexion.RenvoieConnexion(False)
            Return conn.GetListNoms(sousDossierInternet)
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return New List(Of String)
        End Try
    End Function
    Friend Shared Function LectureListeFichiers(ByVal sousDossierInternet As String, ByVal masque As String) As List(Of BaseInfo)
        Try
            Dim conn As IConnexion = GestionConnexion.RenvoieConnexion(False)
            Return conn.GetList(sousDossierInternet, masque)
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return New List(Of BaseInfo)
        End Try
    End Function
    ''' <summary>
    ''' Returns My.Computer.Network.IsAvailable, which tells whether any network connection is up,
    ''' not whether the remote server can be reached.
    ''' </summary>
    Public Shared Function ConnexionInternetActive() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If My.Computer.Network.IsAvailable Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Order matters: synchro takes priority over Ecriture_HTTP, and the FTP class is the fallback
    ''' when neither is set.
    ''' </summary>
    Private Shared Function RenvoieConnexion(ByVal synchro As Boolean) As IConnexion
        If synchro Then
            Return New ConnexionFTPviaSFTP
        ElseIf Ecriture_HTTP Then
            Return New ConnexionFTPviaHTTPS
        Else
            Return New ConnexionFTPParVS
        End If
    End Function
    Private Shared Sub GenererFichierTest(ByVal nomFichier As String)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' StreamWriter replaces any existing file at this path instead of appending to it.
            Using sw As StreamWriter = New StreamWriter(nomFichier)
                ' The line count follows the day of the month: day 23 gives 3 + 1 = 4 lines, day
                ' 10 gives 1 and day 9 gives 10, so the file always holds between 1 and 10 lines.
                Dim j As Double = Val(Date.Now.Day) Mod 10 + 1
                For i As Double = 1 To j
                    sw.WriteLine("Test Internet")
                Next
            End Using
        Catch ex As Exception
            ' Errors are logged and swallowed, so the caller cannot tell whether the test file was
            ' written.
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub
End Class
End Namespace
