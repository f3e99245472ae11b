' Renommer's own Logger: only the member that the linked HttpUploader and URLParser call, writing
' the same line as LansaTro's (date, time, declaring type and method name) to the trace log.
Public Class Logger

    Public Shared Sub EcritFunctionName(m As System.Reflection.MethodBase)
        Trace.WriteLine(Date.Now.ToShortDateString & " " & Date.Now.ToLongTimeString & " " & m.DeclaringType.Name & " : " & m.Name)
    End Sub

End Class
