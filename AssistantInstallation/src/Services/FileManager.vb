Namespace Services
    ''' <summary>
    ''' Names and folder of the SQL Server Compact installers.
    ''' </summary>
    Public Class FileManager
        Public Shared Function GetRepTemp() As String
            ' Ends with a separator, so an installer name can be appended directly.
            Dim path As String = Services.GetApplicationPath() & "/temp/"
            If Not System.IO.Directory.Exists(path) Then
                IO.Directory.CreateDirectory(path)
            End If
            Return path
        End Function

        Public Shared Function GetDownloadName32() As String
            Return "SSCERuntime_x86-FRA.msi"
        End Function

        Public Shared Function GetDownloadName64() As String
            Return "SSCERuntime_x64-FRA.msi"
        End Function
    End Class
End Namespace
