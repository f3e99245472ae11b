Namespace Services.Connexion
    ''' <summary>
    ''' IConnexion over the HTTPS file service: uploads go through HttpUploader, downloads through
    ''' HttpDownloader, deletions and listings through HttpFileManager. Each reads its own settings.
    ''' </summary>
    Public Class ConnexionFTPviaHTTPS
        Implements IConnexion

        ''' <summary>
        ''' Each call makes a fresh HttpDownloader, so settings are decrypted anew per transfer;
        ''' exceptions it lets through are not caught here and reach the IConnexion caller.
        ''' </summary>
        Public Function DownloadFile(sousDossierInternet As String, nomFichierInternet As String, cheminLocal As String) As Boolean Implements IConnexion.DownloadFile
            Return New HttpDownloader().LireFichier(sousDossierInternet, nomFichierInternet, cheminLocal)
        End Function

        Public Function UploadFile(cheminFichierLocal As String, sousDossierInternet As String, nomFichierInternet As String) As Boolean Implements IConnexion.UploadFile
            ' Argument order differs from DownloadFile: the local path comes first here, the
            ' remote folder and name after.
            Return New HttpUploader().EcrireFichier(cheminFichierLocal, sousDossierInternet, nomFichierInternet)
        End Function

        Public Function DeleteFile(sousDossierInternet As String, nomFichierInternet As String) As Boolean Implements IConnexion.DeleteFile
            ' Deletions and listings each build their own HttpFileManager; no instance or state is
            ' shared between calls.
            Return New HttpFileManager().EffacerFichier(sousDossierInternet, nomFichierInternet)
        End Function

        Public Function DeleteFolder(sousDossierInternet As String) As Boolean Implements IConnexion.DeleteFolder
            Return New HttpFileManager().EffacerDossier(sousDossierInternet)
        End Function

        Public Function GetList(sousDossierInternet As String, extension As String) As List(Of BaseInfo) Implements IConnexion.GetList
            ' The extension filter is handed on unchanged; GetListNoms below does without it.
            Return New HttpFileManager().LectureListeFichiers(sousDossierInternet, extension)
        End Function

        ''' <summary>The names of the files of the listing.</summary>
        Public Function GetListNoms(sousDossierInternet As String) As List(Of String) Implements IConnexion.GetListNoms
            ' The one-argument LectureListeFichiers call passes no extension, and only each
            ' entry's Nom is kept, in listing order.
            Return (From fichier In New HttpFileManager().LectureListeFichiers(sousDossierInternet) Select fichier.Nom).ToList
        End Function
    End Class
End Namespace
