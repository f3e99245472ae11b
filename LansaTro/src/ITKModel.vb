' Holds the breeder and workshop a screen works on, plus the ITK type and race last picked, and
' loads road-book lists from BaseRepository.ITKRepository using their codes. The constructor must
' supply the breeder and workshop, because all three loaders read their codes. Each loader logs
' its entry. On any exception it logs the error and returns Nothing, so callers must treat Nothing
' as a failure, separate from an empty list.
Imports LansaTro.SPK

Public Class ITKModel
    Public Property AtelierEnCours As Atelier

    Public Property EleveurEnCours As Eleveur

    Public Property ListeRoadBooks As List(Of ITK)

    Public Property RaceSelectionne As Race

    Public Property TypeITKSelectionne As TypeITK

    Public Sub New(eleveur As Eleveur, atelier As Atelier)
        Me.EleveurEnCours = eleveur
        Me.AtelierEnCours = atelier

    End Sub

    ''' <summary>
    ''' The selection is stored before querying, so the properties show the last call even when it
    ''' yields nothing. The result is an empty list unless both type and race are given. For
    ''' example, a type with no race gives zero road books without calling the repository.
    ''' </summary>
    Public Function ChargerListeRoadBooks(TypeITKSelectionne As TypeITK, RaceSelectionne As Race) As List(Of ITK)

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            Me.TypeITKSelectionne = TypeITKSelectionne
            Me.RaceSelectionne = RaceSelectionne
            'si le type et la race ne sont pas tout deux renseigné alors la liste est vide
            Me.ListeRoadBooks = New List(Of ITK)

            If Not IsNothing(TypeITKSelectionne) AndAlso Not IsNothing(RaceSelectionne) Then
                ' The query is keyed by breeder code, ITK type code and race code; the workshop is
                ' not used here.
                Me.ListeRoadBooks = BaseRepository.ITKRepository.GetListeITKEleveur(EleveurEnCours.Code_eleveur, TypeITKSelectionne.Code_type_itk, RaceSelectionne.Code_race)
            End If

            Return ListeRoadBooks
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    Friend Function ChargerListeTypesRoadBooks() As List(Of TypeITK)

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        'Renseigner l'ensemble des type Itk propre à l'éleveur et à l'atelier
        Try

            ' Types are filtered by both the breeder code and the workshop code. A missing breeder
            ' or workshop throws here and ends in the Nothing return.
            Dim itks = BaseRepository.ITKRepository.GetListeTypesITKEleveur(EleveurEnCours.Code_eleveur, AtelierEnCours.Code_atelier)


            Return itks
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    Friend Function ChargerListeRaces() As List(Of Race)

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            ' Races use the same breeder-plus-workshop filter as the type list.
            Dim races = BaseRepository.ITKRepository.GetListeRacesITKEleveur(EleveurEnCours.Code_eleveur, AtelierEnCours.Code_atelier)
            Return races
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Return Nothing
        End Try
    End Function
End Class
