' Patch 82 removes, for the base technician and region, the ModeleProduction rows whose model code
' has no counterpart in Modele for that same technician and region. AppliquerPatch returns True
' when the cleanup succeeds or finds nothing to remove, and False after logging any exception
' without a message.
Imports System.Reflection

Public Class Patch82
    Inherits PatchCommun

    Public Overrides Function GetNumeroPatch() As Integer
        Return 82
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Validation de coherence des tables de modele"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        EcritFunctionName(MethodInfo.GetCurrentMethod)
        Try
            Using bdd As New Basesandeasy()
                'Suppression de ModeleProduction surnumeraire
                Dim listecodemodproduc = (From listeCar In bdd.ModeleProduction Where listeCar.Code_user = CODE_TECHNICIEN_BASE And listeCar.Code_region_user = CODE_REGION_BASE Select listeCar.Code_modele).Distinct()
                Dim listecodemod = (From listeCar In bdd.Modele Where listeCar.Code_user = CODE_TECHNICIEN_BASE And listeCar.Code_region_user = CODE_REGION_BASE Select listeCar.Code_modele).Distinct()
                ' Cleanup runs only when some distinct model codes for the base
                ' technician and region in ModeleProduction have no match in Modele.
                If listecodemodproduc.Except(listecodemod).Any() Then
                    ' The user and region conditions are repeated so rows of other technicians are
                    ' never touched; e.g. ModeleProduction codes 1, 2, 3 against Modele codes 1, 3
                    ' selects only the rows with code 2.
                    Dim listeModSurnumero = (From cor In bdd.ModeleProduction Where Not listecodemod.ToList.Contains(cor.Code_modele) And cor.Code_user = CODE_TECHNICIEN_BASE And cor.Code_region_user = CODE_REGION_BASE).ToList


                    bdd.ModeleProduction.DeleteAllOnSubmit(listeModSurnumero)
                    bdd.SubmitChanges()
                End If
            End Using
        Catch ex As Exception
            ErrorWithoutMessage(ex, MethodInfo.GetCurrentMethod)
            Return False
        End Try
        Return True
    End Function

End Class
