Imports System.Reflection
Imports LansaTro.FunctionsApplication

''' <summary>
''' Start-up check that is available only when the application is not Icownic, and whose
''' VerificationTables logs its call and then tests that availability before doing anything.
''' </summary>
Public Class CDCEvremexCalcul
    Implements IGestionCDC


#Region "Interface"

    Public Function Disponible() As Boolean Implements IGestionCDC.Disponible
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Available only when the application is not Icownic. Unlike CDCEvremex, VERSION_TEST
        ' does not enable it.
        If (Not GestionInterfaces.ApplicationJalveLio.Icownic) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub VerificationTables() Implements IGestionCDC.VerificationTables
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try

            If (Disponible()) Then

            End If

        Catch ex As Exception
            ' An error here goes to a message box shown to the user, not to Logger as CDC3NOP
            ' does.
            MsgBox(ex.Message)
        End Try
    End Sub

#End Region

End Class
