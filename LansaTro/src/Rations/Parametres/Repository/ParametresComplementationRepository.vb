' Reads and writes CalculComplementation rows through a Baseminenix data context that is opened
' for each call and disposed at its end. Loading looks up the single row for a calculation, user
' and region. Saving builds a new row from a ParametrageComplementation and the ration's keys.
Imports LansaTro.Rations.Parametres.Model

Namespace Rations.Parametres.Repository
Public Class ParametresComplementationRepository

#Region "FUNCTIONS"

    ''' <summary>
    ''' This always inserts a new row, keyed by the ration's calculation, user and region codes. The
    ''' levels and the step are narrowed to Single. Any failure is logged and False is returned.
    ''' </summary>
    Friend Shared Function AjouterComplementationRation(parametrage As ParametrageComplementation, rationASauvegarder As Ration) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Try
            Using db As New Baseminenix
                Dim toAdd = New CalculComplementation With {.Code_calcul = rationASauvegarder.Code_calcul, .Code_user = rationASauvegarder.Code_user, .Code_region_user = rationASauvegarder.Code_region_user, .Cumul_ci = False, .Niveau_maximum_complementation = CType(parametrage.Max, Single), .Niveau_minimum_complementation = CType(parametrage.Min, Single), .Pas_progression = CType(parametrage.PasProgression, Single)}
                db.CalculComplementation.InsertOnSubmit(toAdd)
                ' The row is written only at SubmitChanges; an error there skips Return True and
                ' ends in the Catch.
                db.SubmitChanges()
            End Using
            Return True
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Return False
        End Try
    End Function

    Public Shared Function ChargerParametres(codeCalcul As Int32, codeUser As Int32, codeRegionUser As Int32) As CalculComplementation
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)


        Try
            Using db As New Baseminenix
                ' SingleOrDefault gives Nothing when no row matches and throws when several match;
                ' that exception is caught below, so the caller also receives Nothing.
                Return (From source In db.CalculComplementation
                    Where source.Code_calcul = codeCalcul AndAlso source.Code_user = codeUser AndAlso source.Code_region_user = codeRegionUser
                Select source).SingleOrDefault
            End Using
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
        Return Nothing
    End Function

#End Region

End Class
End Namespace
