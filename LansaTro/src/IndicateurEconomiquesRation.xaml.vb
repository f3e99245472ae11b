''' <summary>
''' Lists the economic indicators of a ration: Rafraichit fills an IndicateurEconomiqueView from the
''' calculation data and the ration's economic criteria, binds it as DataContext, then rebuilds a
''' stack panel with one row per indicator flagged in AfficheBilan. The view exposes parallel lists
''' of names, values and units that share the same index.
''' </summary>
Public Class IndicateurEconomiquesRation

    Private rationEnCours As Ration
    Private donneesEnCours As DonneesCalcul
    Private criteresEconomiquesEnCours As List(Of CalculCritereEconomique)

    Public Event PrixLitreChanged As EventHandler
    Dim Changement As Boolean = False
    Dim troisChiffres As Boolean = False

    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()
    End Sub

    Public Sub Rafraichit(ByVal ration As Ration, Optional ByRef newDonnees As DonneesCalcul = Nothing)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        rationEnCours = ration
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Without data, the current step's data is used; because the parameter is ByRef, a
        ' variable passed by the caller also receives that data.
        If IsNothing(newDonnees) Then newDonnees = ration.EtapeEnCours.Donnees
        donneesEnCours = newDonnees
        criteresEconomiquesEnCours = rationEnCours.CriteresViewModel.ListeCalculCritereEconomique


        Dim dataView As IndicateurEconomiqueView = New IndicateurEconomiqueView

        dataView.Rafraichit(newDonnees, criteresEconomiquesEnCours, rationEnCours.Code_production, rationEnCours, False)
        Me.DataContext = dataView

        stkLignesIndicateurEconomique.Children.Clear()
        If Not IsNothing(dataView.NomsTraduction) Then
            ' Rows are added only when the flag list and the names list have the same length;
            ' otherwise the panel stays empty after the Clear above.
            If dataView.AfficheBilan.Count = dataView.NomsTraduction.Count Then
                For i As Integer = 0 To dataView.NomsTraduction.Count - 1
                    If dataView.AfficheBilan(i) Then
                        Dim ligneIcownic As New LigneIndicateurEconomiqueIcownic
                        ligneIcownic.NomTraduction = dataView.NomsTraduction(i)
                        ligneIcownic.ValeurSansUnite = dataView.ValeursSansUnite(i)
                        ligneIcownic.UniteMesure = dataView.UnitesMesure(i)
                        stkLignesIndicateurEconomique.Children.Add(ligneIcownic)
                    End If
                Next
            End If
        End If
    End Sub
End Class
