''' <summary>A connection to one of the application's databases, driven by SQL text.</summary>
Public Interface IConnector
    Sub LanceRequete(ByVal requete As String)
    Function IsLigneExists(ByVal requete As String) As Boolean
    Function GetAllLignes(ByVal requete As String) As IList
    Sub CloseConnection()
End Interface
