' Provides IPresentationRepository with two fixed presentations, both shown on screen, and a
' lookup by code over them.
Namespace Evremex.Repository

    Public Class PresentationMockRepository
        Implements IPresentationRepository


        ''' <summary>
        ''' Codes start at 2. No entry has code 1, so GetPresentation(1) returns Nothing.
        ''' </summary>
        Public Function GetListePresentation() As List(Of Model.Presentation) Implements IPresentationRepository.GetListePresentation
            Dim listePresentations As New List(Of Model.Presentation)
            listePresentations.Add(New Model.Presentation With {.Code = 2, .Nom = "Semoulette", .Affiche = True})
            listePresentations.Add(New Model.Presentation With {.Code = 3, .Nom = "Farine", .Affiche = True})
            Return listePresentations
        End Function

        ''' <summary>
        ''' Rebuilds the list on each call and returns the first entry with the code, or Nothing
        ''' when no entry matches.
        ''' </summary>
        Public Function GetPresentation(codePresentation As Integer) As Model.Presentation Implements IPresentationRepository.GetPresentation
            Dim listePresentations As List(Of Model.Presentation) = GetListePresentation()
            For Each presentation As Model.Presentation In listePresentations
                If presentation.Code = codePresentation Then
                    Return presentation
                End If
            Next
            Return Nothing
        End Function

        Public Function GetPresentation(codeFormule As Integer, codeBase As Integer) As List(Of Model.Presentation) Implements IPresentationRepository.GetPresentation
            Throw New NotImplementedException
        End Function

    End Class
End Namespace
