' Chooses the repository: a new RegionalRepository when
' GestionInterfaces.ApplicationJalveLio.Icownic is True, otherwise a new MondialRepository, on
' each call.
Imports LansaTro.Evremex.Repository

Namespace Evremex.Model

Public Class EvremexService

    Public Shared Function RenvoieRepository() As Repository.IEvremexRepository
        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            Return New RegionalRepository()
        Else
            Return New MondialRepository()
        End If
    End Function
End Class
End Namespace
