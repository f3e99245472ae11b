Imports LansaTro.Evremex.Model

Namespace Evremex.Repository
Public Interface IBaseRepository

    Function GetListeBases() As List(Of Base)

    Function GetListeBasesUtilise() As List(Of Base)

    Function GetBaseByCode(ByVal codeBase As Integer) As Base

    ''' <summary>
    ''' This takes the integer base code, as GetBaseByCode does, not a Base object.
    ''' </summary>
    Function IsBaseSupprimable(ByVal codeBase As Integer) As Boolean

End Interface
End Namespace
