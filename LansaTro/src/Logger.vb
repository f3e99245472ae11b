' Builds text describing an exception and the method it came from, passes each piece to
' GestionApplication.EcritLog, then calls GestionApplication.EnvoieLog; ErrorMessage also shows
' the exception message in a message box first.
Imports System.Runtime.InteropServices
Imports System.Reflection

Public Module Logger

    Public Sub ErrorMessage(ex As Exception, m As MethodBase)
        MsgBox(ex.Message)
        GestionApplication.EcritLog(GetExceptionInfo(ex))
        GestionApplication.EcritLog(m.DeclaringType.Name & " : " & m.Name)
        GestionApplication.EcritLog(ex.ToString)
        GestionApplication.EnvoieLog(True, False)
    End Sub

    Public Sub ErrorWithoutMessage(ex As Exception, m As MethodBase)
        GestionApplication.EcritLog(GetExceptionInfo(ex))
        GestionApplication.EcritLog(m.DeclaringType.Name & " : " & m.Name)
        GestionApplication.EcritLog(ex.ToString)
        GestionApplication.EnvoieLog(True, False)
    End Sub
    Public Sub EcritFunctionName(m As System.Reflection.MethodBase)
        GestionApplication.EcritLog(m.DeclaringType.Name & " : " & m.Name)
    End Sub


    Public Function GetExceptionInfo(ex As Exception) As String

        Dim errcode As Int32 = Marshal.GetHRForException(ex)
        ' Assigning to the function name sets the return value, which the loop below extends; the
        ' HRESULT prints as eight uppercase hex digits, so 255 becomes 000000FF.
        GetExceptionInfo = ex.GetType().ToString() + "(0x" + errcode.ToString("X8") + "): " + ex.Message + Environment.NewLine + ex.StackTrace + Environment.NewLine

        Dim st As New StackTrace(ex, True)
        For Each sf As StackFrame In st.GetFrames()
            If sf.GetFileLineNumber() > 0 Then
                GetExceptionInfo &= "Line:" & sf.GetFileLineNumber & " Filename: " & System.IO.Path.GetFileName(sf.GetFileName()) & Environment.NewLine
            End If
        Next

    End Function

End Module
