''' <summary>
''' Implementers supply two read-only string properties and a Boolean VersionTest check.
''' </summary>
Public Interface IVersion
    ReadOnly Property GetNomSchema() As String
    ReadOnly Property GetNomScriptCreation() As String
    Function VersionTest() As Boolean
End Interface
