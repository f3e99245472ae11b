''' <summary>
''' A JBBR variant with fixed coefficients. MSTI drops the race term from the shared e1 to e4
''' formula, UFL uses a single maintenance formula and a single growth formula for every race, MAT
''' is 150 times MSTI, and P and Ca use 4.8.
''' </summary>
Public Class CalculeBesoinsGP

    Inherits CalculeBesoinsJBBR

    Public Overrides Sub CalculeMSTI()

        CalculE()
        donneesEnCours.Besoins.MSTI = (e1 + e2) * criteresEnCours.PV / 100 * e3 + e4

    End Sub
    Public Overrides Sub CalculeMAT()

        donneesEnCours.Besoins.SystemeProteique.MAT = RenvoieCoeffBE() * donneesEnCours.Besoins.MSTI

    End Sub
    Public Overrides Function CalculeBE() As Single
        Return CSng(0.00026 * criteresEnCours.PV ^ 1.5 + 0.02168 * criteresEnCours.PV ^ 0.75 - 0.0067 * criteresEnCours.PV + 1.7)
    End Function
    Public Overrides Function CalculeBC() As Single
        Return CSng(criteresEnCours.GMQ / 100 * (0.00067 * criteresEnCours.PV + 0.07036))
    End Function
    Public Overrides Function RenvoieCoeffBE() As Integer
        Return 150
    End Function
    Public Overrides Function RenvoieCoeffPCa() As Single
        Return 4.8
    End Function

End Class
