''' <summary>
''' Implements IGestionCDC with an availability check that always returns True and a table check
''' that, when available, runs one SQL update moving production 1 calculations from phase 0 to phase
''' 1.
''' </summary>
Public Class CDCEquations
    Implements IGestionCDC

    Function Disponible() As Boolean Implements IGestionCDC.Disponible
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Return True
    End Function

    Sub VerificationTables() Implements IGestionCDC.VerificationTables
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            If Disponible Then
                ' Only phase 0 rows of production 1 change, so running the check again changes
                ' nothing more.
                Dim _sql As String = "update calcul set code_phase = 1 where (code_production = 1 and code_phase = 0)"
                myBaseConnector.LanceRequete(_sql)
            End If
        Catch ex As Exception
            ' The bare Throw passes the failure to the caller with its original stack trace.
            Throw
        End Try
    End Sub

End Class
