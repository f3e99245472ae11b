''' <summary>
''' Patch number 65 makes sure an ITK step of type 11 exists, creating step 19 when absent, then
''' moves calculs with code_production 1 from phase 0 to phase 1.
''' </summary>
Public Class Patch65
    Inherits PatchCommun

    Public Overrides Function GetNumeroPatch() As Integer
        Return 65
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Changement des etapes BR"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        Try
            ' SingleOrDefault throws if several type-11 steps exist; the Catch then logs and
            ' returns False, so the patch stays unrecorded.
            Dim etapeBR As EtapeITK = (From ei In db.EtapeITK Where ei.Code_type_ITK = 11).SingleOrDefault()

            If IsNothing(etapeBR) Then
                Dim newBR As New EtapeITK
                newBR.Code_etape_ITK = 19
                newBR.Code_type_ITK = 11
                newBR.Nom = "BROUTARDS REPOUSSES"
                db.EtapeITK.InsertOnSubmit(newBR)
                db.SubmitChanges()

                ' Gives step 19 a copy of every product link of step 18, keeping par_defaut,
                ' region and country; the If keeps reruns from duplicating it.
                myBaseConnector.LanceRequete("insert into produit_eolia_etape_itk (code_produit_eolia,code_etape_itk, par_defaut, code_region, code_pays) select code_produit_eolia,19,par_defaut,code_region,code_pays from produit_eolia_etape_itk where code_etape_itk = 18")

            End If
            etapeBR = Nothing

            myBaseConnector.LanceRequete("update calcul set code_phase = 1 where (code_production = 1 and code_phase = 0)")

            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Return False
        End Try
    End Function
End Class
