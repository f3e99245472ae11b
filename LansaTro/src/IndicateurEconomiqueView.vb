''' <summary>
''' The economic indicators of a calculation's data as the screens show them: per line its name,
''' its value with the line's decimals and its unit, as the printed banknote writes them.
''' </summary>
Public Class IndicateurEconomiqueView
    Public Property NomsTraduction As List(Of String)
    Public Property Valeurs As New List(Of String)
    Public Property ValeursSansUnite As New List(Of String)
    Public Property UnitesMesure As New List(Of String)
    ''' <summary>Per line: the production has settings for it in this phase and period.</summary>
    Public Property AfficheBilan As New List(Of Boolean)
    ''' <summary>The litre price criterion of the production is kept to three decimals.</summary>
    Public Property troisChiffres As Boolean
    Public Property CacherPrix As Boolean

    Public Sub Rafraichit(donnees As DonneesCalcul, criteres As List(Of CalculCritereEconomique), codeProduction As Integer, ration As Ration, cacherPrix As Boolean)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Me.CacherPrix = cacherPrix
        ' The litre price is criterion 1 for milk productions and 3 for meat ones, as in BilletBanque.
        Dim codePrix = If({20, 22, 24, 26, 28, 52}.Contains(codeProduction), 3, 1)
        Dim prix = If(criteres, New List(Of CalculCritereEconomique)).FirstOrDefault(Function(c) c.Code_critere_economique = codePrix)
        troisChiffres = Not IsNothing(prix) AndAlso If(prix.nbDecimales, If(prix.CritereEconomiqueX?.NB_decimales, 0)) >= 3
        If IsNothing(donnees) OrElse IsNothing(donnees.IndicateursEconomiquesDonneesViewModel.ListeIndicateurEconomique) Then Exit Sub

        Dim phase = If(ration.RationBiPhase, If(ration.PremierePhase, 1, 2), 0)
        Dim periode = 0
        Dim periodes = ration.PeriodeEngraissementViewModel
        If Not IsNothing(periodes) AndAlso Not IsNothing(periodes.Donnees) AndAlso Not IsNothing(periodes.ListePeriodesEngraissement) AndAlso periodes.ListePeriodesEngraissement.Count > 0 Then
            periode = periodes.Donnees.CodePeriodeChoisi
        End If
        NomsTraduction = New List(Of String)
        For Each ligne In donnees.IndicateursEconomiquesDonneesViewModel.ListeIndicateurEconomique
            Dim code = ligne.Code_ligne_indicateur_economique
            Dim decimales = GestionDonnees.RenvoieNbDecimalesIndicateurEconomique(code, codeProduction, phase, periode)
            Dim unite As String
            Select Case code
                Case CodesIndicateursEconomiques.Duree
                    unite = TraitementChaines.Traduire("jours", False, False, "")
                Case CodesIndicateursEconomiques.GMQBandePredit
                    unite = TraitementChaines.Traduire("g/j", False, False, "")
                Case Else
                    unite = SYMBOLE_MONETAIRE
            End Select
            NomsTraduction.Add(ligne.LigneIndicateurEconomiqueX.NomTraduction)
            ValeursSansUnite.Add(Format(ligne.Valeur, "##0" & If(decimales > 0, "." & New String("#"c, decimales), "")))
            UnitesMesure.Add(unite)
            Valeurs.Add(ValeursSansUnite.Last & " " & unite)
            AfficheBilan.Add(Not IsNothing(GestionDonnees.RenvoieElementIndicateurEconomique(code, codeProduction, phase, periode)))
        Next
    End Sub
End Class
