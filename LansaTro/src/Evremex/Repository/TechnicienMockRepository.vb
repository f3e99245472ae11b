Imports LansaTro.Model
Imports LansaTro.Evremex
Namespace Evremex.Repository
    ''' <summary>
    ''' Declares no members here, yet MockRepository returns an instance of it as RecetteRepository.
    ''' </summary>
    Public Class TechnicienMockRepository

    End Class
End Namespace
