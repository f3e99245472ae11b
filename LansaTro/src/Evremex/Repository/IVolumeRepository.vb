' Lists Volume records or finds one by an integer passed as nom.
Imports LansaTro.Evremex.Model
Namespace Evremex.Repository
Public Interface IVolumeRepository
    Function GetListeVolumes() As List(Of Volume)
    Function GetVolumeByValeur(ByVal nom As Integer) As Volume
End Interface
End Namespace
