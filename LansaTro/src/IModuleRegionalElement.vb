''' <summary>
''' A regional module as granted to a region or to a technician, shown in a tree of modules with
''' their sub-modules (Children).
''' </summary>
Public Interface IModuleRegionalElement
    Property Code_module_regional() As Integer
    Property ModuleRegionalX() As ModuleRegional
    Property Date_application() As Nullable(Of Date)
    Property Statut() As Nullable(Of Byte)
    Property Etat() As Etat
    Property Children() As List(Of IModuleRegionalElement)
    Sub UpdateChildren()
    Sub Init(ByVal listeCodesUtilise As List(Of Integer))
    Function VerifierDisponibilite(ByVal listeModulesDispoByPresentations As List(Of Integer), ByVal editionPossible As Boolean) As Boolean
End Interface
