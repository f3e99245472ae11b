''' <summary>
''' Patch 77 does its work in a background worker: IsPatchWithWorker returns True, AppliquerPatch
''' does nothing, and GetWorkerMaximum reports 99. WorkerDoWork switches the culture, hands the
''' mineral-card regional products to ListeProduitsMajAuto for the base region, and runs the
''' automatic product update, passing it the worker. It then marks matching regional products and
''' submits the changes. Any exception in that sequence is logged and not rethrown, so the worker
''' ends normally.
''' </summary>
Public Class Patch77

    Inherits PatchCommun
    Public Overrides Function GetNumeroPatch() As Integer
        Return 77
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Transfert des produits"
    End Function

    Public Overrides Function IsPatchWithWorker() As Boolean
        Return True
    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        Return True
    End Function

    Public Overrides Function GetWorkerMaximum() As Integer

        Try
            Return 99
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return 0
        End Try

    End Function

    Public Overrides Sub WorkerDoWork(worker As System.ComponentModel.BackgroundWorker)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        GestionApplication.ChangerCultureInfo()

        Try
            Dim listeEvremex As List(Of ProduitRegional) = (From source In db.ProduitRegional Where source.Mineral_carte Select source).ToList
            ListeProduitsMajAuto.Instance.RemplitListeEvremex(CODE_REGION_BASE, listeEvremex)
            Dim majProduits As New MajProduitsAtomatique(worker)
            majProduits.LancerMajProduit()

            Dim listeProdReg As List(Of ProduitRegional) = ProduitRegionalRepository.GetListeAllElements(-1)
            For Each prodReg In listeProdReg
                ' After the update, regional products named with the "EVREMEX " prefix are
                ' marked as mineral-card and obsolete. The match is case-sensitive.
                If prodReg.Nom.StartsWith("EVREMEX ") And Not prodReg.Mineral_carte Then
                    prodReg.Mineral_carte = True
                    prodReg.Obsolete = True
                End If
            Next
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try

    End Sub
End Class
