Imports LansaTro.Services
Imports System.Net

Namespace Model.Connexion
''' <summary>
''' Each DownloadFileAsync call overwrites the fields, and ProgressCompleted reads them later for
''' its retry, so a second call made before completion makes that retry use the second call's
''' values.
''' </summary>
Public Class AsyncDownloader

#Region "Références"

    'Current ProgressBar
    Private progressbar As System.Windows.Controls.ProgressBar
    'Taille du fichier à télécharger
    Private fileSize As Long
    'Chemin d'accès au serveur
    Private uri As String
    'nom du fichier avec l'extension
    Private fileName As String
    'destination du fichier
    Private destination As String
    'Chemin du fichier sur le serveur
    Private serverPath As String

#End Region

#Region "Methods - Public"

    ''' <summary>
    ''' Obtient la taille d'un fichier sur le serveur
    ''' </summary>
    Public Shared Function GetFileSize(fileName As String) As Long
        Dim uri As String = ""
        Dim _ftpConnexion As New FtpConnexion()
        Dim attemptCount As Integer = 0
        ' Tries at most four times (attemptCount runs from 0 to 3) and returns the first positive
        ' size. An unreachable server or a size of 0 simply counts as one attempt.
        Do

            If _ftpConnexion.IsURLAccessible() Then
                ' Exceptions from FtpConnexion.GetFileSize are not caught here. They end the loop
                ' and reach the caller.
                Dim fileSizeRes = _ftpConnexion.GetFileSize(fileName)
                If fileSizeRes > 0 Then
                    Return fileSizeRes
                End If
            End If
            attemptCount += 1
        Loop Until attemptCount > 3

        ' 0 means no size could be read, and DownloadFileAsync treats it as a failure.
        Return 0
    End Function

    ''' <summary>
    ''' Compares the size recorded when the download began with the file's current length on disk,
    ''' so a partial or truncated file fails. A Nothing argument gives False.
    ''' </summary>
    Public Function CheckDownload(downloadObject As DownloadObject) As Boolean
        If Not IsNothing(downloadObject) Then
            Dim dwnInfo As New System.IO.FileInfo(downloadObject.GetFilePath())
            If downloadObject.GetFileSize = dwnInfo.Length Then
                Return True
            End If
        End If
        Return False
    End Function

    Public Sub DownloadFileAsync(serverPath As String, fileName As String, destination As String,
                                 destinationName As String, pbMAJ As System.Windows.Controls.ProgressBar,
                                 type As LansaTro.Services.ApplicationType, Optional upgradeScreen As Boolean = True, Optional id As Integer = 1)

        ' The download URL is built from the update URL, but the size is asked of the FTP URL, so
        ' serverPath & fileName must name the same file on both servers.
        uri = URLManager.GetUrlUpdate()

        ' These are kept in fields because ProgressCompleted reuses them when it retries.
        Me.fileName = fileName
        Me.destination = destination
        Me.serverPath = serverPath

        Try
            Dim serverApp = New Entities.Application.ServerApplication(type)

            'fichier a télécharger
            Me.fileSize = AsyncDownloader.GetFileSize(serverPath & fileName)

            ' A size of 0 stops here with DownloadError, before any WebClient is created.
            If fileSize = 0 Then
                EcritLog("Erreur de téléchargement")
                RaiseEvent DownloadError()
                Exit Sub
            End If

            Dim webClient = New WebClient

            ' Nothing disables the default proxy for this client.
            webClient.Proxy = Nothing
            ' Without the progress bar, no ProgressChanged handler is attached, since that handler
            ' reads the progressbar field.
            If upgradeScreen Then
                'Objet à afficher à l'écran
                Me.progressbar = pbMAJ
                progressbar.Value = 0
                'Taille du fichier à afficher à l'écran
                progressbar.Maximum = fileSize
                'Evennement
                AddHandler webClient.DownloadProgressChanged, AddressOf ProgressChanged
            End If

            'Evénements
            AddHandler webClient.DownloadFileCompleted, AddressOf ProgressCompleted

            RaiseEvent StatutChanged(MessagesManager.GetMessage(Message.downloadProcessing))

            'download
            Dim downloadObject As New DownloadObject(destination & destinationName, AsyncDownloader.GetFileSize(serverPath & fileName), id)
            ' The DownloadObject travels as UserState to ProgressCompleted. Its expected size
            ' comes from a second FTP size query, and its path is destination plus
            ' destinationName.
            webClient.DownloadFileAsync(New Uri(uri & serverPath & fileName), destination & destinationName, downloadObject)
        Catch ex As Exception
            ' Any exception above, including one from the size query, lands here. The fallback
            ' passes the server folder, file name and destination folder to
            ' LectureFichierInternet, and neither DownloadCompleted nor DownloadError is raised on
            ' this path.
            EcritLog(ex.ToString)
            Try

                LansaTro.Connexion.LectureFichierInternet(uri & serverPath, fileName, destination, False)
            Catch ex2 As Exception
                EcritLog((ex2.Message))
            End Try

        End Try
    End Sub

#End Region

#Region "Methods - Private"

    'Listener lors de l'update du téléchargement
    Private Sub ProgressChanged(ByVal sender As Object, ByVal e As DownloadProgressChangedEventArgs)
        ' Exceptions are logged and dropped, so a display failure does not affect the download.
        Try
            ' Value ends up equal to BytesReceived. For example, a Maximum of 2,000,000 with
            ' 500,000 bytes received gives 0.25 and a value of 500,000.
            Dim percentage As Double = e.BytesReceived / progressbar.Maximum
            progressbar.Value = CInt(progressbar.Maximum * percentage)

        Catch ex As Exception
            EcritLog((ex.ToString))
        End Try
    End Sub


    'Listener lors de la finalisation du téléchargement
    Private Sub ProgressCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        ' Success is judged only by size, and e.Cancelled and e.Error are not read. On a mismatch
        ' the file is fetched again through LectureFichierInternet using the stored fields.
        If Not CheckDownload(e.UserState) Then
            EcritLog("Erreur de téléchargement")
            Try
                LansaTro.Connexion.LectureFichierInternet(uri & Me.serverPath, Me.fileName, Me.destination, False)
                ' The recheck reads the DownloadObject's path (destination plus destinationName),
                ' so it passes only if the file there now has the expected size.
                If Not CheckDownload(e.UserState) Then
                    RaiseEvent DownloadError()
                    Exit Sub
                Else
                    RaiseEvent StatutChanged(MessagesManager.GetMessage(Message.downloadCompleted))
                    ' The id given to DownloadFileAsync (1 by default) tells listeners which
                    ' download finished.
                    RaiseEvent DownloadCompleted(CType(e.UserState, DownloadObject).GetId())
                End If
            Catch ex As Exception
                EcritLog(ex.Message)
                RaiseEvent DownloadError()
                Exit Sub
            End Try
        Else
            EcritLog("Téléchargement est terminé (class event)")
            RaiseEvent StatutChanged(MessagesManager.GetMessage(Message.downloadCompleted))
            RaiseEvent DownloadCompleted(CType(e.UserState, DownloadObject).GetId())
        End If
    End Sub

#End Region


#Region "Evènements"
    ''' <summary>
    ''' Carries a message from MessagesManager for the status display.
    ''' </summary>
    Event StatutChanged(ByVal statut As String)
    Event DownloadCompleted(ByVal id As Integer)
    Event DownloadError()
#End Region

End Class
End Namespace
