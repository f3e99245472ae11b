' Reads and maintains the AtelierEleveur rows that link a breeder to units and races, through the
' shared LINQ to SQL context db. Most readers filter on the breeder, on the base technician and
' region codes, and on a join with AtelierApplicationJALVELIO for the current application code.
' Some readers also keep only the units returned by AtelierRepository.RenvoieListeAteliersDispo.
' Readers log entry and, on error, log it and return Nothing, an empty list or False. Writers
' queue inserts or deletes, call SubmitChanges, and on failure call
' GestionBase.DiscardInsertsAndDeletes.
Imports System.Data.Linq.SqlClient
Imports System.Reflection

Public Class AtelierEleveurRepository

    ''' <summary>
    ''' Returns the link rows for one breeder and user/region pair whose unit is not flagged for a
    ''' manual economic balance, is enabled for the application and is available. Returns Nothing on
    ''' any error.
    ''' </summary>
    Public Shared ReadOnly Property GetListeElementsByCodeEleveur(ByVal codeEleveur As Integer, Optional ByVal codeUser As Integer = -1, Optional ByVal codeRegionUser As Integer = -1) As List(Of AtelierEleveur)
        Get
            Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
            Try
                ' A negative codeUser replaces both codes, so any codeRegionUser passed with it is
                ' ignored. For example (5) and (5, -1, 7) both query CODE_TECHNICIEN_BASE and
                ' CODE_REGION_BASE, while (5, 3, 7) keeps 3 and 7.
                If codeUser < 0 Then
                    codeUser = CODE_TECHNICIEN_BASE
                    codeRegionUser = CODE_REGION_BASE
                End If
                ' Contains on this list inside the query is sent to SQL as an IN test, so an empty
                ' list yields no rows.
                Dim listeAteliers As List(Of Integer) = AtelierRepository.RenvoieListeAteliersDispo()
                ' The join with AtelierApplicationJALVELIO keeps units enabled for the current
                ' application; Distinct removes the repeats it can produce.
                Dim req = (From source In db.AtelierEleveur, app In db.AtelierApplicationJALVELIO
                           Where source.Code_eleveur = codeEleveur And source.Code_user = codeUser And source.Code_region_user = codeRegionUser And _
                                 source.AtelierX.Bilan_economique_manuel = False And app.Code_atelier = source.Code_atelier _
                                And app.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And listeAteliers.Contains(source.Code_atelier) _
                          Select source Distinct).ToList

                ' Sorting runs in memory on the materialised list, by the unit's translated name.
                Return req.OrderBy(Function(x) x.AtelierX.NomTraduction).ToList
            Catch ex As Exception
                Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Narrows the result of GetListeElementsByCodeEleveur to units that have at least one TypeITK
    ''' row, keeping the same order.
    ''' </summary>
    Public Shared ReadOnly Property GetListeElementsITKByCodeEleveur(ByVal codeEleveur As Integer, Optional ByVal codeUser As Integer = -1, Optional ByVal codeRegionUser As Integer = -1) As List(Of AtelierEleveur)
        Get
            Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
            Try
                If codeUser < 0 Then
                    codeUser = CODE_TECHNICIEN_BASE
                    codeRegionUser = CODE_REGION_BASE
                End If
                Dim result As List(Of AtelierEleveur) = GetListeElementsByCodeEleveur(codeEleveur, codeUser, codeRegionUser)
                Dim listeAteliersITK = db.TypeITK.Select(Function(source) source.Code_atelier).Distinct.ToList()
                Dim listeRetour As New List(Of AtelierEleveur)

                ' If the call above returned Nothing after an error, enumerating it throws, and
                ' the catch below returns Nothing as well.
                For Each atE In result
                    If listeAteliersITK.Contains(atE.Code_atelier) Then listeRetour.Add(atE)
                Next

                Return listeRetour
            Catch ex As Exception
                Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the distinct units themselves, not the link rows, limited to base technician links
    ''' of Evremex units.
    ''' </summary>
    Public Shared Function GetListeElementsEvremexByCodeEleveur(ByVal codeEleveur As Integer)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Try
            Dim listeAteliers As List(Of Integer) = AtelierRepository.RenvoieListeAteliersDispo()
            ' The user and region are always the base codes, and only Evremex units are kept.
            ' Projecting to AtelierX before Distinct means a unit linked with several races is
            ' returned once.
            Dim req = (From source In db.AtelierEleveur, app In db.AtelierApplicationJALVELIO
                       Where source.Code_eleveur = codeEleveur And source.Code_user = CODE_TECHNICIEN_BASE And source.Code_region_user = CODE_REGION_BASE _
                            And source.AtelierX.Bilan_economique_manuel = False And source.AtelierX.Evremex And app.Code_atelier = source.Code_atelier _
                            And app.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And listeAteliers.Contains(source.Code_atelier) _
                      Select Atelier = source.AtelierX Distinct).ToList

            Return req.OrderBy(Function(x) x.NomTraduction).ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike the listing methods, this check ignores the available-units list and the manual
    ''' economic balance flag. It only requires a base technician link that is enabled for the
    ''' application. Errors give False.
    ''' </summary>
    Public Shared Function IsAtelierPresent(ByVal codeEleveur As Integer, ByVal codeAtelier As Integer) As Boolean
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Try
            Dim nb As Integer = (From listeAt In db.AtelierEleveur, app In db.AtelierApplicationJALVELIO
                                 Where listeAt.Code_eleveur = codeEleveur And listeAt.Code_user = CODE_TECHNICIEN_BASE And listeAt.Code_region_user = CODE_REGION_BASE _
                                          And listeAt.Code_atelier = codeAtelier And app.Code_atelier = listeAt.Code_atelier And app.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application).Count
            ' One or more matching links count as present; zero returns False.
            If nb > 0 Then Return True

        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the races linked to one unit, or to up to three units when codeAtelier1 is positive.
    ''' Rows with race code 0 are excluded. With codeAtelier2 left at -1, the third test matches
    ''' only a unit whose code is -1.
    ''' </summary>
    Public Shared Function GetListeRacesByAtelier(ByVal codeEleveur As Integer, ByVal codeAtelier As Integer, Optional ByVal codeAtelier1 As Integer = -1, Optional ByVal codeAtelier2 As Integer = -1) As List(Of Race)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Try
            Dim req As List(Of Race)
            If codeAtelier1 <= 0 Then
                ' This branch applies no Distinct, so any repeated rows from the query are kept in
                ' the result.
                req = (From source In db.AtelierEleveur, app In db.AtelierApplicationJALVELIO
                       Where source.Code_eleveur = codeEleveur And source.Code_user = CODE_TECHNICIEN_BASE And source.Code_region_user = CODE_REGION_BASE _
                                And source.Code_atelier = codeAtelier And source.Code_race <> 0 And app.Code_atelier = source.Code_atelier _
                                And app.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
                       Select source.RaceX).ToList
            Else
                req = (From source In db.AtelierEleveur, app In db.AtelierApplicationJALVELIO
                       Where source.Code_eleveur = codeEleveur And source.Code_user = CODE_TECHNICIEN_BASE And source.Code_region_user = CODE_REGION_BASE _
                        And (source.Code_atelier = codeAtelier Or source.Code_atelier = codeAtelier1 Or source.Code_atelier = codeAtelier2) _
                        And source.Code_race <> 0 And app.Code_atelier = source.Code_atelier And app.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
                       Select source.RaceX Distinct).ToList
            End If

            ' Ordering by the RaceGenerique flag puts False before True, and ties are then sorted
            ' by translated name. The sort runs in memory.
            Return req.OrderBy(Function(x) x.RaceGenerique).ThenBy(Function(x) x.NomTraduction).ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the distinct breeder codes linked to any of the given units, whatever the user,
    ''' region or application. An empty input list gives no codes, and errors give an empty list.
    ''' </summary>
    Public Shared Function GetListeEleveursEvremex(ByVal listeCodesAteliers As List(Of Integer)) As List(Of Integer)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Try
            Dim resultat As List(Of Integer) = (From source In db.AtelierEleveur _
                                                  Where listeCodesAteliers.Contains(source.Code_atelier) _
                                                  Select source.Code_eleveur).Distinct.ToList()

            Return resultat
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
            Return New List(Of Integer)
        End Try
    End Function

    ''' <summary>
    ''' Synchronises the table with listeRaces for one breeder, user and region, matching rows on
    ''' the (unit, race) pair. Stored pairs missing from the list are deleted, and listed pairs
    ''' missing from the table are inserted.
    ''' </summary>
    Public Shared Sub SauvegarderAtelierEleveur(ByVal listeRaces As List(Of AtelierEleveur), ByVal codeEleveur As Integer, ByVal codeUser As Integer, ByVal codeRegionUser As Integer)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Try
            Dim req = From atEl In db.AtelierEleveur Where atEl.Code_eleveur = codeEleveur And atEl.Code_user = codeUser And atEl.Code_region_user = codeRegionUser _
                        Select atEl

            For Each el In req
                ' SingleOrDefault throws if listeRaces holds the same pair twice. The catch then
                ' discards the queued changes and rethrows.
                Dim lst As AtelierEleveur = listeRaces.Where(Function(x) x.Code_atelier = el.Code_atelier And x.Code_race = el.Code_race).Select(Function(el1) el1).SingleOrDefault
                If IsNothing(lst) Then db.AtelierEleveur.DeleteOnSubmit(el)
            Next
            ' The deletions are submitted first, so the queries that req runs again in the next
            ' loop see the table after deletion.
            db.SubmitChanges()

            For Each race As AtelierEleveur In listeRaces
                ' req is still a deferred query, so this runs a new database query for each entry.
                ' It throws if the table already holds the pair twice.
                Dim el As AtelierEleveur = req.Where(Function(x) x.Code_atelier = race.Code_atelier And x.Code_race = race.Code_race).Select(Function(el1) el1).SingleOrDefault

                If IsNothing(el) Then
                    ' The caller's object is inserted as it stands, so its breeder, user and
                    ' region codes come from the caller and not from this method's parameters.
                    race.Statut = 1
                    db.AtelierEleveur.InsertOnSubmit(race)
                End If
            Next
            db.SubmitChanges()

        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
            ' Only this writer rethrows. The other writers log the error and return normally.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns every base technician link for one breeder and unit that is enabled for the
    ''' application, without the available-units filter. Errors give an empty list.
    ''' </summary>
    Public Shared Function GetListeRacesEleveur(ByVal codeEleveur As Integer, ByVal codeAtelier As Integer) As List(Of AtelierEleveur)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Try
            Dim req = (From atelElev In db.AtelierEleveur, app In db.AtelierApplicationJALVELIO
                       Where atelElev.Code_eleveur = codeEleveur And atelElev.Code_user = CODE_TECHNICIEN_BASE And atelElev.Code_region_user = CODE_REGION_BASE _
                        And atelElev.Code_atelier = codeAtelier And app.Code_atelier = atelElev.Code_atelier _
                        And app.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
                       Select atelElev).ToList
            Return req
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
            Return New List(Of AtelierEleveur)
        End Try
    End Function

    Public Shared Sub SupprimerAtelierEleveur(ByVal eleveur As Eleveur)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Try
            ' Deletes all links under the breeder's own user and region codes, not the base codes.
            ' Errors are logged and swallowed.
            db.AtelierEleveur.DeleteAllOnSubmit(From el In db.AtelierEleveur Where el.Code_eleveur = eleveur.Code_eleveur And el.Code_user = eleveur.Code_user And el.Code_region_user = eleveur.Code_region_user)
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

    ''' <summary>
    ''' Inserts one base technician row with Statut 1 for each RaceAtelier, without checking for
    ''' existing rows. A single SubmitChanges sends them together. Errors are logged and swallowed.
    ''' </summary>
    Public Shared Sub SauvegarderAtelierEleveur(ByVal listeRacesAtelier As List(Of RaceAtelier), ByVal codeEleveur As Integer)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Try
            For Each atelRace As RaceAtelier In listeRacesAtelier
                Dim atelierRace As New AtelierEleveur With {.Code_atelier = atelRace.Code_atelier, .Code_eleveur = codeEleveur, .Code_race = atelRace.Code_race, .Code_user = CODE_TECHNICIEN_BASE, .Code_region_user = CODE_REGION_BASE, .Statut = 1}
                db.AtelierEleveur.InsertOnSubmit(atelierRace)
            Next
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

    Public Shared Function IsRaceUtilise(ByVal codeRace As Integer) As Boolean
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' Counts links to the race across all breeders, users and applications. There is no Try,
        ' so database errors reach the caller.
        Dim nb As Integer = (From listeatel In db.AtelierEleveur Where listeatel.Code_race = codeRace).Count
        If nb > 0 Then Return True
        Return False
    End Function

    Public Shared Function IsAtelierUtilise(ByVal codeAtelier As Integer) As Boolean
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' Same as IsRaceUtilise but for a unit code, again with no error handling.
        Dim nb As Integer = (From listeatel In db.AtelierEleveur Where listeatel.Code_atelier = codeAtelier).Count
        If nb > 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Deletes every link whose unit is not in the available list. For example, with available
    ''' units {1, 2}, rows for unit 3 are removed for all breeders.
    ''' </summary>
    Public Shared Sub VerifierCoherenceAtelier()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Try
            Dim listeAteliers As List(Of Integer) = AtelierRepository.RenvoieListeAteliersDispo()
            ' The Count guard keeps an empty available list from deleting every row. A Nothing
            ' list throws here and is caught below.
            If listeAteliers.Count > 0 Then
                Dim req = (From source In db.AtelierEleveur Where Not listeAteliers.Contains(source.Code_atelier)).ToList
                For Each el In req
                    db.AtelierEleveur.DeleteOnSubmit(el)
                Next
                db.SubmitChanges()
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

End Class
