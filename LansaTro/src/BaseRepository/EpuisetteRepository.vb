Imports System.Linq.Expressions
Imports LansaTro.ModelMetier
Imports System.Data.Linq
Namespace BaseRepository
Public Class EpuisetteRepository
    ''' <summary>
    ''' Returns the breeder's epuisettes of one type, newest reading first. Only rows owned by the
    ''' base technician and base region constants are matched. On any error it logs and returns
    ''' Nothing rather than an empty list, so callers must test for Nothing.
    ''' </summary>
    Public Shared Function ChargerListeEpuisetteEleveur(codeEleveur As Integer, codeTypeEpuisette As Integer) As List(Of Epuisette)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Return (From epuis In db.Epuisette
                    Where epuis.Code_eleveur = codeEleveur And epuis.Code_user = CODE_TECHNICIEN_BASE And
                        epuis.Code_region_user = CODE_REGION_BASE And epuis.Code_type_epuisette = codeTypeEpuisette
                    Select epuis Order By epuis.Date_releve Descending).ToList()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the epuisettes that point at the given calcul, matched on user, region and calcul
    ''' code, with the oldest reading first.
    ''' </summary>
    Public Shared Function GetListeEpuisettesByCalculUtilise(calcul As Calcul) As List(Of Epuisette)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Return (From ep In db.Epuisette
                    Where
                        ' The comparisons yield a nullable Boolean here. If(..., False) turns a
                        ' Nothing result into False, so rows with a null key part are dropped
                        ' instead of failing the filter.
                        If(ep.Code_user = calcul.Code_user And ep.Code_region_user = calcul.Code_region_user And
                        calcul.Code_calcul = ep.Code_calcul, False)
                    Select ep Distinct Order By ep.Date_releve).ToList()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function
End Class
End Namespace
