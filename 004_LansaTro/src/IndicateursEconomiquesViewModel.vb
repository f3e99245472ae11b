''' <summary>
''' The economic indicator lines of a ration: those shown and those saved with the calculation.
''' </summary>
Public Class IndicateursEconomiquesViewModel
    Implements ICloneable

    Public Property ListeIndicateurEconomique As New List(Of CalculLigneIndicateurEconomique)
    Public Property ListeIndicateurEconomiqueASauvegarder As New List(Of CalculLigneIndicateurEconomique)

    Public Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function
End Class
