''' <summary>
''' Fat (MG) gauge of the ration detail: the Camembert drawing, computed as in the ration detail.
''' </summary>
Public Class MG
    Inherits Camembert

    Public Overloads Function Rafraichit(ByVal donnees As DonneesCalcul, ByVal codeIndicateur As Integer, ByVal ration As Ration) As Boolean
        Return Rafraichit(donnees, codeIndicateur, ration, True)
    End Function
End Class
