''' <summary>
''' Patch 74 lowers the stored values of breeding criteria 13 and 14 by one step: 1 becomes 0, then
''' 2 becomes 1. The two tests run one after the other, so a value first set to 0 is not touched
''' again, and a former 2 is lowered only once. For example, 2 becomes 1, 1 becomes 0, and 0 or 3
''' stay unchanged. The changes are then submitted together.
''' </summary>
Public Class Patch74

    Inherits PatchCommun
    Public Overrides Function GetNumeroPatch() As Integer
        Return 74
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Changement de criteres d'elevage"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean

        Try
            Using db As New Basesandeasy

                Dim listeCritere = (From source In db.CalculCritereElevage Where source.Code_critere_elevage = 13 Or source.Code_critere_elevage = 14 Select source).ToList
                For Each calcElevage In listeCritere
                    If calcElevage.Valeur = 1 Then
                        calcElevage.Valeur = 0
                    End If
                    If calcElevage.Valeur = 2 Then
                        calcElevage.Valeur = 1
                    End If
                Next
                db.SubmitChanges()
            End Using
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try


    End Function
End Class
