Imports LansaTro.Evremex.Model

Namespace Evremex.Repository
Public Interface IRecetteRepository
    Sub SauvegarderPrixCalculer(ByVal mineralEnCours As MineralEvremex)
    Function GetSnapshotEvremexes(codeEleveur As Integer, codeAtelier As Integer) As List(Of RecetteSnapshot)
    Function ModifierElement(ByVal mineralEvremex As MineralEvremex) As Boolean
    Function AjouterElement(ByVal mineralEvremex As MineralEvremex) As Boolean
    ''' <summary>
    ''' Both codes are nullable here, while SupprimerRecetteParID requires both as plain Integer.
    ''' </summary>
    Function IsEvremexModifiable(ByVal CodeParametres? As Integer, ByVal CodeRation? As Integer) As Boolean
    ''' <summary>
    ''' This returns the DAO parameters type, while GetElementByFormule returns the model
    ''' MineralEvremex. The two types are not interchangeable.
    ''' </summary>
    Function GetElementById(ByVal codeMineral As Integer) As DAO.EvremexRecetteParametres
    Function GetElementByFormule(ByVal code_evremex_base? As Integer, ByVal code_evremex_formule? As Integer) As MineralEvremex
    ''' <summary>
    ''' The atelier code comes before the eleveur code here, the reverse of GetSnapshotEvremexes.
    ''' Both are Integer, so swapped arguments compile.
    ''' </summary>
    Function GetRecetteExistant(ByVal code_atelier As Integer, ByVal code_eleveur As Integer,
                                ByVal evremexRecetteX As LansaTro.Evremex.Model.MineralEvremex) As List(Of DAO.EvremexRecetteParametres)
    Function GetListMixesById(codeRecette As Integer) As List(Of Mix)
    Function IsConditionnementSupprimable(codeConditionnement As Integer) As Boolean
    Function IsTonnageSupprimable(code_evremex_tonnage_regional As Integer) As Boolean
    Function SupprimerRecetteParID(codeParametres As Integer, codeRation As Integer) As Boolean
End Interface
End Namespace
