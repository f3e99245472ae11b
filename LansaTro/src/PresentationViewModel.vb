''' <summary>
''' Exposes presentations by passing both the full list and the lookup by code straight to
''' PresentationRepository.
''' </summary>
Public Class PresentationViewModel
    Public Shared ReadOnly Property GetListeElements() As IList
        Get
            Return PresentationRepository.GetListeElements
        End Get
    End Property

    Friend Shared Function GetElementByCode(item As Integer) As [Presentation]
        Return PresentationRepository.GetElementByCode(item)
    End Function
End Class
