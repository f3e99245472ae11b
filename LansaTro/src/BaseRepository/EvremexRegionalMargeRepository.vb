' Reads, updates and inserts the EvremexMargeRegional row of CODE_REGION_BASE, and records in
' Statut whether a row was added (1) or changed (2). Each method logs its failures and sends them
' through GestionApplication.EnvoieLog, so no exception reaches the caller.
Namespace BaseRepository
Public Class EvremexRegionalMargeRepository

#Region "Table Marge Regional"

    Public Shared Function GetMarge() As EvremexMargeRegional
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim result = From source In db.EvremexMargeRegional Where source.Code_region = CODE_REGION_BASE Select source
            ' FirstOrDefault returns Nothing when the region has no row, which is the same value
            ' returned on error, so a Nothing result alone does not tell the two cases apart.
            Dim marge = result.FirstOrDefault
            Return marge
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            GestionApplication.EnvoieLog(False, False)
            Return Nothing
        End Try
    End Function


    Friend Shared Sub ModifierMarge(ByVal elementSource As EvremexMargeRegional)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' Statut is overwritten with 2 whatever it held, including the 1 set by AjouterMarge.
            elementSource.Statut = 2
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            GestionApplication.EnvoieLog(False, False)
        End Try
    End Sub

    Friend Shared Sub AjouterMarge(ByVal elementSource As EvremexMargeRegional)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' The code and region are set before InsertOnSubmit so the inserted row already
            ' carries them, and any Code_region the caller supplied is replaced.
            elementSource.SetCodeMarge()
            elementSource.Code_region = CODE_REGION_BASE
            elementSource.Statut = 1
            db.EvremexMargeRegional.InsertOnSubmit(elementSource)
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            GestionApplication.EnvoieLog(False, False)
        End Try
    End Sub

#End Region

End Class
End Namespace
