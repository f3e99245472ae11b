''' <summary>
''' The indicators of a ration: those shown, those saved with the calculation and those of the
''' comparison screen.
''' </summary>
Public Class IndicateursViewModel
    Implements ICloneable

    Public Property ListeIndicateur As New List(Of IndicateurCalcul)
    Public Property ListeIndicateurASauvegarder As New List(Of IndicateurCalcul)
    Public Property ListeIndicateurComparaison As New List(Of IndicateurCalcul)

    Public Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function
End Class
