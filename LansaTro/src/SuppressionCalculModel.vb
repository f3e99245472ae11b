' Lists, archives, restores and deletes Calcul records. Each method first logs its own name. The
' batch methods loop over the single-item operations and report progress through a
' BackgroundWorker. Restoring only clears the Archive flag and saves through the shared db
' context. Deleting runs only when CalculViewModel allows it, and the batch delete returns the
' items it could not delete.
Imports System.Reflection

Public Class SuppressionCalculModel

    Friend Function RenvoieListeCalculsExistants(ByVal typeListeSource As SuppressionCalculEnum) As List(Of Calcul)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' An enum value other than Archive or Presents returns this empty list.
        Dim listeCalculsExistants As New List(Of Calcul)
        Select Case typeListeSource
            Case SuppressionCalculEnum.Archive
                listeCalculsExistants = CalculRepository.GetListeCalcul(True)
            Case SuppressionCalculEnum.Presents
                listeCalculsExistants = CalculRepository.GetListeCalcul(False)
        End Select
        Return listeCalculsExistants
    End Function

    Friend Sub ArchiverElement(ByVal elementChoisi As Calcul)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        CalculViewModel.ArchiverCalcul(elementChoisi)
    End Sub

    Friend Sub RecupererElement(ByVal elementChoisi As Calcul)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        elementChoisi.Archive = False
        ' Saves right away, so each single restore is its own submit to the database.
        db.SubmitChanges()
    End Sub

    Friend Function SupprimerElement(ByVal elementChoisi As Calcul) As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        If (CalculViewModel.CalculSupprimable(elementChoisi.Code_calcul, elementChoisi.Code_user, elementChoisi.Code_region_user)) Then
            CalculViewModel.SupprimerCalcul(elementChoisi.Code_calcul, elementChoisi.Code_user, elementChoisi.Code_region_user)
            Return True
        End If
        Return False
    End Function

    Friend Sub ArchiverElements(ByVal listeChoisi As List(Of Calcul), ByVal worker As System.ComponentModel.BackgroundWorker)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Dim j As Integer = 0
        For Each element In listeChoisi
            ArchiverElement(element)
            ' The item's zero-based index is passed as the progress value, so the first item
            ' reports 0. The worker must have WorkerReportsProgress enabled, or this call throws.
            worker.ReportProgress(j)
            j += 1
        Next
    End Sub

    Friend Sub RecupererElements(ByVal listeChoisi As List(Of Calcul), ByVal worker As System.ComponentModel.BackgroundWorker)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Dim j As Integer = 0
        For Each element In listeChoisi
            ' Unlike the single restore, this only changes the in-memory flag. Nothing is saved
            ' until the one SubmitChanges after the loop.
            element.Archive = False
            worker.ReportProgress(j)
            j += 1
        Next
        db.SubmitChanges()
    End Sub

    Friend Function SupprimerElements(ByVal listeChoisi As List(Of Calcul), ByVal worker As System.ComponentModel.BackgroundWorker) As List(Of Calcul)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Dim j As Integer = 0
        Dim listeResultat As List(Of Calcul) = New List(Of Calcul)
        For Each element In listeChoisi
            ' A refused deletion is not an error. The item is collected and handed back to the
            ' caller.
            If (Not (SupprimerElement(element))) Then
                listeResultat.Add(element)
            End If
            worker.ReportProgress(j)
            j += 1
        Next

        Return listeResultat
    End Function

End Class
