' Refreshes an economic summary: Rafraichit passes the ration to the ucVerilait and ucEfficacite
' child controls, then builds an IndicateurEconomiqueView, binds it as DataContext and adds one
' row for every indicator, without any display filter.
Imports System.Windows.Media.Animation

Public Class IndicateursEconomiquesIcownic

    Private rationEnCours As Ration
    Private donneesEnCours As DonneesCalcul
    Private criteresEconomiquesEnCours As List(Of CalculCritereEconomique)
    Dim Changement As Boolean = False
    Dim troisChiffres As Boolean = False
    Public Event PrixLitreChanged As EventHandler



    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()
    End Sub

    Public Sub Rafraichit(ByVal ration As Ration, Optional ByRef newDonnees As DonneesCalcul = Nothing)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        rationEnCours = ration

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' When no data is given, the current step's data is used and, through ByRef, handed back
        ' to the caller's variable.
        If IsNothing(newDonnees) Then newDonnees = ration.EtapeEnCours.Donnees
        donneesEnCours = newDonnees
        ucVerilait.Rafraichit(rationEnCours, newDonnees)
        ucEfficacite.Rafraichit(rationEnCours, True)
        criteresEconomiquesEnCours = rationEnCours.CriteresViewModel.ListeCalculCritereEconomique
        Dim dataView As IndicateurEconomiqueView = New IndicateurEconomiqueView

        dataView.Rafraichit(newDonnees, criteresEconomiquesEnCours, rationEnCours.Code_production, rationEnCours, False)
        Me.DataContext = dataView
        ' Exits before the Clear, so when there are no names the rows from the previous refresh
        ' stay on screen.
        If IsNothing(dataView.NomsTraduction) Then Exit Sub
        stkLignesIndicateurEconomique.Children.Clear()

        ' ValeursSansUnite and UnitesMesure are read at index i, so they must be at least as long
        ' as NomsTraduction.
        For i As Integer = 0 To dataView.NomsTraduction.Count - 1
            Dim ligneIcownic As New LigneIndicateurEconomiqueIcownic
            ligneIcownic.NomTraduction = dataView.NomsTraduction(i)
            ligneIcownic.ValeurSansUnite = dataView.ValeursSansUnite(i)
            ligneIcownic.UniteMesure = dataView.UnitesMesure(i)
            stkLignesIndicateurEconomique.Children.Add(ligneIcownic)
        Next

    End Sub


End Class
