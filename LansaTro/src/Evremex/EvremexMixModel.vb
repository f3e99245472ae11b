' Loads a formula list when constructed, either for a given workshop code or without one, using
' EvremexFormuleViewModel.GetListeElements. It also looks up the presentations that match a base
' and up to three mixes. The lookup turns the mixes into one formula code and asks a new
' MondialRepository for the presentations of that code and base.
Imports LansaTro.Evremex.Repository

Namespace Evremex
    Public Class EvremexMixModel

        Private _listeFormules As List(Of List(Of Integer))

        Public Sub New(ByVal codeAtelier As Integer)
            ' The empty list is replaced straight away by the result of InitListFormules.
            _listeFormules = New List(Of List(Of Integer))
            InitListFormules(codeAtelier)


        End Sub

        Public Sub New()
            _listeFormules = New List(Of List(Of Integer))
            InitListFormules()

        End Sub

        Private Sub InitListFormules(ByVal codeAtelier As Integer)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            _listeFormules = EvremexFormuleViewModel.GetListeElements(codeAtelier)

        End Sub

        Private Sub InitListFormules()
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            _listeFormules = EvremexFormuleViewModel.GetListeElements()
        End Sub


        ''' <summary>
        ''' The mix codes are nullable, so a line can have fewer than three mixes.
        ''' </summary>
        Public Function GetPresentations(ByVal base As Integer, ByVal mix1 As Integer?, ByVal mix2 As Integer?, ByVal mix3 As Integer?) As List(Of Model.Presentation)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            If IsNothing(base) Then
                'Pas de code base donc on ne cherche pas les formules
                Return New List(Of Model.Presentation)
            Else
                'On a un code base
                Dim repository As New Repository.MondialRepository
                ' All three mixes go into a single formula code, and only that code and the base
                ' reach the repository.
                Dim codeFormule = EvremexFormuleViewModel.RenvoieCodeFormule(mix1, mix2, mix3)
                Return repository.PresentationRepository.GetPresentation(codeFormule, base)

            End If

        End Function
    End Class

End Namespace
