' Reads, checks and replaces parameter values stored per workshop, breeder and user in the shared
' db context. The single-row lookup only sees rows owned by the base technician and base region.
' The usage check counts rows across all owners. Saving replaces every row of one workshop,
' breeder and user with the given list in a single SubmitChanges.
Namespace BaseRepository
Public Class ParametreAtelierElevageRepository

    ''' <summary>
    ''' Returns Nothing both when no row matches and when the query throws, so a caller cannot tell
    ''' the two cases apart. FirstOrDefault means that duplicate rows are tolerated and one of them
    ''' is returned.
    ''' </summary>
    Public Shared Function GetElement(codeAtelier As Integer, codeParametre As Integer, codeEleveur As Integer) As ParametreAtelierElevage
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim itemTrouve = (From paramAtEl In db.ParametreAtelierElevage _
                             Where paramAtEl.Code_atelier = codeAtelier _
                             And paramAtEl.Code_eleveur = codeEleveur _
                             And paramAtEl.Code_parametre = codeParametre _
                             And paramAtEl.Code_user = CODE_TECHNICIEN_BASE _
                             And paramAtEl.Code_region_user = CODE_REGION_BASE _
                             Select paramAtEl).FirstOrDefault
            Return itemTrouve
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Counts rows for the parameter across every workshop, breeder and user. There is no Try block
    ''' here, so a query exception reaches the caller instead of being logged.
    ''' </summary>
    Public Shared Function IsParametreUtilise(codeParametre As Integer) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim nbParametres = (From source In db.ParametreAtelierElevage
                            Where source.Code_parametre = codeParametre).Count

        If nbParametres > 0 Then Return True Else Return False

    End Function

    ''' <summary>
    ''' Works as a replace rather than a merge. Rows of the workshop, breeder, user and region that
    ''' are absent from the list are gone after the save. The list items are inserted as given,
    ''' without their keys being checked against the arguments.
    ''' </summary>
    Public Shared Function SauvegarderParametres(listeParametres As List(Of ParametreAtelierElevage), codeAtelier As Integer, codeEleveur As Integer, codeUser As Integer, codeRegionUser As Integer) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try

            ' The deletion is only queued here. It reaches the database together with the inserts
            ' at SubmitChanges, so both succeed or fail in that one call.
            db.ParametreAtelierElevage.DeleteAllOnSubmit(From el In db.ParametreAtelierElevage _
                                                         Where el.Code_atelier = codeAtelier _
                                                         And el.Code_user = codeUser _
                                                         And el.Code_region_user = codeRegionUser _
                                                         And el.Code_eleveur = codeEleveur)

            For Each parametre In listeParametres
                Dim codeParametre = parametre.Code_parametre
                ' Every saved row is forced to Statut 1, whatever value it arrived with.
                parametre.Statut = 1
                db.ParametreAtelierElevage.InsertOnSubmit(parametre)
            Next

            db.SubmitChanges()
            Return True

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return False
        End Try

    End Function

End Class
End Namespace
