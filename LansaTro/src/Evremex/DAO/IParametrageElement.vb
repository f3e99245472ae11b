Namespace Evremex.DAO
    ''' <summary>A regional Evremex element shown in a parametrage list under its display name.</summary>
    Public Interface IParametrageElement
        ReadOnly Property NomAffichage() As String
    End Interface
End Namespace

Namespace Evremex.DAO.Interfaces
    ''' <summary>
    ''' A regional Evremex element edited on a parametrage page: checked, given its code, copied
    ''' from another element, and telling when it changes.
    ''' </summary>
    Public Interface IParametrageElement
        Inherits DAO.IParametrageElement
        Property IsModification() As Boolean
        Event ElementChanged()
        Function Valide() As Boolean
        Sub SetCodeMix()
        Sub CopyFrom(ByRef origin As EvremexMixRegional)
    End Interface
End Namespace
