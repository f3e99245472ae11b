' Returns every Conditionnement record, or the one matching an integer code.
Imports LansaTro.Evremex.Model
Namespace Evremex.Repository
Public Interface IConditionnementRepository
    Function GetListeConditionnement() As List(Of Conditionnement)
    Function GetConditionnementByCode(ByVal codeConditionnement As Integer) As Conditionnement
End Interface
End Namespace
