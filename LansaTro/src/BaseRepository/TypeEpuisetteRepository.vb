' Reads TypeEpuisette rows through the shared db context and returns them as lists. One method
' returns all rows sorted by NomTraduction, and the other returns the rows matching one
' Code_atelier. Both log their entry, and they handle errors differently.
Imports LansaTro.BaseRepository

Namespace BaseRepository
Public Class TypeEpuisetteRepository
    ''' <summary>
    ''' Retour de la liste des types epuisette
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetListeElements() As List(Of TypeEpuisette)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            Dim listTypeEpuisette As List(Of TypeEpuisette) = (From source In db.TypeEpuisette Select source).ToList

            ' All rows are loaded first, then sorted in memory by NomTraduction.
            Return listTypeEpuisette.OrderBy(Function(x) x.NomTraduction).ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            ' On failure this returns Nothing, so callers must check for it before use.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Récupération des types epuisette d'un atelier
    ''' </summary>
    ''' <param name="codeAtelier">Code de l'atelier</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetElementByAtelier(codeAtelier As Integer) As List(Of TypeEpuisette)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            Return (From source In db.TypeEpuisette
                    Where source.Code_atelier = codeAtelier Select source).ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            ' On failure this returns an empty list, so callers cannot tell an error from a
            ' Code_atelier with no rows.
            Return New List(Of TypeEpuisette)
        End Try
    End Function

End Class
End Namespace
