' Every member here also appears with the same signature in IRecetteRepository. The two interfaces
' are still unrelated types, so an object passes where the other is expected only if it implements
' both. Snapshots are fetched by eleveur and atelier codes, and single elements by integer id or
' by base and formule codes.
Imports LansaTro.Evremex.Model

Namespace Evremex.Repository
Public Interface ITechnicienRepository
    Function GetSnapshotEvremexes(codeEleveur As Integer, codeAtelier As Integer) As List(Of RecetteSnapshot)
    Function ModifierElement(ByVal mineralEvremex As MineralEvremex) As Boolean
    Function AjouterElement(ByVal mineralEvremex As MineralEvremex) As Boolean
    ''' <summary>
    ''' Both codes are nullable Integers, as in GetElementByFormule, so a caller may pass Nothing
    ''' for either one.
    ''' </summary>
    Function IsEvremexModifiable(ByVal CodeParametres? As Integer, ByVal CodeRation? As Integer) As Boolean
    Function GetElementById(ByVal codeMineral As Integer) As DAO.EvremexRecetteParametres
    Function GetElementByFormule(ByVal code_evremex_base? As Integer, ByVal code_evremex_formule? As Integer) As MineralEvremex
    ''' <summary>
    ''' The atelier code comes before the eleveur code here, the reverse of GetSnapshotEvremexes.
    ''' Swapped Integers compile without warning.
    ''' </summary>
    Function GetRecetteExistant(ByVal code_atelier As Integer, ByVal code_eleveur As Integer,
                                ByVal evremexRecetteX As LansaTro.Evremex.Model.MineralEvremex) As List(Of DAO.EvremexRecetteParametres)
End Interface
End Namespace
