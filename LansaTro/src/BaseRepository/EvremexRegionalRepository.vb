' Lists, updates, inserts and deletes the EvremexConditionnementRegional rows of CODE_REGION_BASE,
' with the same steps as the presentation repository except that every write method returns a
' Boolean. Lists are sorted by Nom and come back as Nothing on error, with the error logged but
' not sent. Writes stamp Statut with 1 on insert and 2 on update, then save through
' db.SubmitChanges. On failure they log, send the log and return False.
Namespace BaseRepository
Public Class EvremexRegionalRepository


#Region "Table Conditionnement Regional"

    Public Shared Function GetListeConditionnementDispo() As List(Of EvremexConditionnementRegional)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' GetListeConditionnementDispo keeps only rows with Affiche true, while
            ' GetListeConditionnement returns every row of the region. Both return Nothing, not an
            ' empty list, when the query throws.
            Dim result = From source In db.EvremexConditionnementRegional Where source.Code_region = CODE_REGION_BASE And source.Affiche Select source Order By source.Nom
            Return result.ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    Public Shared Function GetListeConditionnement() As List(Of EvremexConditionnementRegional)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim result = From source In db.EvremexConditionnementRegional Where source.Code_region = CODE_REGION_BASE Select source Order By source.Nom
            Return result.ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    Friend Shared Function ModifierConditionnement(ByVal elementSource As EvremexConditionnementRegional) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' True means only that SubmitChanges raised no exception. Statut ends at 2 even if the
            ' row was inserted with 1.
            elementSource.Statut = 2
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            GestionApplication.EnvoieLog(False, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Errors are logged and sent, and False tells the caller the insert failed.
    ''' </summary>
    Friend Shared Function AjouterConditionnement(ByVal elementSource As EvremexConditionnementRegional) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' SetCodeConditionnement runs before InsertOnSubmit so the row carries its code when
            ' submitted, and Code_region is forced to CODE_REGION_BASE whatever the caller set.
            elementSource.SetCodeConditionnement()
            elementSource.Code_region = CODE_REGION_BASE
            elementSource.Statut = 1
            db.EvremexConditionnementRegional.InsertOnSubmit(elementSource)
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            GestionApplication.EnvoieLog(False, False)
            Return False
        End Try
    End Function

    Friend Shared Function SupprimerConditionnement(ByVal elementSelectionne As EvremexConditionnementRegional) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' If SubmitChanges throws, the method logs the error, sends the log and returns False,
            ' so callers should check the result before treating the row as gone.
            db.EvremexConditionnementRegional.DeleteOnSubmit(elementSelectionne)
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
