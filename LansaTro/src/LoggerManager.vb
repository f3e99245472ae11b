' Opens a trace log file named after the application version under REP_INI\Log, empties it and
' attaches it to Trace. The class is a lazily created, thread-safe singleton.
Imports System.IO


''' <summary>
''' classe de gestion du log
''' </summary>
''' <remarks></remarks>
Public Class LoggerManager

#Region "Singleton"
    Private Shared ReadOnly _instance As New Lazy(Of LoggerManager)(Function() New LoggerManager, System.Threading.LazyThreadSafetyMode.ExecutionAndPublication)

    Public Shared ReadOnly Property Instance As LoggerManager
        Get
            Return _instance.Value
        End Get
    End Property

#End Region
#Region "Methodes Publiques"
    ''' <summary>
    ''' Démarre le logger
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub StartLogger()

        Dim VersionApplication As String = GestionApplication.RenvoieVersionApplication()
        Dim logFile As FileStream = Nothing
        Dim retry = False
        Dim iterator As Integer
        ' retry becomes True only after a file has been opened and emptied. For version "2.1.0",
        ' the first try is TraceLog2_1_0.txt and the second is TraceLog12_1_01.txt, because the
        ' index is placed on both sides of the version.
        While retry = False
            Try
                If iterator = 0 Then
                    NOM_LOG = "TraceLog" + VersionApplication.Replace(".", "_").Replace(",", "_") + ".txt"
                    logFile = New FileStream(REP_INI + "\Log\TraceLog" + VersionApplication.Replace(".", "_").Replace(",", "_") + ".txt", FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
                Else
                    NOM_LOG = "TraceLog" + CStr(iterator) + VersionApplication.Replace(".", "_").Replace(",", "_") + CStr(iterator) +
                     ".txt"
                    logFile = New FileStream(REP_INI + "\Log\TraceLog" + CStr(iterator) + VersionApplication.Replace(".", "_").Replace(",", "_") + CStr(iterator) +
                         ".txt", FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
                End If
                ' OpenOrCreate keeps an existing file's contents, so this truncates it to start a
                ' fresh log.
                logFile.SetLength(0)
                retry = True
            Catch ex As Exception
                ' Access denied or a missing Log folder ends the method with no listener attached;
                ' any other error retries with the next index, with no upper limit.
                If TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is DirectoryNotFoundException Then
                    Return
                End If
                retry = False
                iterator += 1
            End Try
        End While

        Dim tr As New TextWriterTraceListener(logFile)

        Trace.Listeners.Add(tr)

        ' Each Trace write is flushed to the file at once.
        Trace.AutoFlush = True

    End Sub


#End Region

End Class
