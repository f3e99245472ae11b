' Reads formula and nutrient rows from the Basesandeasy data context as in-memory lists, each
' query in its own context that is disposed before the list is returned. Both methods log their
' entry and, on any exception, log it and return Nothing rather than an empty list, so callers
' must check for Nothing.
Imports LansaTro.Evremex.DAO

Namespace BaseRepository
Public Class EvremexFormulesRepositiry

    ''' <summary>
    ''' Loads only the formulas belonging to the current JalveLio application.
    ''' </summary>
    Friend Shared Function ChargerListeFormules() As List(Of EvremexFormule)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            Dim MaListeFormules As New List(Of EvremexFormule)
            Using Context As New Basesandeasy
                MaListeFormules = (From source In Context.EvremexFormule Where source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application Select source).ToList
            End Using
            Return MaListeFormules
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    Friend Shared Function ChargerListeNutrimentsModuleEvremex() As List(Of NutrimentModuleRegional)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            Dim MaListeNutriments As New List(Of NutrimentModuleRegional)
            Using Context As New Basesandeasy
                ' The module code is a literal 1 here rather than a shared constant, so loading
                ' another module's nutrients means editing this line.
                MaListeNutriments = (From source In Context.NutrimentModuleRegional Where source.Code_module_regional = 1 Select source).ToList
            End Using
            Return MaListeNutriments
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

End Class
End Namespace
