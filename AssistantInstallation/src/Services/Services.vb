Imports System.IO
Imports Ionic.Zip

Namespace Services
    ''' <summary>
    ''' Folder work for the installer: the program folder, its cleaning and the archive extraction.
    ''' </summary>
    Public Class Services
        ''' <summary>
        ''' The folder of this assembly, without a trailing separator.
        ''' </summary>
        Public Shared Function GetApplicationPath() As String
            Return Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        End Function

        ''' <summary>
        ''' Removes the *.tmp and *.PendingOverwrite files left under the program folder by an
        ''' interrupted extraction.
        ''' </summary>
        Public Shared Sub NettoyerDossier()
            Try
                For Each motif In {"*.tmp", "*.PendingOverwrite"}
                    For Each fichier As String In Directory.GetFiles(GetApplicationPath(), motif, SearchOption.AllDirectories)
                        File.Delete(fichier)
                    Next
                Next
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Extracts every entry, overwriting existing files. False when the file is not a zip or an
        ''' entry fails.
        ''' </summary>
        Public Shared Function ExtractArchive(zipFilename As String, extractDir As String) As Boolean
            If Not ZipFile.IsZipFile(zipFilename) Then Return False
            Try
                Using zip As ZipFile = ZipFile.Read(zipFilename)
                    For Each entry As ZipEntry In zip
                        entry.Extract(extractDir, ExtractExistingFileAction.OverwriteSilently)
                    Next
                End Using
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Class
End Namespace
