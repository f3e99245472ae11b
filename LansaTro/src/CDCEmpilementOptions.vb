' Reports availability from VERSION_TEST alone, True in a test version and False otherwise, while
' its table check performs no database work.
Imports System.Reflection

Public Class CDCEmpilementOptions
    Implements IGestionCDC


#Region "Interface"

    Public Function Disponible() As Boolean Implements IGestionCDC.Disponible
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        If (VERSION_TEST) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub VerificationTables() Implements IGestionCDC.VerificationTables
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)


    End Sub

#End Region

End Class
