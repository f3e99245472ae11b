''' <summary>
''' Plain data holders describing a table's schema: its fields, its indexes and up to three query
''' strings each (arrays sized to index 2). Index and Champ start unsized, and the counts are kept
''' apart from the array lengths.
''' </summary>
Class DefTable

    Public NOM_TABLE As String
    Public NbChamps As Integer
    Public NbIndex As Integer
    Public NbRequetes As Integer
    Public Requete(2) As String
    Public Index() As DefIndex
    Public Champ() As DefChamp

End Class

Class DefChamp
    Public NomChamp As String
    Public TypeDonnee As String
    Public Defaut As String
    Public NbRequetes As Integer
    Public Requete(2) As String
    Public NotNull As Boolean
End Class

Class DefIndex

    Public NomIndex As String
    Public NbChamps As Integer
    Public Champ(2) As String
    Public Unique As Boolean

End Class
