' Reads national economic production criteria from the db table, always restricted to rows whose
' Code_pays equals CODE_PAYS_BASE. The shared overloads query either by the full production, level
' and race of a ProductionConcret or by production code alone. The instance override builds on the
' first overload and converts each row through GetCritereCommun. Every method turns an exception
' into an empty list, so callers cannot tell a failure from no data.
Imports LansaTro.FunctionsApplication



Public Class CritereEconomiqueProductionNationalRepository
    Inherits CritereCommunNational

    Public Overrides Function GetListeCriteres(ByVal productionConcret As ProductionConcret) As System.Collections.Generic.List(Of CritereCommunEleveur)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            ' The query matches on production, level and race together, so the result holds only
            ' the rows for this exact combination.
            Dim liste As List(Of CritereEconomiqueProductionNational) = GetListeCriteresNationaux(productionConcret)
            Dim listeCritereEleveur As New List(Of CritereCommunEleveur)

            For Each critere As CritereEconomiqueProductionNational In liste
                listeCritereEleveur.Add(critere.GetCritereCommun)
            Next
            Return listeCritereEleveur
        Catch ex As Exception
            ' An exception from any GetCritereCommun call discards the rows already converted, and
            ' the caller gets an empty list rather than a partial one.
            Return New List(Of CritereCommunEleveur)
        End Try
    End Function


    Public Shared Function GetListeCriteresNationaux(ByVal productionConcret As ProductionConcret) As List(Of CritereEconomiqueProductionNational)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim criteres As CritereEconomiqueProductionNational = Nothing
        Try
            Dim listeRetour As New List(Of CritereEconomiqueProductionNational)
            ' The Production, Niveau and Race of productionConcret must all be set; if one is
            ' Nothing, the exception is caught and an empty list is returned.
            listeRetour = (From crit In db.CritereEconomiqueProductionNational _
                           Where crit.Code_production = productionConcret.Production.Code_production _
                           And crit.Code_niveau = productionConcret.Niveau.Code_niveau _
                           And crit.Code_race = productionConcret.Race.Code_race _
                           And crit.Code_pays = CODE_PAYS_BASE _
                           Select crit).ToList()
            Return listeRetour

        Catch ex As Exception
            Return New List(Of CritereEconomiqueProductionNational)
        End Try
    End Function

    ''' <summary>
    ''' This overload ignores level and race and returns every base-country row for the production.
    ''' </summary>
    Public Shared Function GetListeCriteresNationaux(ByVal codeProduction As Integer) As List(Of CritereEconomiqueProductionNational)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            Dim resultList As New List(Of CritereEconomiqueProductionNational)
            resultList = (From crit In db.CritereEconomiqueProductionNational _
                          Where crit.Code_production = codeProduction _
                          And crit.Code_pays = CODE_PAYS_BASE _
                          Select crit).ToList()

            Return resultList
        Catch ex As Exception
            Return New List(Of CritereEconomiqueProductionNational)
        End Try
    End Function

End Class
