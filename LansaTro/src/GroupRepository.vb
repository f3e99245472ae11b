''' <summary>
''' Loads every product group except code 0, sorted by name; if the query throws, the error is
''' logged and an empty list is returned.
''' </summary>
Public Class GroupRepository

    ''' <summary>
    ''' Charge la liste des groupes de produit
    ''' </summary>
    Public Shared Function ChargerListeGroups() As List(Of GroupeProduit)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Try
            ' The function name serves as the return variable, so both branches assign it.
            ChargerListeGroups = (From pr In db.GroupProduit
                                  Where pr.Code_groupe_produit <> 0
                                  Order By pr.Nom Select pr).ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            ChargerListeGroups = New List(Of GroupeProduit)
        End Try

    End Function

End Class
