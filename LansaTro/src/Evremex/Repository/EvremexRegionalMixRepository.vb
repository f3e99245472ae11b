' Reads and writes regional mix records through a new EvremexDataContext created for each call,
' always restricted to the application code from GestionInterfaces.ApplicationJalveLio. The two
' list functions return rows of the base region sorted by name, while the modify, add and delete
' routines find rows by mix code, region and application code and submit at once. No state is kept
' between calls, so the methods can be called in any order. Every method logs its entry and
' handles its own exceptions: readers then return Nothing, writers log and call
' GestionApplication.EnvoieLog instead of rethrowing.
Imports LansaTro.Evremex.DAO

Namespace Evremex.Repository
    Public Class EvremexRegionalMixRepository

        'listes tous les mix disponibles
        Public Shared Function GetListeMixDispo() As List(Of EvremexMixRegional)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                Using interfaceContext As New EvremexDataContext
                    ' Keeps only base-region rows flagged Affiche for this application; ToList
                    ' runs the query before the context is disposed, so the caller receives a
                    ' filled list in name order.
                    Dim listeMixbase = (From source In interfaceContext.EvremexMixRegional
                                       Where source.Code_region = CODE_REGION_BASE And source.Affiche _
                                       And source.Code_application_jalvelio = Declarations.GestionInterfaces.ApplicationJalveLio.Code_application
                                       Select source
                                       Order By source.Nom).ToList
                    Return (listeMixbase)
                End Using
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                ' On failure callers get Nothing rather than an empty list, so they must test for
                ' it.
                Return Nothing
            End Try
        End Function

        'liste tous les mix
        Public Shared Function GetListeMixes() As List(Of EvremexMixRegional)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                Using interfaceContext As New EvremexDataContext
                    ' Same filter as GetListeMixDispo without the Affiche test, so hidden mixes
                    ' are included too.
                    Dim listeMixbase = (From source In interfaceContext.EvremexMixRegional
                                       Where source.Code_region = CODE_REGION_BASE _
                                       And source.Code_application_jalvelio = Declarations.GestionInterfaces.ApplicationJalveLio.Code_application
                                       Select source
                                       Order By source.Nom).ToList
                    Return (listeMixbase)
                End Using
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return Nothing
            End Try
        End Function

        'Modifier le mix
        Friend Shared Sub ModifierMix(elementSource As EvremexMixRegional)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                Using interfaceContext As New EvremexDataContext
                    ' SingleOrDefault throws if several rows match and yields Nothing if none
                    ' does; in that case the next assignment raises and control ends in the Catch.
                    Dim elementModifier As EvremexMixRegional = (From source In interfaceContext.EvremexMixRegional
                                                                Where source.Code_evremex_mix_regional = elementSource.Code_evremex_mix_regional And source.Code_region = elementSource.Code_region And source.Code_application_jalvelio = Declarations.GestionInterfaces.ApplicationJalveLio.Code_application
                                                                Select source).SingleOrDefault
                    ' Only the illustration path, name and Affiche are copied; other stored fields
                    ' are left as they are.
                    elementModifier.Chemin_illustration = elementSource.Chemin_illustration
                    elementModifier.Nom = elementSource.Nom
                    elementModifier.Affiche = elementSource.Affiche
                    ' The status marks the row as modified, and SubmitChanges writes all four
                    ' changes in one update.
                    elementModifier.Statut = StatutEnregistrement.AModifier
                    interfaceContext.SubmitChanges()
                End Using
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                GestionApplication.EnvoieLog(False, False)
            End Try
        End Sub

        'ajoute le mix
        Friend Shared Sub AjouterMix(elementSource As EvremexMixRegional)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                Using interfaceContext As New EvremexDataContext
                    ' A new entity is built rather than inserting elementSource, so the caller's
                    ' object is never attached to this short-lived context; the region is forced
                    ' to the base region whatever the source held.
                    Dim elementAjoute As New EvremexMixRegional With {
                        .Code_evremex_mix_regional = elementSource.Code_evremex_mix_regional,
                        .Code_region = CODE_REGION_BASE,
                        .Nom = elementSource.Nom,
                        .Chemin_illustration = elementSource.Chemin_illustration,
                        .Affiche = elementSource.Affiche,
                        .Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application,
                        .Statut = StatutEnregistrement.Ajoute
                    }
                    ' The caller's object gets the same region and status, set before
                    ' SubmitChanges, so they stay changed even if the insert then fails.
                    elementSource.Code_region = CODE_REGION_BASE
                    elementSource.Statut = StatutEnregistrement.Ajoute
                    interfaceContext.EvremexMixRegional.InsertOnSubmit(elementAjoute)
                    interfaceContext.SubmitChanges()
                End Using
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                GestionApplication.EnvoieLog(False, False)
            End Try
        End Sub

        '' Supprimer le mix
        Friend Shared Function SupprimerMix(elementSelectionne As EvremexMixRegional) As Boolean
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                Using interfaceContext As New EvremexDataContext
                    ' DeleteAllOnSubmit enumerates the query and marks each match, so zero matches
                    ' deletes nothing and still returns True.
                    interfaceContext.EvremexMixRegional.DeleteAllOnSubmit((From source In interfaceContext.EvremexMixRegional
                                                                      Where source.Code_evremex_mix_regional = elementSelectionne.Code_evremex_mix_regional And source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application _
                                                                         And source.Code_region = elementSelectionne.Code_region))
                    interfaceContext.SubmitChanges()
                End Using
                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                GestionApplication.EnvoieLog(False, False)
                ' Nothing converted to Boolean is False, so a failed delete reports False.
                Return Nothing
            End Try
        End Function


    End Class
End Namespace
