' Sends file transfers for the IConnexion contract through a MyFtp client, using a base synchro
' URL that is decrypted from the security section when the object is built. Each transfer joins
' the base URL, the subfolder and the file name by plain concatenation, creates a new MyFtp client
' and passes the call on with fixed flags. Any exception from MyFtp is logged under the class and
' method name and becomes a False result, so callers only ever see success or failure.
Imports System.Xml.Serialization
Imports LansaTro.Services.Config
Imports WinSCP


Namespace Services.Connexion
    Public Class ConnexionFTPviaSFTP
        Implements IConnexion

        Private _urlsynchro As String
        Private _login As String
        Private _pwd As String

        ''' <summary>
        ''' Only the synchro URL is read here. A trailing "/" is added so that subfolders can be
        ''' concatenated directly onto it. An exception during decryption is swallowed and reported
        ''' as False without logging.
        ''' </summary>
        Private Function RenvoieProprietes() As Boolean
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                Dim config As New SecuritySection
                _urlsynchro = GestionPwd.Decrypt(config.Urlsynchro) & "/"
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Settings are read once per instance, so a configuration change only affects instances
        ''' built after it.
        ''' </summary>
        Public Sub New()
            Me.RenvoieProprietes()
        End Sub


        Public Function DownloadFile(sousDossierInternet As String, nomFichierInternet As String, cheminLocal As String) As Boolean Implements IConnexion.DownloadFile
            Try
                Dim client As New MyFtp
                ' No separator goes between the subfolder and the file name, so
                ' sousDossierInternet must end with "/". For example, "base/" & "in/" & "a.txt"
                ' gives "base/in/a.txt", while a subfolder of "in" would give "base/ina.txt".
                Dim sourcePath As String = _urlsynchro & sousDossierInternet & nomFichierInternet
                Return client.DownloadFile(sourcePath, cheminLocal, True)
            Catch ex As Exception
                ' The log line has the form "ConnexionFTPviaSFTP:DownloadFile: <message>", built
                ' from reflection so it follows the method it sits in.
                GestionApplication.EcritLog(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & ":" & System.Reflection.MethodBase.GetCurrentMethod.Name & ": " & ex.Message)
                Return False
            End Try
        End Function

        Public Function UploadFile(cheminFichierLocal As String, sousDossierInternet As String, nomFichierInternet As String) As Boolean Implements IConnexion.UploadFile
            Try
                Dim client As New MyFtp
                ' The path is built the same way as in DownloadFile, so the subfolder also needs
                ' its trailing "/" here.
                Dim targetPath As String = _urlsynchro & sousDossierInternet & nomFichierInternet
                Return client.UploadFile(cheminFichierLocal, targetPath, True, False)

            Catch ex As Exception
                GestionApplication.EcritLog(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & ":" & System.Reflection.MethodBase.GetCurrentMethod.Name & ": " & ex.Message)
                Return False
            End Try
        End Function


        Public Function DeleteFile(sousDossierInternet As String, nomFichierInternet As String) As Boolean Implements IConnexion.DeleteFile
            Try
                Dim client As New MyFtp
                ' The path follows the same concatenation rule as the transfers. The result of
                ' MyFtp is returned unchanged.
                Dim targetPath As String = _urlsynchro & sousDossierInternet & nomFichierInternet
                Return client.DeleteFile(targetPath, True)

            Catch ex As Exception
                GestionApplication.EcritLog(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & ":" & System.Reflection.MethodBase.GetCurrentMethod.Name & ": " & ex.Message)
                Return False
            End Try
        End Function

        Public Function DeleteFolder(sousDossierInternet As String) As Boolean Implements IConnexion.DeleteFolder
            Throw New NotImplementedException
        End Function

        Public Function GetList(sousDossierInternet As String, extension As String) As System.Collections.Generic.List(Of BaseInfo) Implements IConnexion.GetList
            Throw New NotImplementedException
        End Function

        Public Function GetListNoms(sousDossierInternet As String) As System.Collections.Generic.List(Of String) Implements IConnexion.GetListNoms
            Throw New NotImplementedException
        End Function
    End Class
End Namespace
