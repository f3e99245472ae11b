' Shared repository queries over the `db` context, returning ITK records, races and ITK types for
' a breeder. Every query keeps only rows whose Code_user and Code_region_user equal
' CODE_TECHNICIEN_BASE and CODE_REGION_BASE. Each method logs its own name on entry. When a query
' throws, it logs the exception and returns Nothing instead of a list, so callers must check for
' Nothing as well as for an empty list.
Namespace BaseRepository
    Public Class ITKRepository

        ''' <summary>
        ''' Dispatcher that picks the race-filtered or race-agnostic query. codeRace only matters
        ''' when codeTypeITK is 6; for any other type it is ignored. For example, (12, 3, 7) returns
        ''' all type-3 ITKs of breeder 12, whatever their race.
        ''' </summary>
        Public Shared Function GetListeITKEleveur(ByVal codeEleveur As Integer, ByVal codeTypeITK As Integer, ByVal codeRace As Integer) As List(Of ITK)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            If codeTypeITK = 6 Then
                Return GetListeITKEleveurAvecRace(codeEleveur, codeTypeITK, codeRace)
            Else
                Return GetListeITKEleveurSansRace(codeEleveur, codeTypeITK)
            End If
        End Function
        ''' <summary>
        ''' Same filter as the race-agnostic query plus Code_race = codeRace, newest Date_creation
        ''' first. A race with no matching rows yields an empty list, not Nothing.
        ''' </summary>
        Private Shared Function GetListeITKEleveurAvecRace(ByVal codeEleveur As Integer, ByVal codeTypeITK As Integer, ByVal codeRace As Integer) As List(Of ITK)

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                Return (From itin In db.ITK Where itin.Code_type_itk = codeTypeITK And itin.Code_eleveur = codeEleveur _
                        And itin.Code_user = CODE_TECHNICIEN_BASE _
                        And itin.Code_region_user = CODE_REGION_BASE _
                        And itin.Code_race = codeRace Select itin Order By itin.Date_creation Descending).ToList
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Returns the breeder's ITKs of the given type across all races, newest Date_creation
        ''' first.
        ''' </summary>
        Private Shared Function GetListeITKEleveurSansRace(ByVal codeEleveur As Integer, ByVal codeTypeITK As Integer) As List(Of ITK)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                Return (From itin In db.ITK Where itin.Code_type_itk = codeTypeITK And itin.Code_eleveur = codeEleveur _
                        And itin.Code_user = CODE_TECHNICIEN_BASE _
                        And itin.Code_region_user = CODE_REGION_BASE Select itin Order By itin.Date_creation Descending).ToList
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Cross-joins ITK with CalculITK on Code_itk, keeping link rows for this calcul. Both
        ''' sides must belong to the base technician and region. Distinct collapses an ITK linked
        ''' more than once, and the result is sorted by Nom.
        ''' </summary>
        Public Shared Function GetListeITKByCalculUtilise(calcul As Calcul) As List(Of ITK)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                Return (From it In db.ITK From itc In db.CalculITK
                        Where it.Code_itk = itc.Code_ITK _
                        And it.Code_user = CODE_TECHNICIEN_BASE _
                        And it.Code_region_user = CODE_REGION_BASE _
                        And itc.Code_user = CODE_TECHNICIEN_BASE _
                        And itc.Code_region_user = CODE_REGION_BASE _
                        And calcul.Code_calcul = itc.Code_calcul _
                        Select it).Distinct.OrderBy(Function(i) i.Nom).ToList
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' The list built below is only returned when code_atelier is not 2, holding just the race
        ''' looked up with code 0. For atelier 2, the query result is returned instead and does not
        ''' include that entry.
        ''' </summary>
        Friend Shared Function GetListeRacesITKEleveur(ByVal code_eleveur As Integer, ByVal code_atelier As Integer) As List(Of Race)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                Dim listeRace As List(Of Race) = New List(Of Race)
                Dim emptyRace As Race = RaceViewModel.GetElementByCode(0)
                listeRace.Add(emptyRace)
                If code_atelier = 2 Then

                    ' Races are kept only if the breeder has an AtelierEleveur row for atelier 2
                    ' under the base technician and region. Otherwise the query is empty. Distinct
                    ' removes repeats produced by several matching AtelierEleveur rows.
                    Return (From source In db.RaceAtelier From sourceEl In db.AtelierEleveur
                            Where source.Code_atelier = code_atelier And source.Code_atelier = sourceEl.Code_atelier _
                            And sourceEl.Code_eleveur = code_eleveur _
                            And sourceEl.Code_user = CODE_TECHNICIEN_BASE _
                            And sourceEl.Code_region_user = CODE_REGION_BASE _
                            And sourceEl.Code_atelier = 2
                            Select source.RaceX Order By RaceX.Code_race).Distinct.ToList
                End If
                Return listeRace
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return Nothing
            End Try

        End Function
        ''' <summary>
        ''' Returns the ITK types of the given atelier, but only if the breeder has that atelier
        ''' under the base technician and region; otherwise the list is empty. Distinct drops
        ''' duplicates produced when several AtelierEleveur rows match.
        ''' </summary>
        Friend Shared Function GetListeTypesITKEleveur(ByVal code_eleveur As Integer, ByVal code_atelier As Integer) As List(Of TypeITK)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                Return (From source In db.TypeITK
                        From sourceEl In db.AtelierEleveur
                        Where source.Code_atelier = code_atelier _
                        And source.Code_atelier = sourceEl.Code_atelier _
                        And sourceEl.Code_eleveur = code_eleveur _
                        And sourceEl.Code_user = CODE_TECHNICIEN_BASE _
                        And sourceEl.Code_region_user = CODE_REGION_BASE Select source Order By source.Code_type_itk).Distinct.ToList
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return Nothing
            End Try
        End Function

    End Class
End Namespace
