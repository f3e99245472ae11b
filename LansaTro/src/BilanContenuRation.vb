''' <summary>Totals of the ration's content: fresh (MB) and dry (MS) matter quantities.</summary>
Public Class BilanContenuRation
    Implements ICloneable

    Public Property QuantiteMB As Single
    Public Property QuantiteMS As Single

    Public Function Clone() As Object Implements ICloneable.Clone
        Return MemberwiseClone()
    End Function
End Class
