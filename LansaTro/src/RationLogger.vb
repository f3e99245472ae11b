''' <summary>
''' Static hooks for ration logging; only EcritLog does work, forwarding each line to the shared
''' ExcelLog, which records it only during an export.
''' </summary>
Public Class RationLogger
    Public Shared Sub StartLog(textLog As String)
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
    End Sub

    Public Shared Sub EcritLog(textLog As String)
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim loggerExcel As ExcelLog = ExcelLog.Instance
        loggerExcel.AddRationLigne(textLog)
    End Sub

    Public Shared Sub EndLog()
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
    End Sub
End Class
