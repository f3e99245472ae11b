''' <summary>
''' Reads the environment (building, straw, water) saved with a calculation or for a breeder's
''' production, for the current technician and region. Nothing when there is none.
''' </summary>
Public Class EffetEnvironnementRepository

    Public Shared Function GetListeElementsCalcul(codeCalcul As Integer) As EffetEnvironnementCalcul
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Return (From source In Declarations.db.EffetEnvironnementCalcul
                Where source.Code_calcul = codeCalcul And source.Code_user = CODE_TECHNICIEN_BASE And source.Code_region_user = CODE_REGION_BASE
                Select source).SingleOrDefault
    End Function

    Public Shared Function GetListeElementsEleveur(codeEleveur As Integer, codeProduction As Integer) As EffetEnvironnementEleveur
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Return (From source In Declarations.db.EffetEnvironnementEleveur
                Where source.Code_eleveur = codeEleveur And source.Code_production = codeProduction _
                And source.Code_user = CODE_TECHNICIEN_BASE And source.Code_region_user = CODE_REGION_BASE
                Select source).SingleOrDefault
    End Function

    ''' <summary>
    ''' Removes the breeder's environment rows for every production, matched on the breeder's own
    ''' user and region codes as the breeder's criteria are removed.
    ''' </summary>
    Public Shared Sub SupprimerEffetEnvironnementEleveur(eleveur As Eleveur)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Declarations.db.EffetEnvironnementEleveur.DeleteAllOnSubmit(From source In Declarations.db.EffetEnvironnementEleveur
                                                                        Where source.Code_eleveur = eleveur.Code_eleveur And source.Code_user = eleveur.Code_user And source.Code_region_user = eleveur.Code_region_user)
            Declarations.db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

End Class
