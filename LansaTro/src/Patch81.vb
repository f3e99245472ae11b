Imports System.Reflection

Imports LansaTro.Evremex.Model
Imports LansaTro.Evremex.Repository

''' <summary>
''' Rewrites formula codes from their earlier value to the current one in every table that stores a
''' formula code.
''' </summary>
Public Class Patch81
    Inherits PatchCommun
    Public Overrides Function GetNumeroPatch() As Integer
        Return 81
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Correction des codes de Evremex"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try

            ' In the Icownic application the patch does nothing and still reports success.
            If Not Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
                Dim repository As IEvremexRepository = EvremexService.RenvoieRepository()
                Dim listeFormules As List(Of Formule) = repository.FormuleRepository.ChargerListeFormules()
                ' Foreign keys are dropped so rewritten formula codes do not break constraints
                ' between tables during the updates. If an update throws, AjouterForeignKeys is
                ' still called and the patch returns False.
                GestionBase.SupprimerForeignKeys("", False)
                Try

                ' The loop walks this second load, made after the foreign keys are dropped; the
                ' earlier load is not used by it.
                listeFormules = repository.FormuleRepository.ChargerListeFormules()
                For Each formuleCourante As Formule In listeFormules
                    ' Only formulas carrying an earlier code are remapped. Rows already holding
                    ' the new code are untouched.
                    If Not IsNothing(formuleCourante.CodeFormuleAvant) Then
                        ' Each update selects rows by the earlier code, so remappings can chain
                        ' within one run: if formula A maps 5 to 7 and a later formula B maps 7 to
                        ' 9, rows first holding 5 end at 9. The result therefore depends on the
                        ' order the repository returns formulas. The codes are joined straight
                        ' into the SQL text.
                        Declarations.myBaseConnector.LanceRequete("update EVREMEX_RECETTE set code_evremex_formule = " & formuleCourante.CodeFormule & " where code_evremex_formule = " & formuleCourante.CodeFormuleAvant)
                        Declarations.myBaseConnector.LanceRequete("update EVREMEX_TARIF_REGIONAL set code_evremex_formule = " & formuleCourante.CodeFormule & " where code_evremex_formule = " & formuleCourante.CodeFormuleAvant)
                        Declarations.myBaseConnector.LanceRequete("update PRODUIT set code_evremex_formule = " & formuleCourante.CodeFormule & " where code_evremex_formule = " & formuleCourante.CodeFormuleAvant)
                        Declarations.myBaseConnector.LanceRequete("update PRODUIT_REGIONAL set code_evremex_formule = " & formuleCourante.CodeFormule & " where code_evremex_formule = " & formuleCourante.CodeFormuleAvant)
                        Declarations.myBaseConnector.LanceRequete("update PRODUIT_NATIONAL set code_evremex_formule = " & formuleCourante.CodeFormule & " where code_evremex_formule = " & formuleCourante.CodeFormuleAvant)
                        Declarations.myBaseConnector.LanceRequete("update PRODUIT set code_evremex_formule = " & formuleCourante.CodeFormule & " where code_evremex_formule = " & formuleCourante.CodeFormuleAvant)
                    End If
                Next
                Finally
                GestionBase.AjouterForeignKeys("")
                End Try
            End If
        Catch ex As Exception
            ' Any exception ends up here, whether it comes from loading formulas, dropping the
            ' keys, an update or re-adding the keys. Updates already run before the failure stay
            ' applied.
            Logger.ErrorWithoutMessage(ex, MethodInfo.GetCurrentMethod())
            Return False
        End Try
        ' Reached both after the remapping and when the Icownic check skipped all work.
        Return True
    End Function
End Class
