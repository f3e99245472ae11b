''' <summary>
''' One package of data sent to the update site: checked (ValiderEnvoie, ControleAccessibilite),
''' prepared, sent, then verified.
''' </summary>
Public Interface IEnvoieMAJDonnees
    Function ValiderEnvoie() As Boolean
    Function ControleAccessibilite() As Boolean
    Sub PreparerFichier()
    Function EnvoieMAJ() As Boolean
    Sub VerifierMAJ()
End Interface
