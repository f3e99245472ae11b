' Decides whether a milk-per-day-of-life panel is shown and supplies its rounded value and
' translated labels for binding.
Imports System.Reflection
Imports System.Windows

Public Class VerilaitView


    Public Property AfficheVerilait As Visibility
    Public Property Valeur As Single
    Public Property UniteMesure As String
    Public Property Entete As String

    ''' <summary>
    ''' Affichage ou non de la vue
    ''' </summary>
    ''' <param name="RationEnCours"></param>
    ''' <param name="donneesEnCours"></param>
    ''' <remarks></remarks>
    Public Sub Rafraichit(RationEnCours As Ration, donneesEnCours As DonneesCalcul)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)


        ' Looks for indicator code 15 among the ration's indicators; SingleOrDefault throws if
        ' more than one of them matches.
        Dim Verilait As IndicateurCalcul = (From liste In RationEnCours.IndicateurViewModel.ListeIndicateur Where liste.Code_indicateur = 15 Select liste).SingleOrDefault
        If IsNothing(Verilait) = True Then
            AfficheVerilait = Visibility.Collapsed
        Else
            Valeur = Arrondi(donneesEnCours.IndicateurDonneesViewModel.ListeIndicateursCalcul.Verilait)
            ' Visibility is tested on the raw value, not on the rounded Valeur.
            If donneesEnCours.IndicateurDonneesViewModel.ListeIndicateursCalcul.Verilait = 0 Then
                AfficheVerilait = Visibility.Collapsed
            Else
                AfficheVerilait = Visibility.Visible
            End If
        End If

        ' Labels are set whether or not the panel is visible.
        Entete = Traduire("Lait/j de vie")
        UniteMesure = Traduire("L/j")

    End Sub

End Class
