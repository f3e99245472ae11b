' Computes economic indicators for a ration from a dtoIndicateursEconomiques. Calculer stores the
' DTO, creates a new IndicateursEconomiques and, only when apportsEnCours.MSTI is nonzero, fills
' it through the Calculer* functions. Those functions pass data through the two Friend fields
' instead of parameters, so each one reads results already written into
' _listeIndicateursEconomiques. The total cost must therefore be computed first, and the cost per
' litre before the margin per litre. Every step is Friend Overridable, so a derived class can
' replace a single formula.
Imports System.Reflection

Public Class IndicateurEconomiquesToutAteliers

#Region "Variables d'instance"
    ''' <summary>
    ''' Result object, replaced on each Calculer call and read back by the per-unit and margin
    ''' functions.
    ''' </summary>
    Friend _listeIndicateursEconomiques As IndicateursEconomiques
    ''' <summary>
    ''' Inputs of the last Calculer call; the private calculations depend on Calculer having set it
    ''' first.
    ''' </summary>
    Friend _dtoIndicateursEconomiques As dtoIndicateursEconomiques

#End Region

#Region "Propriétés"
    Public Property ListeIndicateursEconomiques() As IndicateursEconomiques
        Get
            Return _listeIndicateursEconomiques
        End Get
        Set(ByVal value As IndicateursEconomiques)
            _listeIndicateursEconomiques = value
        End Set
    End Property
#End Region

#Region "Méthodes publiques"

    Public Sub Calculer(dtoIndicateursEconomiques As dtoIndicateursEconomiques)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Me._dtoIndicateursEconomiques = dtoIndicateursEconomiques
        ' When MSTI is zero, the caller gets this new instance with only default values.
        Me._listeIndicateursEconomiques = New IndicateursEconomiques
        ' Keeps CalculerCoutKg from dividing by zero.
        If dtoIndicateursEconomiques.apportsEnCours.MSTI <> 0 Then
            ' Cout is assigned first because CoutKg, CoutLitre and SCAAnimal read it, and SCALitre
            ' then reads CoutLitre.
            Me._listeIndicateursEconomiques.Cout = CalculerCout()
            Me._listeIndicateursEconomiques.GMQPredit = CalculerGMQPredit()
            Me._listeIndicateursEconomiques.DureeEngraissement = CalculerDureeEngraissement()
            Me._listeIndicateursEconomiques.CoutKg = CalculerCoutKg()
            Me._listeIndicateursEconomiques.CoutLitre = CalculerCoutLitre()
            Me._listeIndicateursEconomiques.SCAAnimal = CalculerScaAnimal()
            Me._listeIndicateursEconomiques.SCALitre = CalculerScaLitre()
        End If
        
    End Sub

#End Region

#Region "Méthodes privées"

    Friend Overridable Function CalculerCout() As Single
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Dim coutEngraissement As Single = 0
        ' Records the codes seen so far and the first entry for each code, so that later
        ' duplicates can take that entry's prices.
        Dim codeProduitCalcul As New List(Of Integer)
        Dim listeProduitCalcul As New List(Of ProduitCalcul)
        For Each produitCalcul In Me._dtoIndicateursEconomiques.ListeProduitCumulee
            If codeProduitCalcul.Contains(produitCalcul.Code_produit) Then
                ' Only first occurrences are stored, so at most one entry matches.
                Dim produitCalculPrix = (From source In listeProduitCalcul Where source.Code_produit = produitCalcul.Code_produit Select source).SingleOrDefault
                If Not IsNothing(produitCalculPrix) Then
                    ' Changes the shared entry in place: a duplicate takes the first occurrence's
                    ' price and its dry-matter flag.
                    produitCalcul.ProduitCalculInfoX.Prix_kg = produitCalculPrix.ProduitCalculInfoX.Prix_kg
                    produitCalcul.ProduitCalculInfoX.Prix_ms = produitCalculPrix.ProduitCalculInfoX.Prix_ms

                End If

            Else
                codeProduitCalcul.Add(produitCalcul.Code_produit)
                listeProduitCalcul.Add(produitCalcul)
            End If

            ' Uses the custom price in ProduitCalculInfoX when it is set, otherwise the reference
            ' price in ProduitX.
            If Not IsNothing(produitCalcul.ProduitCalculInfoX.Prix_kg) Then
                ' When Prix_ms is true, the price applies per kg of dry matter and is multiplied
                ' by Quantite_MS.
                If produitCalcul.ProduitCalculInfoX.Prix_ms Then
                    coutEngraissement += (Val(produitCalcul.ProduitCalculInfoX.Prix_kg) * Val(produitCalcul.Quantite_MS))
                Else
                    Dim codeProduit As Integer = produitCalcul.Code_produit
                    Dim nutTMB = (From nutr In Me._dtoIndicateursEconomiques.ListeNutrimentsEnCours Where nutr.Code_produit = codeProduit And nutr.Code_nutriment = EnumNutriments.TMB Select nutr).FirstOrDefault
                    Dim valeurTMB As Single = 0
                    If Not IsNothing(nutTMB) Then
                        valeurTMB = nutTMB.Valeur
                    End If
                    ' Otherwise the price is scaled by the TMB percentage and applied to
                    ' Quantite_MB. For example, 0.2, TMB 35 and 10 give 0.2*35/100*10 = 0.7. A
                    ' missing TMB value makes this term zero.
                    coutEngraissement += Val((produitCalcul.ProduitCalculInfoX.Prix_kg * valeurTMB) / 100) * Val(produitCalcul.Quantite_MB)


                End If

            Else
                ' Applies the same two formulas to the reference price.
                If produitCalcul.ProduitX.Prix_ms Then
                    coutEngraissement += (Val(produitCalcul.ProduitX.Prix_kg) * Val(produitCalcul.Quantite_MS))
                Else
                    Dim codeProduit As Integer = produitCalcul.Code_produit
                    Dim nutTMB = (From nutr In Me._dtoIndicateursEconomiques.ListeNutrimentsEnCours Where nutr.Code_produit = codeProduit And nutr.Code_nutriment = EnumNutriments.TMB Select nutr).FirstOrDefault
                    Dim valeurTMB As Single = 0
                    If Not IsNothing(nutTMB) Then
                        valeurTMB = nutTMB.Valeur
                    End If
                    coutEngraissement += Val((produitCalcul.ProduitX.Prix_kg * valeurTMB) / 100) * Val(produitCalcul.Quantite_MB)

                End If

            End If
        Next

        Return coutEngraissement
    End Function
    Friend Overridable Function CalculerCoutKg() As Single
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' Cost per unit of MSTI, safe from division by zero only because Calculer checks MSTI.
        Return Me._listeIndicateursEconomiques.Cout / Me._dtoIndicateursEconomiques.apportsEnCours.MSTI
    End Function

    Friend Overridable Function CalculerCoutLitre() As Single
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' Returns 0 instead of dividing when LaitUFL is zero.
        If Not Me._dtoIndicateursEconomiques.LaitUFL = 0 Then
            Return Me._listeIndicateursEconomiques.Cout / Me._dtoIndicateursEconomiques.LaitUFL

        Else
            Return 0
        End If
    End Function

    Friend Overridable Function CalculerScaLitre() As Single
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' Returns 1000 times the gap between the price and the cost per litre. For example,
        ' PrixLitre 0.35 and CoutLitre 0.12 give 230.
        Return (1000 * (Val(Me._dtoIndicateursEconomiques.PrixLitre) - Me._listeIndicateursEconomiques.CoutLitre))
    End Function

    Friend Overridable Function CalculerScaAnimal() As Single
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' Revenue minus total cost. For example, LaitUFL 25, PrixLitre 0.35 and Cout 6 give 2.75.
        Return ((Me._dtoIndicateursEconomiques.LaitUFL * Val(Me._dtoIndicateursEconomiques.PrixLitre)) - Me._listeIndicateursEconomiques.Cout)
    End Function

    Friend Overridable Function CalculerDureeEngraissement() As Single
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' Returns zero at this level; a derived class can override it.
        Return 0
    End Function
    Friend Overridable Function CalculerGMQPredit() As Single
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' Returns zero at this level; a derived class can override it.
        Return 0
    End Function

#End Region


End Class
