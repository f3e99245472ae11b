' GetPresentation is overloaded: one integer yields a single Presentation, while a formule code
' and base code pair yields a list.
Imports LansaTro.Evremex.Model
Namespace Evremex.Repository
Public Interface IPresentationRepository
    Function GetListePresentation() As List(Of Model.Presentation)
    Function GetPresentation(ByVal codePresentation As Integer) As Model.Presentation
    Function GetPresentation(codeFormule As Integer, codeBase As Integer) As List(Of Model.Presentation)
End Interface
End Namespace
