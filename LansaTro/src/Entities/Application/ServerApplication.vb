Imports LansaTro.Services

Namespace Entities.Application
    ''' <summary>
    ''' An application as the update server offers it: the version in its version file, and
    ''' whether its setup archive is there.
    ''' </summary>
    Public Class ServerApplication
        Private ReadOnly _type As ApplicationType

        Public Sub New(ByVal type As ApplicationType)
            _type = type
        End Sub

        ''' <summary>
        ''' Downloads the version file into the temporary folder and reads its first line. An
        ''' unreadable file gives an empty version, which is never newer.
        ''' </summary>
        Public Function GetVersion() As Version
            Dim fichierLocal As String = FileManager.GetVersionFile(_type)
            Try
                If IO.File.Exists(fichierLocal) Then IO.File.Delete(fichierLocal)
                Dim connexion As New Model.Connexion.FtpConnexion()
                If connexion.DownloadFile(FileManager.GetServerPath() & FileManager.GetVersionFileName(_type), fichierLocal) AndAlso IO.File.Exists(fichierLocal) Then
                    Using lecteur As New IO.StreamReader(fichierLocal)
                        Return New Version(Trim(lecteur.ReadLine() & ""))
                    End Using
                End If
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            End Try
            Return New Version("")
        End Function

        Public Function IsSetupAvailable() As Boolean
            Return Model.Connexion.AsyncDownloader.GetFileSize(FileManager.GetServerArchiveFile(_type)) > 0
        End Function
    End Class
End Namespace
