''' <summary>
''' Lists the production codes of the chosen workshops, excluding code 0 and obsolete rows, sorted
''' ascending; on error it logs and returns Nothing rather than an empty list.
''' </summary>
Public Class ProductionRepository
    ''' <summary>
    ''' Récupère la liste des productions disponibles dans un atelier
    ''' et qui ne sont ni obsolètes, ni fictives.
    ''' </summary>
    Friend Shared Function GetListeProductionsDispoByAtelier(listeSelectedAteliers As List(Of Integer)) As List(Of Integer)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim listePrductionsDispo As List(Of Integer)

        Try
            ' A row passes only if its Code_atelier is in the list, so an empty
            ' listeSelectedAteliers yields no codes; matching codes 7, 3, 5 come back as 3, 5, 7.
            listePrductionsDispo = (From p In db.Production
                                        Where (listeSelectedAteliers.Contains(p.Code_atelier) And
                                               p.Code_production <> 0 And
                                              Not p.Obsolete = True)
                                        Order By p.Code_production
                                        Select Code_production = p.Code_production).ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            ' Callers must check for Nothing before using the result.
            listePrductionsDispo = Nothing
        End Try

        Return listePrductionsDispo
    End Function

End Class
