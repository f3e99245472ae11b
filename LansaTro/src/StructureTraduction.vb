''' <summary>
''' One line of the legend translation grid: the French text, the text in the source language and
''' its translation.
''' </summary>
Public Class StructureTraduction
    Implements ICloneable

    Public Property Numero As Integer
    Public Property TexteFr As String
    Public Property TexteSource As String
    Public Property Traduction As String

    Public Function Clone() As Object Implements ICloneable.Clone
        Return MemberwiseClone()
    End Function
End Class

''' <summary>
''' One line of the parameter translation grid: a value of a table's field (Nom_table, Nom_champ,
''' Code, Marque), its French name, its name in the source language and its translation.
''' </summary>
Public Class StructureTraductionParametres
    Implements ICloneable

    Public Property Numero As Integer
    Public Property Code As String
    Public Property NomFr As String
    Public Property NomSource As String
    Public Property Nom_champ As String
    Public Property Nom_table As String
    Public Property Marque As String
    Public Property Traduction As String

    Public Function Clone() As Object Implements ICloneable.Clone
        Return MemberwiseClone()
    End Function
End Class
