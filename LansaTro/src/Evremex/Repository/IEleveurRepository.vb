' Loads Eleveur records and the Atelier list for one eleveur code, and reads or writes an animal
' count for each eleveur and atelier pair.
Imports LansaTro.Evremex.Model
Namespace Evremex.Repository
Public Interface IEleveurRepository
    Function ChargerListeEleveursEvremex() As List(Of Eleveur)
    Function ChargerListeAteliers(ByVal eleveurChoisi As Integer) As List(Of Atelier)
    Sub SetNBAnimaux(eleveur As Eleveur, atelier As Atelier, nbAnimaux As Integer)
    Function GetNBAnimaux(eleveur As Eleveur, atelier As Atelier) As Integer
End Interface
End Namespace
