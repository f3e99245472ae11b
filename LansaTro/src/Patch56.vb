''' <summary>
''' Turns action code 5 on calculations into the Plan_rationnement flag, then removes those action
''' rows, working on the shared Declarations.db context. Any exception is logged and turned into a
''' False result.
''' </summary>
Public Class Patch56
    Inherits PatchCommun

    Public Overrides Function GetNumeroPatch() As Integer
        Return 56
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Plan engraissement"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        Try
            ' An action row matches a calculation only when the code, user and region all agree.
            Dim listCalcul = (From cact In Declarations.db.CalculActionCalcul,
                                   cal In Declarations.db.Calcul
                              Where cact.Code_action_calcul = 5 And
                                    cact.Code_calcul = cal.Code_calcul And
                                    cact.Code_region_user = cal.Code_region_user And
                                    cact.Code_user = cal.Code_user
                              Select cal
                              ).ToList

            For Each Calcul In listCalcul
                Calcul.Plan_rationnement = True
            Next

            ' The flags are saved before the action rows are deleted, so a failure during the
            ' deletion leaves them set while the method returns False.
            Declarations.db.SubmitChanges()


            ' Selecting by action code alone also removes action-5 rows that matched no
            ' calculation.
            Declarations.db.CalculActionCalcul.DeleteAllOnSubmit(From cact In Declarations.db.CalculActionCalcul
                                                                 Where cact.Code_action_calcul = 5)
            Declarations.db.SubmitChanges()

            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            Return False
        End Try
    End Function
End Class
