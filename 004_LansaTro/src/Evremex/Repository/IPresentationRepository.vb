Imports LansaTro.Evremex.Model
Namespace Evremex.Repository
Public Interface IPresentationRepository
    Function GetListePresentation() As List(Of Presentation)
    Function GetPresentation(ByVal codePresentation As Integer) As Presentation
    ''' <summary>
    ''' This overload takes formule and base codes and returns a list, not a single Presentation.
    ''' </summary>
    Function GetPresentation(codeFormule As Integer, codeBase As Integer) As List(Of Presentation)
End Interface
End Namespace
