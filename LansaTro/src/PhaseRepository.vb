' Lists the phases linked to a production code for the current application, logging each call and
' reporting any error instead of throwing.
Imports System.Reflection

Public Class PhaseRepository

#Region "Properties"

    ''' <summary>
    ''' Liste des phases utilisées sur la fonctionnalité associée au code production en cours d'utilisation
    ''' </summary>
    Public Shared ReadOnly Property GetPhaseUtiliseByProduction(ByVal codeProduction As Integer) As List(Of Phase)
        Get
            EcritFunctionName(MethodBase.GetCurrentMethod())
            Try
                ' Keeps rows for this production and the current application, skips phase code 0,
                ' then returns each row's PhaseX.
                Return db.PhaseProduction.Where(Function(x) x.Code_production = codeProduction And x.Code_phase <> 0 And x.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application).Select(Function(x) x.PhaseX).ToList
            Catch ex As Exception
                ErrorMessage(ex, MethodBase.GetCurrentMethod())
                ' On failure, callers receive Nothing rather than an empty list, so they must
                ' check for it.
                GetPhaseUtiliseByProduction = Nothing
            End Try
        End Get
    End Property

#End Region

End Class
