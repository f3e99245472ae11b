''' <summary>
''' Growth of the young (lambs for Tenor, the calf for GMQveau) as the ration allows it, worked out
''' like the printed GMQ panel.
''' </summary>
Public Class GMQPetitView

    Public Property Affiche As Visibility = Visibility.Collapsed
    Public Property AfficheMere As Visibility = Visibility.Collapsed
    Public Property Titre As String
    Public Property Valeur As String
    Public Property TexteGMQMere As String
    Public Property TextePoidsMere As String
    Public Property TextePoidsPetit As String

    ''' <summary>
    ''' agneaux True: lamb growth (production 41 shows a range of +/- 15 g); False: calf growth
    ''' with the cow's gain and weights.
    ''' </summary>
    Public Sub Rafraichit(ByVal ration As Ration, ByVal agneaux As Boolean)
        Dim indicateurs = ration.EtapeEnCours.Donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul
        If agneaux Then
            Dim gmq As Single = indicateurs.GMQAgneau
            If gmq <= 0 Then Exit Sub
            If ration.Code_production = CodesProductions.BALact Then
                Titre = Traduire("GMQ Agneaux")
                Valeur = Traduire("de ") & Format(Math.Max(gmq - 15, 0), "0.0#") & Traduire(" à ") & Math.Round(gmq + 15, 0) & Traduire(" g/j")
            Else
                Titre = Traduire("GMQ vif")
                Valeur = Format(gmq, "0") & Traduire(" g/j")
            End If
        Else
            Dim gmqVeau As Single = indicateurs.GMQVeau
            If gmqVeau <= 0 Then Exit Sub
            Titre = Traduire("GMQ Veau")
            Valeur = Format(gmqVeau, "##0.##") & Traduire(" g/j")
            Dim criteres = ration.CriteresViewModel.criteresProduction
            TexteGMQMere = Traduire("GMQ vache : ") & criteres.GMQ & Traduire(" g")
            TextePoidsMere = Traduire("Poids vache : ") & criteres.PV & Traduire(" kg")
            TextePoidsPetit = Traduire("Poids veau : ") & criteres.PoidsVeau & Traduire(" kg")
            AfficheMere = Visibility.Visible
        End If
        Affiche = Visibility.Visible
    End Sub

    Private Shared Function Traduire(ByVal texte As String) As String
        Return TraitementChaines.Traduire(texte, False, False, "")
    End Function

End Class
