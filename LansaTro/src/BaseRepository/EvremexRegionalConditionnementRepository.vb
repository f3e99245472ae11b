' Maintains the regional packaging rows of the mineral module in the Basesandeasy data context:
' two read methods return name-sorted lists, and three write methods update, insert or delete a
' row. Every method opens its own context and disposes it on exit, so returned objects are not
' tracked by a later context. Reads return Nothing on failure, update and insert log, send the log
' and rethrow, and delete reports failure by returning False.
Imports LansaTro.Evremex.DAO

Namespace BaseRepository
Public Class EvremexRegionalConditionnementRepository

    ''' <summary>
    ''' Unlike GetListeConditionnement, keeps only rows whose Affiche flag is set.
    ''' </summary>
    Public Shared Function GetListeConditionnementDispo() As List(Of EvremexConditionnementRegional)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            Using context As New Basesandeasy
                ' ToList runs the query before the Using block disposes the context; returning the
                ' bare query would fail when enumerated later.
                Return (From source In context.EvremexConditionnementRegional
                        Where source.Code_region = CODE_REGION_BASE And source.Affiche And source.Code_module_regional = CODE_MODULE_MINERAL
                        Select source
                        ).OrderBy(Function(source) source.Nom).ToList
            End Using
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    Public Shared Function GetListeConditionnement() As List(Of EvremexConditionnementRegional)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            Using context As New Basesandeasy
                Return (From source In context.EvremexConditionnementRegional
                        Where source.Code_region = CODE_REGION_BASE And source.Code_module_regional = CODE_MODULE_MINERAL
                        Select source
                        ).OrderBy(Function(source) source.Nom).ToList
            End Using
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    Friend Shared Sub ModifierConditionnement(elementSource As EvremexConditionnementRegional)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            Using context As New Basesandeasy
                Dim Element As EvremexConditionnementRegional
                ' SingleOrDefault gives Nothing when no row matches, so the next line then throws
                ' and the catch rethrows; two matching rows also throw.
                Element = (From source In context.EvremexConditionnementRegional
                           Where source.Code_evremex_conditionnement_regional = elementSource.Code_evremex_conditionnement_regional And source.Code_region = elementSource.Code_region And source.Code_module_regional = CODE_MODULE_MINERAL
                           Select source
                               ).SingleOrDefault
                Element.Cout = elementSource.Cout
                Element.Nom = elementSource.Nom
                Element.Nom_impression = elementSource.Nom_impression
                Element.Affiche = elementSource.Affiche
                ' Every update sets Statut to 2, whatever its previous value, while insertion uses
                ' 1.
                Element.Statut = 2
                context.SubmitChanges()
            End Using
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            ' Errors are logged and reported, then rethrown so the caller knows the save did not
            ' happen.
            GestionApplication.EnvoieLog(False, False)
            Throw
        End Try
    End Sub

    Friend Shared Sub AjouterConditionnement(elementSource As EvremexConditionnementRegional)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            Using context As New Basesandeasy
                ' Runs before the new row is built so the code it assigns to elementSource is
                ' copied into the inserted row.
                elementSource.SetCodeConditionnement()
                ' A separate object is inserted so the caller's instance never becomes attached to
                ' this context.
                Dim NouveauElement As New EvremexConditionnementRegional With {.Code_evremex_conditionnement_regional = elementSource.Code_evremex_conditionnement_regional, .Code_region = CODE_REGION_BASE, .Cout = elementSource.Cout, .Nom = elementSource.Nom, .Nom_impression = elementSource.Nom_impression, .Affiche = elementSource.Affiche, .Code_module_regional = CODE_MODULE_MINERAL, .Statut = 1}
                ' Makes the caller's object match the inserted row's region and status, so a later
                ' ModifierConditionnement or SupprimerConditionnement call can find that row by
                ' its region.
                elementSource.Code_region = CODE_REGION_BASE
                elementSource.Statut = 1
                context.EvremexConditionnementRegional.InsertOnSubmit(NouveauElement)
                context.SubmitChanges()
            End Using
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            GestionApplication.EnvoieLog(False, False)
            Throw
        End Try
    End Sub

    Friend Shared Function SupprimerConditionnement(elementSelectionne As EvremexConditionnementRegional) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            Using context As New Basesandeasy
                ' Deletes every row matching the key, the mineral module and the given region; if
                ' none match, nothing is deleted and the method still returns True.
                context.EvremexConditionnementRegional.DeleteAllOnSubmit(From source In context.EvremexConditionnementRegional Where source.Code_evremex_conditionnement_regional = elementSelectionne.Code_evremex_conditionnement_regional And source.Code_module_regional = CODE_MODULE_MINERAL And source.Code_region = elementSelectionne.Code_region)
                context.SubmitChanges()
            End Using
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            GestionApplication.EnvoieLog(False, False)
            Return False
        End Try
    End Function

End Class
End Namespace
