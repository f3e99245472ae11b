''' <summary>
''' Acidosis-risk gauge of the ration detail screen: the Camembert of one indicator, drawn as a
''' detail (the round dial without its name underneath).
''' </summary>
Public Class RisqueAcidogene
    Inherits Camembert

    Public Overloads Function Rafraichit(ByVal donnees As DonneesCalcul, ByVal codeIndicateur As Integer, ByVal ration As Ration) As Boolean
        Return Rafraichit(donnees, codeIndicateur, ration, True)
    End Function
End Class
