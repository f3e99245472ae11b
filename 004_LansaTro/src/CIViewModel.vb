''' <summary>
''' The individual supplementation (CI) of a ration: the products supplemented line by line.
''' </summary>
Public Class CIViewModel

    Public Property ListeProduitsCI As New List(Of ProduitCalcul)

    Private _ration As Ration

    ''' <summary>Ties the view model to the ration whose levels it works out; the other arguments are passed along by the callers.</summary>
    Public Sub InitCIViewModel(chargementCalcul As Boolean, correction As CorrectionViewModel, codeProduction As Integer?, ration As Ration)
        _ration = ration
    End Sub

    ''' <summary>The level of a line: its robot level (days grid) where it has one, else its production level.</summary>
    Private Shared Function DonneesLigne(ligne As TableauComplementation, ByRef niveau As Single) As DonneesCalcul
        If Not IsNothing(ligne.NiveauRobotEnCours) Then
            niveau = ligne.NiveauRobotEnCours.Valeur
            Return ligne.NiveauRobotEnCours.Donnees
        End If
        niveau = ligne.NiveauEnCours.Valeur
        Return ligne.NiveauEnCours.Donnees
    End Function

    ''' <summary>
    ''' Works out the supplies and requirements of the line's level as Ration.RecalculApportsBesoins
    ''' does for the step: supplies, requirements (first at mid-lactation where RecalculBesoinsML),
    ''' then their corrections, at the level's value and as a line calculation.
    ''' </summary>
    Public Sub RecalculApportsBesoinsLigneCI(ligne As TableauComplementation)
        Dim niveau As Single
        Dim donnees = DonneesLigne(ligne, niveau)
        RecalculNiveau(donnees, niveau)
    End Sub

    Private Sub RecalculNiveau(donnees As DonneesCalcul, niveau As Single)
        donnees.ApresAjustement = False
        _ration.CalculeApports(donnees)
        If _ration.CorrectionViewModel.RecalculBesoinsML() Then _ration.CalculeBesoins(donnees, True, niveau, True)
        _ration.CalculeBesoins(donnees, False, niveau, True)
        _ration.CorrigerApports(donnees)
        _ration.CorrigerBesoins(donnees, niveau, True)
    End Sub

    ''' <summary>Clears the quantities of the line and of its level's products, then works the level out again.</summary>
    Public Sub EffacerLigneCI(ligne As TableauComplementation)
        ligne.Quantite1 = Nothing
        ligne.Quantite2 = Nothing
        ligne.Quantite3 = Nothing
        Dim niveau As Single
        For Each produit In DonneesLigne(ligne, niveau).ListeProduitCalcul
            produit.Quantite_MB = Nothing
        Next
        RecalculApportsBesoinsLigneCI(ligne)
    End Sub

    ''' <summary>
    ''' Works out again the robot levels (days grid) of the ration's current step, as
    ''' RecalculApportsBesoinsLigneCI does for one line; the CI steps get this instead of a full
    ''' recalculation.
    ''' </summary>
    Public Sub RafraichitListeNiveaxCIRobots()
        If IsNothing(_ration.EtapeEnCours.ListeNiveauCINbJours) Then Exit Sub
        For Each niveau In _ration.EtapeEnCours.ListeNiveauCINbJours.Where(Function(n) Not IsNothing(n.Donnees))
            RecalculNiveau(niveau.Donnees, niveau.Valeur)
        Next
    End Sub

End Class
