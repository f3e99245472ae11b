' Patch 83 copies the maximum complementation level of each Calcul row into a new
' CalculComplementation row keyed by the same calcul code, user and region. AppliquerPatch reports
' True on success and False after logging an exception.
Imports System.Reflection

Public Class Patch83
    Inherits PatchCommun

    Public Overrides Function GetNumeroPatch() As Integer
        Return 83
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Migration vers la table 'Calcul_complementation'"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        EcritFunctionName(MethodInfo.GetCurrentMethod)
        Try
            Using bdd As New Basesandeasy()
                Dim listeCalcul = (From source In bdd.Calcul Select source).ToList()
                For Each val As Calcul In listeCalcul
                    ' Calcul rows with no maximum level get no complementation row; each created
                    ' row starts at minimum 0 with a step of 2.5, and a null Cumul_ci becomes
                    ' False.
                    If Not IsNothing(val.Niveau_maximum_complementation) Then
                        Dim niv As New CalculComplementation With {.Niveau_minimum_complementation = 0, .Niveau_maximum_complementation = val.Niveau_maximum_complementation.GetValueOrDefault(60), .Cumul_ci = val.Cumul_ci.GetValueOrDefault(False), .Code_calcul = val.Code_calcul, .Code_user = val.Code_user, .Code_region_user = val.Code_region_user, .Pas_progression = 2.5}
                        bdd.CalculComplementation.InsertOnSubmit(niv)
                    End If
                Next
                ' The inserts are only queued inside the loop and are written together here, so an
                ' exception from this call makes the patch return False.
                bdd.SubmitChanges()
            End Using
        Catch ex As Exception
            ErrorWithoutMessage(ex, MethodInfo.GetCurrentMethod)
            Return False
        End Try
        Return True
    End Function
End Class
