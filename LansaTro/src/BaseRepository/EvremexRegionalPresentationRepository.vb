' Lists, updates, inserts and deletes the EvremexPresentationRegional rows of CODE_REGION_BASE.
' Both list methods sort by Nom, and one keeps only rows with Affiche set. On error they return
' Nothing without calling EnvoieLog. The write methods set Statut to 1 on insert and 2 on update,
' and they log and send failures. Only SupprimerPresentation reports success to its caller.
Namespace BaseRepository
Public Class EvremexRegionalPresentationRepository

#Region "Table Presentation Regional"

    Public Shared Function GetListePresentationDispo() As List(Of EvremexPresentationRegional)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' A row must belong to CODE_REGION_BASE and also have Affiche true. Callers should
            ' test for Nothing before using the list, because an error gives Nothing rather than
            ' an empty list.
            Dim result = From source In db.EvremexPresentationRegional Where source.Code_region = CODE_REGION_BASE And source.Affiche Select source Order By source.Nom
            Return result.ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    Public Shared Function GetListePresentation() As List(Of EvremexPresentationRegional)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim result = From source In db.EvremexPresentationRegional Where source.Code_region = CODE_REGION_BASE Select source Order By source.Nom
            Return result.ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    Friend Shared Sub ModifierPresentation(ByVal elementSource As EvremexPresentationRegional)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' No value is returned, so a failed SubmitChanges shows up only in the log.
            elementSource.Statut = 2
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            GestionApplication.EnvoieLog(False, False)
        End Try
    End Sub

    Friend Shared Sub AjouterPresentation(ByVal elementSource As EvremexPresentationRegional)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' SetCodePresentation runs before InsertOnSubmit so the row has its code when
            ' submitted, and Code_region is forced to CODE_REGION_BASE whatever the caller set.
            elementSource.SetCodePresentation()
            elementSource.Code_region = CODE_REGION_BASE
            elementSource.Statut = 1
            db.EvremexPresentationRegional.InsertOnSubmit(elementSource)
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            GestionApplication.EnvoieLog(False, False)
        End Try
    End Sub

    Friend Shared Function SupprimerPresentation(ByVal elementSelectionne As EvremexPresentationRegional) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' A delete that fails at SubmitChanges is logged and reported as False. True means
            ' only that SubmitChanges returned without an exception.
            db.EvremexPresentationRegional.DeleteOnSubmit(elementSelectionne)
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            GestionApplication.EnvoieLog(False, False)
            Return False
        End Try
    End Function

#End Region

End Class
End Namespace
