' Reads, for the base technician and region, the farmers and workshops that have an Evremex usage
' row for the current application, and reads and writes a per-workshop animal count stored as
' parameter code 1 in ParametreAtelierElevage. Each method opens and disposes its own data
' context, so no state is kept between calls. The list queries go through Basesandeasy, and the
' count methods go through EvremexDataContext. Failures are handled differently: the list loaders
' return Nothing, GetNBAnimaux returns 0, and SetNBAnimaux rethrows.
Imports LansaTro.Evremex.DAO
Namespace Evremex.Repository
Partial Public Class EleveurNationalRepository
    Implements IEleveurRepository

    ''' <summary>
    ''' The farmers of the base technician and region that have a workshop with an Evremex usage
    ''' rate in the current application, sorted by name. Nothing on error.
    ''' </summary>
    Function ChargerListeEleveursEvremex() As List(Of Eleveur) Implements IEleveurRepository.ChargerListeEleveursEvremex
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        Try
            Using baseadabase As New Basesandeasy
                ' The three sources are cross-joined and then narrowed by the Where clause, which
                ' makes it an inner join. A farmer with two matching workshops yields two rows,
                ' and Distinct reduces them to one.
                Dim listeEleveurs = (From sourceEleveur In baseadabase.Eleveur
                    From source In baseadabase.AtelierEleveur
                    From sourceME In baseadabase.EvremexModeEmploi
                    Where (sourceEleveur.Code_eleveur = source.Code_eleveur _
                           And sourceEleveur.Code_user = source.Code_user _
                           And sourceEleveur.Code_region_user = source.Code_region_user _
                           And source.Code_atelier = sourceME.Code_atelier _
                           And sourceME.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application _
                           And source.Code_user = CODE_TECHNICIEN_BASE _
                           And source.Code_region_user = CODE_REGION_BASE)
                    Select sourceEleveur).Distinct
                ' The sort by Nom runs in memory, after the distinct rows are fetched.
                Return listeEleveurs.ToList.OrderBy(Function(x) x.Nom).ToList
            End Using
        Catch ex As Exception
            Logger.ErrorMessage(ex, Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    Function ChargerListeAteliers(eleveurChoisi As Integer) As List(Of Atelier) Implements IEleveurRepository.ChargerListeAteliers
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim listeAteliers As List(Of Atelier)

            Using baseadabase As New Basesandeasy
                ' Only the farmer code comes from the caller; the user and region are fixed to the
                ' base constants. Distinct removes a workshop that has several usage rows for the
                ' application.
                Dim listeAteliersEleveur = (From source In baseadabase.AtelierEleveur
                    From sourceME In baseadabase.EvremexModeEmploi
                    Where (source.Code_atelier = sourceME.Code_atelier _
                           And sourceME.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application _
                And source.Code_user = CODE_TECHNICIEN_BASE _
                And source.Code_region_user = CODE_REGION_BASE _
                And source.Code_eleveur = eleveurChoisi)
                    Select source.AtelierX).Distinct

                ' The sort by NomTraduction runs in memory, after the query has run.
                listeAteliers = listeAteliersEleveur.ToList.OrderBy(Function(x) x.NomTraduction).ToList
            End Using

            Return listeAteliers
        Catch ex As Exception
            Logger.ErrorMessage(ex, Reflection.MethodBase.GetCurrentMethod)
            ' Callers must handle Nothing here, unlike GetNBAnimaux, which returns 0 on failure.
            Return Nothing
        End Try
    End Function


    Public Sub SetNBAnimaux(eleveur As Eleveur, atelier As Atelier, nbAnimaux As Integer) Implements IEleveurRepository.SetNBAnimaux
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        Try

            Using baseadabase As New EvremexDataContext

                ' The row key is the workshop plus the farmer's own code, user and region, not the
                ' base constants. SingleOrDefault throws if more than one row matches, and that
                ' exception is rethrown below.
                Dim param = (From source In baseadabase.ParametreAtelierElevage
                Where source.Code_atelier = atelier.Code_atelier _
                  And source.Code_eleveur = eleveur.Code_eleveur _
                  And source.Code_user = eleveur.Code_user _
                  And source.Code_region_user = eleveur.Code_region_user _
                  And source.Code_parametre = 1
                Select source).SingleOrDefault

                If Not IsNothing(param) Then
                    param.Valeur = nbAnimaux
                    ' Updating an existing row sets status 2, while a newly inserted row gets
                    ' status 1.
                    param.Statut = 2
                    baseadabase.SubmitChanges()
                Else
                    Dim nouveauParam As New ParametreAtelierElevage With {.Code_atelier = atelier.Code_atelier,
                                                                          .Code_eleveur = eleveur.Code_eleveur,
                                                                          .Code_parametre = 1,
                                                                          .Code_user = eleveur.Code_user,
                                                                          .Code_region_user = eleveur.Code_region_user,
                                                                          .Valeur = nbAnimaux,
                                                                          .Statut = 1}
                    baseadabase.ParametreAtelierElevage.InsertOnSubmit(nouveauParam)
                    baseadabase.SubmitChanges()
                End If
            End Using

        Catch ex As Exception
            ' The error is logged and passed on to the caller.
            Logger.ErrorMessage(ex, Reflection.MethodBase.GetCurrentMethod)
            ' A bare Throw keeps the original stack trace.
            Throw
        End Try
    End Sub

    Public Function GetNBAnimaux(eleveur As Eleveur, atelier As Atelier) As Integer Implements IEleveurRepository.GetNBAnimaux
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        Try
            ' Zero is returned when no parameter row exists for this workshop and farmer.
            Dim nbAnimaux As Integer = 0
            Using baseadabase As New EvremexDataContext
                Dim param = (From source In baseadabase.ParametreAtelierElevage
                Where source.Code_atelier = atelier.Code_atelier _
                  And source.Code_eleveur = eleveur.Code_eleveur _
                  And source.Code_user = eleveur.Code_user _
                  And source.Code_region_user = eleveur.Code_region_user _
                  And source.Code_parametre = 1
                Select source).SingleOrDefault

                If Not IsNothing(param) Then
                    ' Val reads the leading numeric part of the value, so text with no leading
                    ' number becomes 0. CInt then rounds any fraction, so "12.6" becomes 13.
                    nbAnimaux = CInt(Val(param.Valeur))
                End If
            End Using
            Return nbAnimaux
        Catch ex As Exception
            Logger.ErrorMessage(ex, Reflection.MethodBase.GetCurrentMethod)
            ' A failure also yields 0, so callers cannot tell a failure from a missing or zero
            ' count.
            Return 0
        End Try
    End Function

End Class
End Namespace
