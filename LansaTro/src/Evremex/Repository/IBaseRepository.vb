' Returns every Base record, the used subset, or one by integer code, and answers whether a code
' may be deleted.
Imports LansaTro.Evremex.Model

Namespace Evremex.Repository
Public Interface IBaseRepository

    Function GetListeBases() As List(Of Model.Base)

    Function GetListeBasesUtilise() As List(Of Model.Base)

    Function GetBaseByCode(ByVal codeBase As Integer) As Model.Base

    Function IsBaseSupprimable(ByVal codeBase As Integer) As Boolean

End Interface
End Namespace
