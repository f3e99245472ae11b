' Reads phases from the shared Declarations.db context in three ways: all of them, those linked to
' a production for GestionInterfaces.ApplicationJalveLio.Code_application, or a single phase by
' its code. Each method logs its entry. On any exception it logs the error and returns Nothing
' instead of throwing, so callers must tell Nothing apart from an empty list.
Imports System.Data.SqlServerCe
Imports LansaTro.CustomObservableCollection
Imports System.Reflection

Public Class PhaseViewModel
    ''' <summary>
    ''' Retourne la liste des élements.
    ''' </summary>
    Public Shared Function GetListeElements() As List(Of Phase)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try
            ' The query sorts by Nom, then the loaded objects are re-sorted by NomTraduction after
            ' ToList. OrderBy is stable, so phases with equal NomTraduction keep their Nom order.
            Dim liste As List(Of Phase) = (From source In Declarations.db.Phase
                                       Order By source.Nom).ToList().OrderBy(Function(x) x.NomTraduction).ToList()
            Return liste
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Retourne les phases disponibles par production
    ''' </summary>
    ''' <param name="codeProduction">Code de la production</param>
    ''' <param name="saufGenerique">True si l'on ne veut par récupérer les phases génériques (ex: ouverture de production)</param>
    Public Shared Function GetListeElementsByProduction(codeProduction As Integer, Optional ByVal saufGenerique As Boolean = False) As List(Of Phase)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try
            Dim listPhase As List(Of Phase)
            ' The two queries differ only in the Code_phase <> 0 filter. The join pairs each
            ' matching PhaseProduction row with its Phase, so a phase linked by several rows for
            ' the same production and application appears once per row.
            If (saufGenerique) Then
                ' Pas de phases génériques
                listPhase = (From trp In Declarations.db.PhaseProduction
                            From tr In Declarations.db.Phase
                            Where trp.Code_production = codeProduction And trp.Code_phase = tr.Code_phase And
                            trp.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And tr.Code_phase <> 0
                            Select tr).OrderBy(Function(tr) tr.Nom).ToList()
            Else
                listPhase = (From trp In Declarations.db.PhaseProduction
                            From tr In Declarations.db.Phase
                            Where trp.Code_production = codeProduction And trp.Code_phase = tr.Code_phase And
                            trp.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
                            Select tr).OrderBy(Function(tr) tr.Nom).ToList()
            End If
            ' The final order is PhaseGenerique first, then NomTraduction. The query's Nom order
            ' survives only as the last tie-breaker, because OrderBy is stable.
            Return listPhase.OrderBy(Function(x) x.PhaseGenerique).ThenBy(Function(x) x.NomTraduction).ToList()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Retourne le détail de la phase par son Code_phase.
    ''' </summary>
    Public Shared Function GetElementByCode(codeElement As Integer) As Phase
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try
        ' SingleOrDefault yields Nothing when no phase has this code and throws when several do.
        ' The Catch turns that second case into a logged error and Nothing as well.
        Dim element As Phase = (From source As Phase In Declarations.db.Phase Where source.Code_phase = codeElement).SingleOrDefault
        Return element
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
        End Try
        Return Nothing
    End Function
End Class
