' Lists Formule records, either all of them or those for a Base and Atelier. It reads Mix records
' globally, by code, or for a base and formule pair. It stores EvremexLigne rows as products or as
' modes of use, and answers whether a Mix or presentation code may be deleted.
Imports LansaTro.Evremex.Model

Namespace Evremex.Repository
''' <summary>
''' This interface name starts with a lowercase i, and IEvremexRepository refers to it with that
''' exact casing.
''' </summary>
Public Interface iFormuleRepository
    Function ChargerListeFormules() As List(Of Formule)
    Function GetListeFormules(ByVal base As Evremex.Model.Base, ByVal atelier As Atelier) As List(Of Formule)
    Function GetListMixes() As List(Of Mix)
    ''' <summary>
    ''' codeMix is a nullable Integer, so a caller may pass Nothing.
    ''' </summary>
    Function GetMixByCode(codeMix As Integer?) As Mix
    Function IsMixSupprimable(codMix As Integer) As Boolean
    Function EnregistreListeProduits(listeLignesFichier As List(Of EvremexLigne),
                                     listeFormulesAAjouter As List(Of Formule)) As Boolean
    Function EnregistrerModesEmploie(listeLignesFichier As List(Of EvremexLigne)) As Boolean
    Function ChargerListeModesEmploi() As List(Of ModeEmploi)
    ''' <summary>
    ''' GetFormule and GetListMixesFormule take the base code before the formule code, the reverse
    ''' of IPresentationRepository.GetPresentation. Swapped Integers still compile.
    ''' </summary>
    Function GetFormule(codeBase As Integer, codeFormule As Integer) As Formule
    Function GetListMixesFormule(codeBase As Integer, codeFormule As Integer) As List(Of Mix)
    Function RenvoieListeImage() As List(Of String)
    ''' <summary>
    ''' The codes go atelier, then base, then formule, and all three are Integer, so a misordered
    ''' call compiles without warning.
    ''' </summary>
    Function GetModeEmploi(ByVal code_atelier As Integer, ByVal code_evremex_base As Integer, codeFormule As Integer) As ModeEmploi
    Function IsPresentationSupprimable(ByVal code_evremex_presentation_regional As Integer) As Boolean
End Interface
End Namespace
