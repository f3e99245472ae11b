''' <summary>
''' The indicators of a ration: those shown, those saved with the calculation and those of the
''' comparison screen.
''' </summary>
Public Class IndicateursViewModel
    Implements ICloneable

    Public Property ListeIndicateur As New List(Of IndicateurCalcul)
    Public Property ListeIndicateurASauvegarder As New List(Of IndicateurCalcul)
    Public Property ListeIndicateurComparaison As New List(Of IndicateurCalcul)

    ''' <summary>
    ''' Gives each indicator shown its value for the step: the milk the calculation option allows
    ''' (PP), the milk price, the step's worked-out indicators and the gauge values
    ''' (IndicateursDonneesViewModel.RenvoieValeurCamambert). Other indicators keep their value.
    ''' </summary>
    Public Sub RemplitListeIndicateurs(etape As EtapeCalcul, prixLitre As Single?, correction As CorrectionViewModel)
        Dim calcul = etape.Donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul
        For Each indicateur In ListeIndicateur
            Select Case indicateur.Code_indicateur
                Case CodesIndicateurs.PP : indicateur.Valeur = correction.OptionCalcul.RenvoieValeurPP(calcul).GetValueOrDefault
                Case CodesIndicateurs.PrixDuLait : indicateur.Valeur = prixLitre.GetValueOrDefault
                Case CodesIndicateurs.Verilait : indicateur.Valeur = calcul.Verilait
                Case CodesIndicateurs.ECMKGMSI : indicateur.Valeur = calcul.ECMMSI
                Case CodesIndicateurs.BesoinEnEau : indicateur.Valeur = calcul.BesoinEnEau
                Case CodesIndicateurs.PotentielColostral : indicateur.Valeur = calcul.PotentielColostral
                Case CodesIndicateurs.GES : indicateur.Valeur = calcul.CO2
                Case CodesIndicateurs.dNDF : indicateur.Valeur = calcul.DNDF.GetValueOrDefault
                Case CodesIndicateurs.NDFindig : indicateur.Valeur = calcul.NdfIndig.GetValueOrDefault
                Case 1 To 7, 9, 12, 14, 19 To 25, 35, 44, 45, 47 To 51
                    indicateur.Valeur = IndicateursDonneesViewModel.RenvoieValeurCamambert(indicateur.Code_indicateur, etape.Donnees)
            End Select
        Next
    End Sub

    ''' <summary>The milk price indicator (PrixDuLait) of the list when it holds one, else prixLitre as given.</summary>
    Public Function GetPrixLitre(prixLitre As Single?) As Single?
        Dim prix = ListeIndicateur.Where(Function(ind) ind.Code_indicateur = CodesIndicateurs.PrixDuLait).FirstOrDefault
        If IsNothing(prix) Then Return prixLitre
        Return prix.Valeur
    End Function

    Public Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function
End Class
