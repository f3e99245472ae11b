''' <summary>
''' Holds a table name and an array of field names; each property setter stores the new value only
''' when IsEquals returns false.
''' </summary>
Public Class StructureTable
    Private _NomTable As String
    Private _NomChamp As String()

    Public Property NomTable As String
        Get
            Return _NomTable
        End Get
        Set(value As String)
            If Not IsEquals(_NomTable, value) Then _NomTable = value
        End Set
    End Property

    Public Property NomChamp As String()
        Get
            Return _NomChamp
        End Get
        Set(value As String())
            ' The array reference is stored as passed, so later changes to the caller's array show
            ' here.
            If Not IsEquals(_NomChamp, value) Then _NomChamp = value
        End Set
    End Property

End Class
