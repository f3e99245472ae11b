''' <summary>
''' The protein values of a supply or a need. Each protein system tells which of them it
''' calculates with and which it shows (the display may use the fixed value, e.g. MAEffFixe),
''' and whether it has one value or two.
''' </summary>
Public MustInherit Class SystemeProteiqueCalcul
    Implements ICloneable

    Public Property MAT As Single
    Public Property PDIN As Single
    Public Property PDIE As Single
    Public Property MAEff As Single
    Public Property MAEff67 As Single
    Public Property MAEffFixe As Single
    Public Property PMS As Single
    Public Property PMS67 As Single
    Public Property PMSFixe As Single

    Public MustOverride ReadOnly Property SystemeProteiqueUnique() As Boolean
    Public MustOverride Function GetSystemeProteiqueCalcul() As List(Of Single)
    Public MustOverride Function GetSystemeProteiqueAffichage() As List(Of Single)

    Public Function Clone() As Object Implements ICloneable.Clone
        Return MemberwiseClone()
    End Function
End Class
