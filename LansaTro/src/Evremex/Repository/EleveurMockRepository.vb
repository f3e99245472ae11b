Imports System.Data.Linq
Imports System.Reflection
Imports LansaTro.Evremex.Model

Namespace Evremex.Repository

    ''' <summary>
    ''' Stands in for the breeder repository with fixed answers. Animal counts never change, and the
    ''' two list loaders raise NotImplementedException, so only GetNBAnimaux and SetNBAnimaux can be
    ''' called without an exception.
    ''' </summary>
    Public Class EleveurMockRepository
        Implements IEleveurRepository

        ''' <summary>
        ''' The count is only logged, not stored, so GetNBAnimaux never reflects it.
        ''' </summary>
        Public Sub SetNBAnimaux(eleveur As Global.LansaTro.Eleveur, atelier As Global.LansaTro.Atelier, nbAnimaux As Integer) Implements IEleveurRepository.SetNBAnimaux
            Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        End Sub

        ''' <summary>
        ''' Returns 10 for any eleveur and atelier.
        ''' </summary>
        Public Function GetNBAnimaux(eleveur As Global.LansaTro.Eleveur, atelier As Global.LansaTro.Atelier) As Integer Implements IEleveurRepository.GetNBAnimaux
            Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())

            ' The arguments are never read, so a Nothing eleveur or atelier also gets 10.
            Return 10
        End Function

        Public Function ChargerListeEleveursEvremex() As System.Collections.Generic.List(Of Global.LansaTro.Eleveur) Implements IEleveurRepository.ChargerListeEleveursEvremex
            ' A caller that loads the breeder list gets this exception, not an empty list.
            Throw New NotImplementedException
        End Function

        Public Function ChargerListeAteliers(eleveurChoisi As Integer) As System.Collections.Generic.List(Of Global.LansaTro.Atelier) Implements IEleveurRepository.ChargerListeAteliers
            Throw New NotImplementedException()
        End Function
    End Class


End Namespace
