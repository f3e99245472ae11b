''' <summary>
''' Implementers add, modify, detect changes, delete a translation by integer code and delete from a
''' given list, reporting each as Boolean, and expose a read-only element list.
''' </summary>
Public Interface IViewModel
    Function AjouterElement() As Boolean
    Function ModifierElement() As Boolean
    Function ModificationApportee() As Boolean
    Function SupprimerTraduction(ByVal codeElement As Integer) As Boolean
    ReadOnly Property GetListeElements() As IList
    Function SupprimerElement(listeElements As IList, Optional ByVal test As Boolean = False) As Boolean

End Interface
