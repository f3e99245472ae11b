' Supplies two fixed packaging entries through IConditionnementRepository, with lookup by code
' over that list.
Namespace Evremex.Repository

    Public Class ConditionnementMockRepository
        Implements IConditionnementRepository

        ''' <summary>
        ''' Rebuilds the list on each call and returns the first entry with the code, so results are
        ''' fresh objects and an unknown code gives Nothing.
        ''' </summary>
        Public Function GetConditionnementByCode(codeConditionnement As Integer) As Model.Conditionnement Implements IConditionnementRepository.GetConditionnementByCode
            Dim listeConditionnement As List(Of Model.Conditionnement) = GetListeConditionnement()
            For Each conditionnement As Model.Conditionnement In listeConditionnement
                If conditionnement.Code = codeConditionnement Then
                    Return conditionnement
                End If
            Next
            Return Nothing
        End Function

        Public Function GetListeConditionnement() As System.Collections.Generic.List(Of Model.Conditionnement) Implements IConditionnementRepository.GetListeConditionnement
            Dim listeConditionnement As New List(Of Model.Conditionnement)
            ' Code 1 is hidden (Affiche False) while code 2 is shown; both share the same Volume
            ' text.
            listeConditionnement.Add(New Model.Conditionnement With {.Code = 1, .Nom = "Sac", .NomImpression = "Sac", .Affiche = False, .Volume = "Par 2 tonnes"})
            ' The \n in NomImpression is two literal characters, because Visual Basic strings have
            ' no escape sequences. Any line break there depends on the code that prints it.
            listeConditionnement.Add(New Model.Conditionnement With {.Code = 2, .Nom = "BB 1t", .NomImpression = "BigBag de\n1 tonne", .Affiche = True, .Volume = "Par 2 tonnes"})

            Return listeConditionnement
        End Function
    End Class
End Namespace
