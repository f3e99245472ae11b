Imports System.Windows.Media.Imaging

''' <summary>
''' Opti'pHibre chart of the Opti'pHibre page: the ration's Opti'pHibre indicator across and its
''' digestible NDF (nutrient 132) up, each scaled to the production's maximum, as the printed chart.
''' </summary>
Public Class GraphOptipHibre

    Private Const LARGEUR As Single = 200
    Private Const HAUTEUR As Single = 150

    Public Sub New()
        InitializeComponent()
        txtDigestibilite.Text = TraitementChaines.Traduire("Digestibilité", False, False, "")
        txtSecurite.Text = TraitementChaines.Traduire("Securité", False, False, "")
    End Sub

    ''' <summary>
    ''' Returns False, with no point drawn, when a value is 0, exceeds its maximum, or the ration
    ''' lacks the indicator or its reference.
    ''' </summary>
    Public Function Rafraichit(ByVal ration As Ration) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        pthPoint.Visibility = Visibility.Collapsed
        Dim donnees As DonneesCalcul = ration.EtapeEnCours.Donnees
        Dim maxX As Single = RenvoieMax(ration, Declarations.CodesIndicateurs.OptipHibreX)
        Dim maxY As Single = RenvoieMax(ration, Declarations.CodesIndicateurs.OptipHibreY)
        Dim valeurX As Single = donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.OptipHibre
        Dim valeurY As Single = (From nutr In donnees.ListeNutrimentsEtapeEnCours Where nutr.Code_nutriment = Declarations.CodesNutriments.NDFDig Select nutr.Valeur).SingleOrDefault
        If valeurX = 0 Or valeurX > maxX Or valeurY = 0 Or valeurY > maxY Then Return False

        Dim fond As String = Declarations.REP_APPLI & "/Images/Indicateurs/Fond_optiphibre_generique.png"
        If IO.File.Exists(fond) Then imgFond.Source = New BitmapImage(New Uri(fond, UriKind.Absolute))
        pthPoint.Margin = New Thickness(valeurX / maxX * LARGEUR, HAUTEUR - valeurY / maxY * HAUTEUR, 0, 0)
        pthPoint.Visibility = Visibility.Visible
        Return True
    End Function

    ''' <summary>
    ''' The production's maximum for the indicator, or -1 when the ration lacks the indicator or
    ''' its reference.
    ''' </summary>
    Private Function RenvoieMax(ByVal ration As Ration, ByVal code As Declarations.CodesIndicateurs) As Single
        If Not ration.IndicateurViewModel.ListeIndicateur.Any(Function(liste) liste.Code_indicateur = code) Then Return -1
        Dim reference As IndicateurProduction = IndicateurProductionRepository.GetElement(ration.Code_production.Value, ration.Code_race.Value, code, 0, -1)
        Return If(IsNothing(reference), -1, CSng(reference.Max))
    End Function

End Class
