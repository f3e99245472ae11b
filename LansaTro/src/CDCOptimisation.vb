''' <summary>
''' Implements IGestionCDC, where availability depends only on the global VERSION_TEST flag.
''' VerificationTables acts only when both that flag and DEVELOPPEUR are set. Any exception from the
''' updates ends the loop and is discarded without being logged.
''' </summary>
Public Class CDCOptimisation
    Implements IGestionCDC

    Public Function Disponible() As Boolean Implements IGestionCDC.Disponible
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If VERSION_TEST Then
            Return True
        End If
        Return False
    End Function

    Public Sub VerificationTables() Implements IGestionCDC.VerificationTables
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            If Disponible() Then
                If DEVELOPPEUR Then
                    For Each element In New CodesNutriments() {CodesNutriments.P, CodesNutriments.Ca, CodesNutriments.Magnesium, CodesNutriments.K, CodesNutriments.S, CodesNutriments.Cu, CodesNutriments.CuOrg, CodesNutriments.Zn, CodesNutriments.ZnOrg, CodesNutriments.Mn, CodesNutriments.MnOrg, CodesNutriments.I, CodesNutriments.Co, CodesNutriments.Se, CodesNutriments.SeOrg, CodesNutriments.VitA, CodesNutriments.VitB1, CodesNutriments.VitD3, CodesNutriments.VitE, CodesNutriments.Na, CodesNutriments.Cl}
                        ' Each listed nutrient gets its own update setting mineral_carte to 1 for
                        ' application code 2; CStr on the enum value gives its underlying number,
                        ' which is what the SQL compares.
                        myBaseConnector.LanceRequete("update nutriment_application_jalvelio set mineral_carte  = 1 where code_nutriment = " & CStr(element) & " and code_application_jalvelio = 2")
                    Next

                End If
            End If
        Catch

        End Try
    End Sub
End Class
