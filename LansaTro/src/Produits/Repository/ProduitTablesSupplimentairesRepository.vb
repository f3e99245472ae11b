Namespace Produits.Repository
    Public Class ProduitTablesSupplimentairesRepository
        ''' <summary>
        ''' Charge la liste des types d'Ingestibilite à l'initialisation de l'application.
        ''' </summary>
        ''' <returns>Renvoit la liste de tous les types d'Ingestibilite enregsitré dans la base de données.</returns>
        Public Shared Function ChargerListeIngestibilite() As List(Of Model.Ingestibilite)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                Using V_Connexion As New Basesandeasy
                    Dim listIngestibilite = (From ing In V_Connexion.Ingestibilite
                                            Order By ing.Nom
                                            Select ing).ToList _
                    .Select(Function(source) New Model.Ingestibilite(source.Code_ingestibilite, source.NomTraduction, source.Valeur)).ToList
                    ' The list is sorted again on the model name, since the query sorts on the
                    ' table column and the name built from NomTraduction may differ.
                    Return listIngestibilite.OrderBy(Function(x) x.Nom).ToList
                End Using
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
            ' Returns Nothing when loading fails; the error is only logged, so callers must test
            ' for Nothing.
            Return Nothing
        End Function

    End Class
End Namespace
