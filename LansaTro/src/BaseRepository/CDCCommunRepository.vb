' Reads two reference lists for the current application code from the shared context `db`. Each
' query filters a link table on the application code and one boolean flag, takes the linked entity
' and sorts it by NomTraduction. On any exception the error is logged, EnvoieLog is called and
' Nothing is returned, so callers must expect Nothing as well as an empty list.
Option Strict On
Imports CaltalinModel

Namespace BaseRepository

    Public Class CDCCommunRepository

        Friend Shared Function GetListeAllNutriments() As List(Of Nutriment)
            Call Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

            Try

                ' Only nutriments whose Mineral_carte flag is set are kept. The first ToList runs
                ' the query, so the sort by NomTraduction happens in memory on the loaded objects.
                Return (From tmp In db.NutrimentApplicationJALVELIO
                           Where tmp.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application _
                            And tmp.Mineral_carte _
                            Select tmp.NutrimentX).ToList.OrderBy((Function(x) x.NomTraduction)).ToList

            Catch ex As Exception
                Call Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
                Call GestionApplication.EnvoieLog(False, False)
                Return Nothing
            End Try

        End Function

        Friend Shared Function GetListeAllProductions() As List(Of Production)
            Call Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

            Try

                ' Only productions flagged Evremex are listed, sorted in memory by
                ' NomTraduction.
                Return (From tmp In db.ProductionApplicationJALVELIO
                           Where tmp.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application _
                           And tmp.Evremex _
                            Select tmp.ProductionX).ToList.OrderBy((Function(x) x.NomTraduction)).ToList

            Catch ex As Exception
                Call Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
                Call GestionApplication.EnvoieLog(False, False)
                Return Nothing
            End Try

        End Function

    End Class

End Namespace
