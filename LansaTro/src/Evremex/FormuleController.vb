' Answers whether a base, mix, conditionnement, tonnage or presentation can be deleted, passing
' each question to the matching sub-repository of the IEvremexRepository given to the constructor.
' It also supplies the shared folder where mix illustrations are stored.
Imports LansaTro.Evremex.Repository

Namespace Evremex
Namespace Model
Public Class FormuleController
    ''' <summary>
    ''' Fixed at construction; each check goes to BaseRepository, FormuleRepository or
    ''' RecetteRepository of this one object.
    ''' </summary>
    ReadOnly _repository As Repository.IEvremexRepository

    Public Sub New(repository As Repository.IEvremexRepository)
        _repository = repository
    End Sub

    Public Shared Function GetDossierIllustrations() As String
        ' Shared, so it can be called without a repository; the path ends with a slash and callers
        ' append a file name directly.
        Return REP_APPLI & "/Images/Mineraux via options/"
    End Function

    Public Function IsBaseSupprimable(ByVal codeBase As Integer) As Boolean
        Return _repository.BaseRepository.IsBaseSupprimable(codeBase)
    End Function

    Public Function IsMixSupprimable(ByVal codeMix As Integer) As Boolean
        Return _repository.FormuleRepository.IsMixSupprimable(codeMix)
    End Function

    Public Function IsConditionnementSupprimable(ByVal codeConditionnement As Integer) As Boolean
        Return _repository.RecetteRepository.IsConditionnementSupprimable(codeConditionnement)
    End Function

    Friend Function IsTonnageSupprimable(ByVal code_evremex_tonnage_regional As Integer) As Boolean
        Return _repository.RecetteRepository.IsTonnageSupprimable(code_evremex_tonnage_regional)
    End Function

    Friend Function IsPresentationSupprimable(code_evremex_presentation_regional As Integer) As Boolean
        Return _repository.FormuleRepository.IsPresentationSupprimable(code_evremex_presentation_regional)
    End Function
End Class
End Namespace
End Namespace
