' Serves a fixed in-memory set of three bases through IBaseRepository, with lookup by code over
' that set.
Namespace Evremex.Repository

    Public Class BaseMockRepository
        Implements IBaseRepository

        ''' <summary>
        ''' Linear search over a list freshly built by GetListeBases. An unknown code returns
        ''' Nothing. Each call creates new objects, so changes to a returned base are not kept
        ''' between calls.
        ''' </summary>
        Public Function GetBaseByCode(ByVal codeBase As Integer) As Model.Base Implements IBaseRepository.GetBaseByCode
            Dim listeBase As List(Of Model.Base) = GetListeBases()
            For Each base As Model.Base In listeBase
                If base.Code = codeBase Then
                    Return base
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Codes run from 1 to 3, and codes 2 and 3 share OrdreAffichage 2.
        ''' </summary>
        Public Function GetListeBases() As System.Collections.Generic.List(Of Model.Base) Implements IBaseRepository.GetListeBases
            Dim listeBases As New List(Of Model.Base)

            listeBases.Add(New Model.Base With {.Code = 1, .Nom = "A", .OrdreAffichage = 1})
            listeBases.Add(New Model.Base With {.Code = 2, .Nom = "B", .OrdreAffichage = 2})
            listeBases.Add(New Model.Base With {.Code = 3, .Nom = "C", .OrdreAffichage = 2})

            Return listeBases
        End Function

        ''' <summary>
        ''' Every code, known or not, is reported as deletable.
        ''' </summary>
        Public Function IsBaseSupprimable(codeBase As Integer) As Boolean Implements IBaseRepository.IsBaseSupprimable
            Return True
        End Function

        Public Function GetListeBasesUtilise() As System.Collections.Generic.List(Of Model.Base) Implements IBaseRepository.GetListeBasesUtilise
            Throw New NotImplementedException
        End Function
    End Class
End Namespace
