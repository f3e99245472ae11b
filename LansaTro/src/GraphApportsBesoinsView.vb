''' <summary>
''' Supply against requirement of the ration, one LigneApportsBesoinsView per nutrient: the bars
''' the GraphApportsBesoins controls draw and the print of the ration balance.
''' </summary>
Public Class GraphApportsBesoinsView

    ''' <summary>
    ''' Each of the eight lines is created with the view, so Lignes can be read before Rafraichit.
    ''' Rafraichit then fills these same instances through Init or Cacher instead of replacing them.
    ''' </summary>
    Public Property graphMSTI As New LigneApportsBesoinsView
    Public Property graphUFL As New LigneApportsBesoinsView
    Public Property graphPDIN As New LigneApportsBesoinsView
    Public Property graphPDIE As New LigneApportsBesoinsView
    Public Property graphP As New LigneApportsBesoinsView
    Public Property graphCa As New LigneApportsBesoinsView
    Public Property graphLysdi As New LigneApportsBesoinsView
    Public Property graphMetdi As New LigneApportsBesoinsView

    ''' <summary>
    ''' The lines in the order they are drawn.
    ''' </summary>
    Public ReadOnly Property Lignes As LigneApportsBesoinsView()
        Get
            ' A new array is built on each read from the current property values, in drawing
            ' order. A line hidden by Cacher stays in the array, so the array always holds eight
            ' entries.
            Return {graphMSTI, graphUFL, graphPDIN, graphPDIE, graphP, graphCa, graphLysdi, graphMetdi}
        End Get
    End Property

    ''' <summary>
    ''' Fills each line from the supplies and requirements of the data. PDIE is hidden under a
    ''' single protein system, LysDi and MetDi when they have no requirement.
    ''' </summary>
    Public Sub Rafraichit(ByVal donnees As DonneesCalcul, ByVal corrections As CorrectionsCalcul, ByVal codeProduction As Integer, ByVal ration As Ration)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim app = donnees.Apports
        Dim bes = donnees.Besoins
        ' The nutrient list goes only to the lines given an empty label and a nutrient code (UFL,
        ' PDIN, PDIE, P, Ca). MSTI, LysDi and MetDi get a translated label, code 0 and Nothing
        ' instead.
        Dim nutriments As List(Of NutrimentCalcul) = donnees.ListeNutrimentsCompleteEtapeEnCours

        graphMSTI.Init(TraitementChaines.Traduire("MSTI", False, False, ""), 0, app.MSTI, bes.MSTI, 1, Couleur(donnees, GraphType.MSTI, codeProduction, corrections, ration), Nothing)
        graphUFL.Init("", corrections.RenvoieCodeUFL, app.UFL, bes.UFL, 1, Couleur(donnees, GraphType.UFL, codeProduction, corrections, ration), nutriments)
        ' Index 0 selects the first protein system for the code (RenvoieCodeMAT), the supply
        ' (GetSystemeProteiqueCalcul) and the requirement (GetSystemeProteiqueAffichage) alike.
        ' The PDIE line uses index 1 in the same three places.
        graphPDIN.Init("", corrections.RenvoieCodeMAT(0), app.SystemeProteique.GetSystemeProteiqueCalcul(0), bes.SystemeProteique.GetSystemeProteiqueAffichage(0), 0, Couleur(donnees, GraphType.PDIN, codeProduction, corrections, ration), nutriments)
        ' Under a single protein system, index 1 of the protein system is never read.
        If corrections.SystemeProteiqueUnique Then
            graphPDIE.Cacher()
        Else
            graphPDIE.Init("", corrections.RenvoieCodeMAT(1), app.SystemeProteique.GetSystemeProteiqueCalcul(1), bes.SystemeProteique.GetSystemeProteiqueAffichage(1), 0, Couleur(donnees, GraphType.PDIE, codeProduction, corrections, ration), nutriments)
        End If
        graphP.Init("", CodesNutriments.P, app.P, bes.P, 0, Couleur(donnees, GraphType.P, codeProduction, corrections, ration), nutriments)
        graphCa.Init("", CodesNutriments.Ca, app.Ca, bes.Ca, 0, Couleur(donnees, GraphType.Ca, codeProduction, corrections, ration), nutriments)
        ' Only a requirement of exactly 0 hides the line. Any other value, including a negative
        ' one, is drawn. For example, bes.Lysdi = 0 calls Cacher and no colour is computed.
        If bes.Lysdi = 0 Then
            graphLysdi.Cacher()
        Else
            graphLysdi.Init(TraitementChaines.Traduire("LysDi", False, False, ""), 0, app.Lysdi, bes.Lysdi, 1, Couleur(donnees, GraphType.Lysdi, codeProduction, corrections, ration), Nothing)
        End If
        If bes.Metdi = 0 Then
            graphMetdi.Cacher()
        Else
            graphMetdi.Init(TraitementChaines.Traduire("MetDi", False, False, ""), 0, app.Metdi, bes.Metdi, 1, Couleur(donnees, GraphType.Metdi, codeProduction, corrections, ration), Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Every line gets its colour from CouleursGraphe with the same arguments apart from the graph
    ''' type, so the colour rules are kept there.
    ''' </summary>
    Private Shared Function Couleur(ByVal donnees As DonneesCalcul, ByVal typeGraphe As GraphType, ByVal codeProduction As Integer, ByVal corrections As CorrectionsCalcul, ByVal ration As Ration) As GraphColor
        Return CouleursGraphe.RenvoieCouleur(donnees, typeGraphe, codeProduction, corrections, ration)
    End Function

End Class
