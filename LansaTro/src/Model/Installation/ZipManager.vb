' Extracts a zip archive into a folder and reports status, progress, completion and failure to the
' caller through events. ExtractAllAsync must run first, because it stores the progress bar and
' the form that ProgressChanged later uses. It checks every entry path with IsEntryInsideFolder
' and totals the uncompressed sizes before it writes any file. ProgressChanged receives the
' library's ExtractProgress events and turns the bytes written into a percentage of that total.
' Every failure is reported as a parameterless ExtractionError, so the caller cannot tell which
' step failed.
Imports Ionic.Zip
Imports System.Windows.Controls
Imports System.IO
Imports LansaTro.Services

Namespace Model.Installation
Public Class ZipManager
    Dim progressbar As ProgressBar
    Public Event StatutChanged As StatutChangedEventHandler
    ''' <summary>
    ''' Untyped, so its Dispatcher is looked up late-bound at run time; it stays unset until
    ''' ExtractAllAsync assigns it.
    ''' </summary>
    Dim form
    Public Event InstallationCompleted As InstallationCompletedEventHandler
    Public Event ExtractionError As ExtractionErrorEventHandler
    Dim zipSize As Long
    ''' <summary>
    ''' Running total of the uncompressed sizes of entries that have finished extracting;
    ''' ProgressChanged adds the current entry's partial bytes to it.
    ''' </summary>
    Dim bytesTransfered As Long
    Dim lastBytesTransfered As Long

    Public Sub ExtractAllAsync(ByVal newForm As Object, ByVal zipFilename As String, ByVal extractDir As String, ByVal progress As ProgressBar)
        GestionApplication.EcritLog("Commence la desarchivation")
        Try
            progressbar = progress
            form = newForm
            RaiseEvent StatutChanged(MessagesManager.GetMessage(Message.installation))
            ' Progress is measured against the total uncompressed size of the entries, summed
            ' below once the archive is opened; it is the denominator of the percentage in ProgressChanged.
            zipSize = 0
            bytesTransfered = 0
            progressbar.Value = 0.0
            progressbar.Maximum = 100.0

            ' A file that is not a valid zip raises ExtractionError without writing to the log,
            ' unlike the outer catch.
            If ZipFile.IsZipFile(zipFilename) Then
                If extractDir <> "" Then
                    Try
                        ' Removes leftover *.tmp and *.PendingOverwrite files from earlier runs
                        ' anywhere under the target folder. If this cleanup fails, ExtractionError
                        ' is raised but extraction still goes ahead, so a caller can receive both
                        ' ExtractionError and InstallationCompleted.
                        Dim tmpFiles() As String = Directory.GetFiles(extractDir, "*.tmp", System.IO.SearchOption.AllDirectories)
                        For Each tmpFile As String In tmpFiles
                            File.Delete(tmpFile)
                        Next

                        tmpFiles = Directory.GetFiles(extractDir, "*.PendingOverwrite", System.IO.SearchOption.AllDirectories)
                        For Each tmpFile As String In tmpFiles
                            File.Delete(tmpFile)
                        Next
                    Catch ex As Exception
                        RaiseEvent ExtractionError()
                    End Try

                End If
                Try
                    Using zip As ZipFile = ZipFile.Read(zipFilename)

                        AddHandler zip.ExtractProgress,
                            AddressOf Me.ProgressChanged

                        Dim entry As ZipEntry
                        ' Every entry is validated before any file is written, so one entry that
                        ' escapes the folder stops the whole archive without a partial extraction.
                        ' The throw lands in the inner Catch and becomes ExtractionError.
                        For Each entry In zip
                            If Not IsEntryInsideFolder(extractDir, entry.FileName) Then
                                Throw New InvalidDataException("Entrée d'archive hors du dossier d'extraction : " & entry.FileName)
                            End If
                            zipSize = zipSize + entry.UncompressedSize
                        Next
                        For Each entry In zip
                            ' Existing files under extractDir are replaced without prompting.
                            entry.Extract(extractDir, Ionic.Zip.ExtractExistingFileAction.OverwriteSilently)
                        Next
                    End Using
                    ' These status and completion events are raised only after the Using block has
                    ' closed the archive.
                    RaiseEvent StatutChanged(MessagesManager.GetMessage(Message.installationCompleted))
                    RaiseEvent InstallationCompleted()
                Catch ex As Exception
                    RaiseEvent ExtractionError()
                End Try
            Else
                RaiseEvent ExtractionError()
            End If
        Catch ex As Exception
            GestionApplication.EcritLog(ex.Message)
            RaiseEvent ExtractionError()
        End Try

    End Sub

    ''' <summary>
    ''' Resolves the entry against the base folder and accepts it only if the result stays under
    ''' that folder or is the folder itself. An empty baseDir means the current directory. For
    ''' example, with base C:\Install, "sub/a.txt" resolves to C:\Install\sub\a.txt and is accepted,
    ''' while "../x.dll" resolves to C:\x.dll and is rejected. The comparison ignores case.
    ''' </summary>
    Private Shared Function IsEntryInsideFolder(ByVal baseDir As String, ByVal entryName As String) As Boolean
        Dim root As String = Path.GetFullPath(If(String.IsNullOrEmpty(baseDir), Directory.GetCurrentDirectory(), baseDir))
        Dim rootNoSep As String = root.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        ' The trailing separator stops a sibling such as C:\InstallOther from matching the prefix
        ' C:\Install.
        Dim rootWithSep As String = rootNoSep & Path.DirectorySeparatorChar
        Dim target As String = Path.GetFullPath(Path.Combine(rootWithSep, entryName.Replace("/"c, Path.DirectorySeparatorChar)))
        Return target.StartsWith(rootWithSep, StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(target.TrimEnd(Path.DirectorySeparatorChar), rootNoSep, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Sub ProgressChanged(ByVal sender As Object,
            ByVal e As ExtractProgressEventArgs)
        ' The progress bar is a WPF control, so the update is run synchronously on the form's
        ' dispatcher thread, whichever thread raised the event.
        form.Dispatcher.Invoke(Sub()
                                   Dim pourc As Double
                                   Try
                                       ' Events with no byte total carry no size information and
                                       ' are ignored.
                                       If e.TotalBytesToTransfer > 0 Then
                                           If e.BytesTransferred >= e.TotalBytesToTransfer Then
                                               bytesTransfered = bytesTransfered + e.TotalBytesToTransfer
                                           End If
                                           If (e.TotalBytesToTransfer > 0) Then
                                               ' For example, with entries of 100 and 200 bytes,
                                               ' zipSize is 300. Once the first entry finishes,
                                               ' bytesTransfered is 100, so halfway through the
                                               ' second entry the bar shows (100 + 100) / 300 × 100
                                               ' ≈ 66.7.
                                               pourc = ((bytesTransfered + e.BytesTransferred) / zipSize) * 100
                                           End If
                                           progressbar.Value = pourc
                                       End If
                                   Catch

                                   End Try
                               End Sub)
    End Sub

    ''' <summary>
    ''' Signatures for the three events; only StatutChanged carries data, the status text.
    ''' </summary>
    Public Delegate Sub StatutChangedEventHandler(ByVal statut As String)
    Public Delegate Sub InstallationCompletedEventHandler()
    Public Delegate Sub ExtractionErrorEventHandler()
End Class
End Namespace
