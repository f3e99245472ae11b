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

    ''' <summary>
    ''' The products supplemented: those of the step's calculation list (on step 8, the primiparous
    ''' one, those chosen on step 7), each once, in their order. The reference step is not read.
    ''' </summary>
    Public Sub ValiderListeProduits(etapeEnCours As EtapeCalcul, etapeReference As EtapeCalcul, etape7 As EtapeCalcul)
        Dim source = If(etapeEnCours.Numero = 8 AndAlso Not IsNothing(etape7), etape7, etapeEnCours)
        ListeProduitsCI = source.Donnees.ListeProduitCalcul.GroupBy(Function(p) p.Code_produit).Select(Function(g) g.First).ToList
    End Sub

    ''' <summary>
    ''' Builds the step's levels, production levels (NIVEAU_CI, not Robot) and robot day ranges
    ''' (the Robot rows, level i + 1 ending on the row's value), unless the step holds them already;
    ''' gives each level the CI products at their level quantities, then the two tables' lines.
    ''' </summary>
    Public Sub PreparerCalculCIRobots()
        Dim etape = _ration.EtapeEnCours
        Dim niveaux = NiveauCIRepository.GetListeElementsByEtape(etape.Code_etape_calcul, _ration.Code_production.GetValueOrDefault)
        If IsNothing(etape.ListeNiveauCI) OrElse etape.ListeNiveauCI.Count = 0 Then etape.ListeNiveauCI = niveaux.Where(Function(n) Not n.Robot).ToList
        If IsNothing(etape.ListeNiveauCINbJours) OrElse etape.ListeNiveauCINbJours.Count = 0 Then
            etape.ListeNiveauCINbJours = New List(Of NiveauCIRobotCalcul)
            Dim debut As Integer = 0
            For Each n In niveaux.Where(Function(x) x.Robot)
                etape.ListeNiveauCINbJours.Add(New NiveauCIRobotCalcul With {.Code_calcul = _ration.Code_calcul, .Code_etape_calcul = etape.Code_etape_calcul, .Code_niveau_CI = etape.ListeNiveauCINbJours.Count + 1, .Debut = debut, .Fin = CInt(n.Valeur), .Valeur = n.Valeur})
                debut = CInt(n.Valeur)
            Next
        End If
        For Each n In etape.ListeNiveauCI
            n.Donnees = DonneesNiveau(n.Donnees, etape, n.Code_niveau_CI, False)
        Next
        For Each n In etape.ListeNiveauCINbJours
            n.Donnees = DonneesNiveau(n.Donnees, etape, n.Code_niveau_CI, True)
        Next
        Dim niveauMax = _ration.Niveau_maximum_complementation.GetValueOrDefault(60)
        etape.TableauCI = etape.ListeNiveauCI.Select(Function(n) New TableauComplementation With {.NiveauEnCours = n, .Visible = If(n.Valeur <= niveauMax, Visibility.Visible, Visibility.Collapsed)}).ToList
        etape.TableauCINbJours = etape.ListeNiveauCINbJours.Select(Function(n) New TableauComplementation With {.NiveauRobotEnCours = n}).ToList
        For Each ligne In etape.TableauCI.Concat(etape.TableauCINbJours)
            RecalculApportsBesoinsLigneCI(ligne)
            RemplitQuantitesLigne(ligne)
            CalculerQuantiteCumule(ligne)
        Next
    End Sub

    ''' <summary>A copy of each CI product, with the quantities the level holds, else those saved for it (Niveau, Robot), else none.</summary>
    Private Function DonneesNiveau(donnees As DonneesCalcul, etape As EtapeCalcul, code As Integer, robot As Boolean) As DonneesCalcul
        If IsNothing(donnees) Then donnees = New DonneesCalcul
        Dim anciens = donnees.ListeProduitCalcul
        Dim produits As New List(Of ProduitCalcul)
        For Each produitCI In ListeProduitsCI
            Dim codeProduit = produitCI.Code_produit
            Dim source = If(anciens.FirstOrDefault(Function(p) p.Code_produit = codeProduit), etape.Donnees.ListeProduitCalcul.FirstOrDefault(Function(p) p.Code_produit = codeProduit AndAlso p.Niveau = code AndAlso p.Robot = robot))
            Dim produit As New ProduitCalcul
            produit.CopyFrom(produitCI)
            produit.Quantite_MB = If(IsNothing(source), Nothing, source.Quantite_MB)
            produit.Quantite_MS = If(IsNothing(source), 0, source.Quantite_MS)
            produit.ValeurCalculee = Not IsNothing(source) AndAlso source.ValeurCalculee
            produit.Niveau = code
            produit.Robot = robot
            produits.Add(produit)
        Next
        donnees.ListeProduitCalcul = produits
        Return donnees
    End Function

    ''' <summary>Shows the level's product quantities (fresh matter) in the line's three columns.</summary>
    Private Sub RemplitQuantitesLigne(ligne As TableauComplementation)
        Dim niveau As Single
        Dim produits = DonneesLigne(ligne, niveau).ListeProduitCalcul
        ligne.Quantite1 = If(produits.Count > 0, produits(0).Quantite_MB, Nothing)
        ligne.Quantite2 = If(produits.Count > 1, produits(1).Quantite_MB, Nothing)
        ligne.Quantite3 = If(produits.Count > 2, produits(2).Quantite_MB, Nothing)
    End Sub

    ''' <summary>
    ''' Sizes the line's products left blank or sized before (at most two): one closes the energy
    ''' gap, two the energy and protein gaps, from their dry-matter contents; up to four passes, as
    ''' Ration.CalculeComplementationEtape4 does, since intake and requirements move with them.
    ''' </summary>
    Public Sub CalculerLigneCI(ligne As TableauComplementation)
        Dim niveau As Single
        Dim donnees = DonneesLigne(ligne, niveau)
        Dim aCalculer = donnees.ListeProduitCalcul.Where(Function(p) p.ValeurCalculee OrElse Not p.Quantite_MB.HasValue).Take(2).ToList
        Dim corrections = _ration.CorrectionViewModel.CorrectionsCalcul
        Dim codeUF = corrections.RenvoieCodeUFL()
        Dim codeProt = corrections.RenvoieCodeMAT().First
        For Each produit In aCalculer
            produit.ValeurCalculee = True
        Next
        RecalculNiveau(donnees, niveau)
        For passe = 1 To 4
            If aCalculer.Count = 0 Then Exit For
            Dim ecartUF = donnees.Besoins.UFL - donnees.Apports.UFL
            Dim ecartProt = Proteine(donnees.Besoins.SystemeProteique, codeProt) - Proteine(donnees.Apports.SystemeProteique, codeProt)
            If Math.Abs(ecartUF) <= 0.1 AndAlso (aCalculer.Count = 1 OrElse Math.Abs(ecartProt) <= 0.1) Then Exit For
            Dim u1 = Teneur(aCalculer(0), codeUF), p1 = Teneur(aCalculer(0), codeProt)
            Dim d1 As Single = If(u1 <> 0, ecartUF / u1, 0), d2 As Single = 0
            If aCalculer.Count = 2 Then
                Dim u2 = Teneur(aCalculer(1), codeUF), p2 = Teneur(aCalculer(1), codeProt)
                Dim det = u1 * p2 - u2 * p1
                If det <> 0 Then
                    d1 = (ecartUF * p2 - u2 * ecartProt) / det
                    d2 = (u1 * ecartProt - p1 * ecartUF) / det
                End If
                aCalculer(1).Quantite_MS = Math.Max(aCalculer(1).Quantite_MS + d2, 0)
            End If
            aCalculer(0).Quantite_MS = Math.Max(aCalculer(0).Quantite_MS + d1, 0)
            For Each produit In aCalculer
                produit.Quantite_MB = Nothing
            Next
            RecalculNiveau(donnees, niveau)
        Next
        RemplitQuantitesLigne(ligne)
    End Sub

    ''' <summary>Content per kg of dry matter of a product (ListeNutrimentsEnCours, ValeurMS).</summary>
    Private Function Teneur(produit As ProduitCalcul, codeNutriment As Integer) As Single
        Dim nutriment = _ration.ListeNutrimentsEnCours.FirstOrDefault(Function(n) n.Code_produit = produit.Code_produit AndAlso n.Code_nutriment = codeNutriment)
        Return If(IsNothing(nutriment), 0, nutriment.ValeurMS)
    End Function

    ''' <summary>The protein value of the system whose nutrient code RenvoieCodeMAT gives first.</summary>
    Private Shared Function Proteine(systeme As SystemeProteiqueCalcul, code As Integer) As Single
        Select Case code
            Case CodesNutriments.PDIN : Return systeme.PDIN
            Case CodesNutriments.PDIE : Return systeme.PDIE
            Case CodesNutriments.PMS : Return systeme.PMS
            Case CodesNutriments.MaEff : Return systeme.MAEff
            Case Else : Return systeme.MAT
        End Select
    End Function

    ''' <summary>
    ''' The cumulated quantity (fresh matter) of each of the three CI products at the line's level:
    ''' all its entries in the level's cumulated list, the ration's and the supplement's.
    ''' </summary>
    Public Sub CalculerQuantiteCumule(ligne As TableauComplementation)
        Dim niveau As Single
        Dim cumulee = DonneesLigne(ligne, niveau).ListeProduitCumulee
        Dim quantitesCumulees(2) As Single?
        For i = 0 To Math.Min(ListeProduitsCI.Count, 3) - 1
            Dim code = ListeProduitsCI(i).Code_produit
            Dim entrees = cumulee.Where(Function(p) p.Code_produit = code AndAlso p.Quantite_MB.HasValue).ToList
            If entrees.Count > 0 Then quantitesCumulees(i) = entrees.Sum(Function(p) p.Quantite_MB.Value)
        Next
        ligne.Quantite1Cumulee = quantitesCumulees(0)
        ligne.Quantite2Cumulee = quantitesCumulees(1)
        ligne.Quantite3Cumulee = quantitesCumulees(2)
    End Sub

End Class
