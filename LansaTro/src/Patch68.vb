''' <summary>
''' Copies each EvremexCDC row's code onto the calcul row with the same calculation, user and
''' region, sending one SQL update per row. Rows without a calculation code are skipped. Any
''' exception ends the loop, is logged, and makes the patch report failure.
''' </summary>
Public Class Patch68
    Inherits PatchCommun
    Public Overrides Function GetNumeroPatch() As Integer
        Return 68
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Transfert de cdc"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        Try
            Using db As New Basesandeasy

                ' The whole table is read into a list before the first update is sent.
                Dim listeCrist = (From source In db.EvremexCDC Select source).ToList
                For Each cristCdc In listeCrist
                    If Not IsNothing(cristCdc.Code_calcul) Then

                        ' The match also uses user and region, so only that owner's calculation
                        ' gets the mix code.
                        Dim r As String = "update calcul set code_evremex_cdc = " & cristCdc.Code_evremex_CDC & _
                                         " where code_calcul = " & cristCdc.Code_calcul & _
                                         " and code_user = " & cristCdc.Code_user & _
                                         " and code_region_user = " & cristCdc.Code_region_user
                        ' The update goes through myBaseConnector, not through db, which is only
                        ' used to read.
                        myBaseConnector.LanceRequete(r)

                    End If

                Next
            End Using
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            ' False tells the caller this patch failed.
            Return False
        End Try

    End Function
End Class
