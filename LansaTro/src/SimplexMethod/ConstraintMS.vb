' Holds one constraint as public fields set by the constructor: a variables array, a name, an id,
' a required min and a max that may be Nothing. The array reference is stored, not copied.
Namespace SimplexMethod
Public Class ConstraintMS
    Public variables As Double()
    Public min As Double
    Public max As Double?
    Public nom As String
    Public id As Integer
    Public Sub New(ByVal nom As String, ByVal variables As Double(), ByVal min As Double, ByVal max As Double?, ByVal id As Integer)
        Me.variables = variables
        Me.min = min
        Me.max = max
        Me.nom = nom
        Me.id = id
    End Sub
End Class
End Namespace
