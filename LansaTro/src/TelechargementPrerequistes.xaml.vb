' Downloads and installs the SQL Compact prerequisite in the inherited download window, using the
' 64-bit or 32-bit package to match the operating system. When the window loads, it starts one
' asynchronous download per package file into the temp folder and tags each download with a
' numeric id. The completion handler records each distinct id. Once as many ids have reported as
' were started, it runs the installer and closes the window.
Imports LansaTro.Model.Prerequisites
Imports LansaTro.Services

Public Class TelechargementPrerequistes
    Inherits Telechargement

    ''' <summary>
    ''' Loaded can be raised more than once for a WPF window, and this flag keeps the downloads from
    ''' being started a second time.
    ''' </summary>
    Private downloadStarted As Boolean = False
    Private downloadCompleted As Boolean = False
    ''' <summary>
    ''' These are the ids given to the downloader. Completion is decided by comparing this list's
    ''' count with downloadsCompletedList's count, not by matching the contents.
    ''' </summary>
    Private downloadsList As New List(Of Integer)
    Private downloadsCompletedList As New List(Of Integer)
    Private downloadsCompleted As Integer = 0

    Friend Overrides Sub SetTitel()
        txtApplicationName.Text = MessagesManager.GetMessage(Message.downloadPrepequistes)
    End Sub

    Friend Overrides Sub Telechargement_ContentRenderedAsync(sender As Object, e As System.EventArgs) Handles Me.Loaded
        Try
            If downloadStarted = True Then Return

            downloadStarted = True
            EcritLog("Commence le téléchargement")

            Dim prerequisite As IPrerequisite
            If Environment.Is64BitOperatingSystem Then
                prerequisite = New Sql64CompactPrerequisite
            Else
                prerequisite = New Sql32CompactPrerequisite
            End If

            Dim prerequisteName = prerequisite.GetDownloadName

            For Each serverFile In prerequisteName
                ' Ids run 1, 2, 3 in start order, so a two-file package uses ids 1 and 2.
                Dim uniqueId As Integer = downloadsList.Count + 1
                AsyncDownloader.DownloadFileAsync(FileManager.GetServerPath(), serverFile,
                                                    FileManager.GetRepTemp(), serverFile,
                                                    pbMAJ, ApplicationType.Caltalin,
                                                    True, uniqueId)
                downloadsList.Add(uniqueId)
            Next
        Catch ex As Exception
            EcritLog(ex.Message)
        End Try
    End Sub

#Region "Event"
    Friend Overrides Sub AsyncDownloader_DownloadCompleted(id As Integer) Handles AsyncDownloader.DownloadCompleted
        ' After installation has started, later completion events are ignored, and a repeated
        ' report for the same id is never counted twice.
        If downloadCompleted = True Then Return
        If downloadsCompletedList.Contains(id) Then Return

        downloadsCompletedList.Add(id)

        If downloadsList.Count = downloadsCompletedList.Count Then
            downloadCompleted = True
            EcritLog("Téléchargement est terminé (form event)")

            ' The prerequisite object is not kept from loading, so a new one is built here using
            ' the same bitness test.
            Dim prerequisite As IPrerequisite
            If Environment.Is64BitOperatingSystem Then
                prerequisite = New Sql64CompactPrerequisite
            Else
                prerequisite = New Sql32CompactPrerequisite
            End If

            ' A failed install shows an error and then ends the whole application with End, not
            ' just this window.
            If Not prerequisite.InstallPrerequisite Then
                MsgBox(MessagesManager.GetMessage(Message.errorSqlInstall))
                End
            End If

            Me.Close()
        End If
    End Sub

    Friend Overrides Sub AsyncDownloader_DownloadError() Handles AsyncDownloader.DownloadError
        MsgBox(MessagesManager.GetMessage(Message.errorSqlDownload))
        Me.Close()
    End Sub
#End Region

End Class
