' Exposes two rounded nutrient values, a unit label and a visibility flag for a balance display.
' Rafraichit refills them from a ration's nutrient list. It returns True only when both nutrients
' are found with values. In every other case the display is collapsed and the method returns
' False.
Imports System.Windows

Public Class BalanceView
    Public Property AfficheBalance As Visibility
    Public Property ValeurLysdi As Single
    Public Property ValeurMetdi As Single
    Public Property ValeurUnite As String

    Public Function Rafraichit(rationEnCours As Ration, Optional donneesEnCours As DonneesCalcul = Nothing) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' With no data passed in, the method falls back to the current step of the ration. Both
        ' arguments may be Nothing, and the checks below handle that.
        If IsNothing(donneesEnCours) AndAlso Not IsNothing(rationEnCours) Then
            donneesEnCours = rationEnCours.EtapeEnCours.Donnees
        End If

        'AFFICHE LA BALANCE
        AfficheBalance = Visibility.Collapsed

        ' If this guard fails, the display has already been collapsed just above. SingleOrDefault
        ' throws if a nutrient code appears more than once in the list.
        If Not IsNothing(rationEnCours) AndAlso Not IsNothing(donneesEnCours) AndAlso Not IsNothing(donneesEnCours.IndicateurDonneesViewModel.ListeIndicateursCalcul) Then
            'lysine
            Dim nutrimentLys = donneesEnCours.ListeNutrimentsEtapeEnCours.Where(Function(source) source.Code_nutriment = 20).Select(Function(source) source).SingleOrDefault()
            'méthionine
            Dim nutrimentMet = donneesEnCours.ListeNutrimentsEtapeEnCours.Where(Function(source) source.Code_nutriment = 21).Select(Function(source) source).SingleOrDefault()

            ' Both nutrients and both values are required. If either is missing, the numeric
            ' properties keep whatever was set on the previous refresh.
            If Not IsNothing(nutrimentLys) AndAlso Not IsNothing(nutrimentLys.Valeur) AndAlso Not IsNothing(nutrimentMet) AndAlso Not IsNothing(nutrimentMet.Valeur) Then
                'unités
                ValeurUnite = Traduire("g/kg MS")

                'valeurs
                ValeurLysdi = Arrondi(nutrimentLys.Valeur)
                ValeurMetdi = Arrondi(nutrimentMet.Valeur)

                ' This is the only path that shows the balance. True tells the caller that fresh
                ' values were written.
                AfficheBalance = Visibility.Visible
                Return True
            Else
                AfficheBalance = Visibility.Collapsed
                Return False
            End If
        Else
            Return False
        End If
    End Function
End Class
