''' <summary>
''' Queries the db.AtelierEleveur rows of one breeder code, always restricted to rows whose user and
''' region codes equal CODE_TECHNICIEN_BASE and CODE_REGION_BASE. The members either return the
''' linked Atelier or Race entities sorted by NomTraduction, or check whether a row exists. Each
''' member logs its own type and method name through GestionApplication.EcritLog on entry. On any
''' exception, each member shows the message box, logs the error with its method name and calls
''' EnvoieLog(True, False). It then returns Nothing, or False for the existence check, so callers
''' must handle a Nothing list.
''' </summary>
Public Class AtelierEleveurViewModel

    ''' <summary>
    ''' Read-only property with a parameter, used like a function; ateliers flagged
    ''' Bilan_economique_manuel are left out, and the result is an untyped IList.
    ''' </summary>
    Public Shared ReadOnly Property GetListeElementsByCodeEleveur(ByVal codeEleveur As Integer) As IList
        Get
            GestionApplication.EcritLog(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & ":" & System.Reflection.MethodBase.GetCurrentMethod().Name)
            Try
                ' Distinct is applied inside the query, before the first ToList, so repeated
                ' atelier links collapse to one; the NomTraduction sort then runs on the
                ' materialized list.
                Return (From atElev In Declarations.db.AtelierEleveur
                        Where (atElev.Code_eleveur = codeEleveur) And (atElev.Code_user = CODE_TECHNICIEN_BASE) And (atElev.Code_region_user = CODE_REGION_BASE) And (Not atElev.AtelierX.Bilan_economique_manuel)
                        Select atElev.AtelierX).Distinct.ToList.OrderBy(Function(x) x.NomTraduction).ToList
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
                GestionApplication.EcritLog(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & ":" & System.Reflection.MethodBase.GetCurrentMethod().Name & ": " & ex.Message)
                GestionApplication.EnvoieLog(True, False)
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Unlike the other members, this one never follows the AtelierX or RaceX links; it only counts
    ''' rows that match both the breeder and the atelier code.
    ''' </summary>
    Public Shared Function IsAtelierPresent(ByVal codeEleveur As Integer, ByVal codeAtelier As Integer) As Boolean
        GestionApplication.EcritLog(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & ":" & System.Reflection.MethodBase.GetCurrentMethod().Name)
        Try
            ' True when at least one matching row exists. Zero rows or an error
            ' give False.
            If (From listeAt In db.AtelierEleveur
                Where (listeAt.Code_eleveur = codeEleveur) And (listeAt.Code_user = CODE_TECHNICIEN_BASE) And (listeAt.Code_region_user = CODE_REGION_BASE) And (listeAt.Code_atelier = codeAtelier)
                ).Count >= 1 Then Return True
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & ":" & System.Reflection.MethodBase.GetCurrentMethod().Name & ": " & ex.Message)
            GestionApplication.EnvoieLog(True, False)
        End Try
        Return False
    End Function

    Public Shared Function GetListeRacesByAtelier(ByVal codeEleveur As Integer, ByVal codeAtelier As Integer, Optional ByVal codeAtelier1 As Integer = -1, Optional ByVal codeAtelier2 As Integer = -1) As List(Of Race)
        GestionApplication.EcritLog(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & ":" & System.Reflection.MethodBase.GetCurrentMethod().Name)
        Try
            Dim listeRaces As List(Of Race)
            ' The single-atelier branch is taken when codeAtelier1 is zero or negative, so the
            ' default of -1 ignores codeAtelier2 entirely.
            If codeAtelier1 <= 0 Then
                ' There is no Distinct here, so a race linked by several rows appears once per
                ' row; rows with Code_race 0 are skipped in both branches.
                listeRaces = (From rac In db.AtelierEleveur
                        Where (rac.Code_eleveur = codeEleveur) And (rac.Code_user = CODE_TECHNICIEN_BASE) And (rac.Code_region_user = CODE_REGION_BASE) And (rac.Code_atelier = codeAtelier) And (rac.Code_race <> 0)
                        Select rac.RaceX).ToList
            Else
                ' Example: codeAtelier 3, codeAtelier1 5, codeAtelier2 left at -1 gives the races
                ' of rows with atelier 3, 5 or -1, deduplicated.
                listeRaces = (From rac In db.AtelierEleveur
                        Where (rac.Code_eleveur = codeEleveur) And (rac.Code_user = CODE_TECHNICIEN_BASE) And (rac.Code_region_user = CODE_REGION_BASE) And ((rac.Code_atelier = codeAtelier) Or (rac.Code_atelier = codeAtelier1) Or (rac.Code_atelier = codeAtelier2)) And (rac.Code_race <> 0)
                        Select rac.RaceX).Distinct.ToList
            End If
            Return listeRaces.OrderBy(Function(x) x.NomTraduction).ToList
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & ":" & System.Reflection.MethodBase.GetCurrentMethod().Name & ": " & ex.Message)
            GestionApplication.EnvoieLog(True, False)
            Return Nothing
        End Try
    End Function

    Public Shared Function GetListeAteliersTypeEpuistte(ByVal codeEleveur As Integer) As List(Of Atelier)
        GestionApplication.EcritLog(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & ":" & System.Reflection.MethodBase.GetCurrentMethod().Name)
        Try
            ' The cross join with TypeEpuisette on equal Code_atelier keeps only ateliers having
            ' at least one TypeEpuisette row; Distinct removes the repeats when several rows
            ' match.
            Return (From atElev In db.AtelierEleveur, typeEp In db.TypeEpuisette
                    Where ((atElev.Code_atelier = typeEp.Code_atelier) And (atElev.Code_eleveur = codeEleveur) And (atElev.Code_user = CODE_TECHNICIEN_BASE) And (atElev.Code_region_user = CODE_REGION_BASE))
                    Select atElev.AtelierX).Distinct().ToList().OrderBy(Function(x) x.NomTraduction).ToList()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            GestionApplication.EcritLog(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & ":" & System.Reflection.MethodBase.GetCurrentMethod().Name & ": " & ex.Message)
            GestionApplication.EnvoieLog(True, False)
            Return Nothing
        End Try
    End Function

End Class
