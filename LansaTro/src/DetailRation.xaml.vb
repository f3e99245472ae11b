Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class DetailRation

    Private rationEnCours As Ration
    Private ParentPage As CalculRation

    Public Sub New()
        InitializeComponent()
        ' Translation runs after InitializeComponent so that the named controls already exist.
        GestionApplication.TraduireForm(Me)
        ucBandeauButtons.InitFermer()
    End Sub

#Region "Initialisation"
    ''' <summary>
    ''' Initialise la page
    ''' </summary>
    ''' <param name="page">Page parente</param>
    ''' <param name="ration">Ration à partir de laquelle afficher les informations</param>
    Public Sub Init(ByVal page As CalculRation, ByVal ration As Ration)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ParentPage = page
        ' This is the only place rationEnCours is set. RafraichitIndiceStructure and the
        ' right-click handlers read it, so Init must run before them.
        Me.rationEnCours = ration

        'Désactivé l'affichage des fractions
        Dim listeNutrimentsAAfficher As List(Of NutrimentCalcul) = FunctionsApplication.CloneListe(Of NutrimentCalcul)(ration.EtapeEnCours.Donnees.ListeNutrimentsCompleteEtapeEnCours)
        'CHANTIER 248
        'Afin de garder la visibilité des nutriments car le visible  = collapsed fourni dans la liste des nutriments est régulièrement réinitialisé
        For Each nutr In listeNutrimentsAAfficher
            ' Every row is forced visible first. The loop below then collapses only those whose
            ' NutrimentX.Affiche is false.
            nutr.Etat.Visible = Visibility.Visible
        Next

        'Réordonne les nutriments par ordre d'affichage IDEAL
        rationEnCours.ChangerOrdreAffichageIdealSystem(listeNutrimentsAAfficher)

        'TKT #4043-26452906 Caractéristiques Grand Gibier
        'On laisse la possibilité d'afficher les fractions uniquement pour le grand gibier
        If rationEnCours.CodeAtelier = 3 Then
            ' The list is replaced here, so the visibility and value rules below apply to what
            ' AjusteNutrimentsFractions returns.
            listeNutrimentsAAfficher = GestionDonnees.AjusteNutrimentsFractions(listeNutrimentsAAfficher)
        End If

        'S'assure qu'ils ne sont pas masqués afin de ne pas décaler les lignes
        For Each nutr In listeNutrimentsAAfficher
            If Not nutr.NutrimentX.Affiche Then
                nutr.Etat.Visible = Visibility.Collapsed
            End If

            'Fige l'affichage des nutriments à 0
            If Not nutr.Correct Then
                nutr.ValeurAffichage = Nothing
            End If
        Next

        'MANTIS 803 - On veut que les joules non convertis restent en joules pour l'affichage
        dgNutriments.ItemsSource = listeNutrimentsAAfficher.OrderBy(Function(emp) emp.NutrimentX.Ordre_affichage).ToList

        'Remplit le datagrid des appors / besoins
        dgAppBes.ItemsSource = TableauApportsBesoins.GetTableauApportsBesoins(rationEnCours)

        'Affiche l'indicateur CO2
        'CHANTIER 446 indicateur réservé aux atelier engraissement
        Dim indiSelectionne As IndicateurCalcul = (From liste As IndicateurCalcul In rationEnCours.IndicateurViewModel.ListeIndicateur
                                                        Where liste.Code_indicateur = 34
                                                        Select liste).SingleOrDefault
        ' SingleOrDefault throws if code 34 appears more than once in ListeIndicateur. The same
        ' holds for codes 15, 23, 24 and 25 below.
        If Not IsNothing(indiSelectionne) Then
            indiCO2.Visibility = Visibility.Visible
            ' The GES title follows the return of Rafraichit, while the CO2 control stays visible
            ' either way.
            If indiCO2.Rafraichit(ration) Then
                txtTitreGES.Visibility = Visibility.Visible
            Else
                txtTitreGES.Visibility = Visibility.Collapsed
            End If
        Else
            indiCO2.Visibility = Visibility.Collapsed
            txtTitreGES.Visibility = Visibility.Collapsed
        End If

        'Initialise l'indice de structure
        grdIndiceStructure.Visibility = Visibility.Collapsed

        ' Only the AGI and MG refreshes that return True set this flag; Verilait does not count.
        ' txtTitreMG is shown when at least one of them returned True.
        Dim titreIndice As Boolean = False

        'Initialise l'indice VERILAIT
        indiSelectionne = (From liste As IndicateurCalcul In rationEnCours.IndicateurViewModel.ListeIndicateur
                           Where liste.Code_indicateur = 15
                           Select liste).SingleOrDefault
        If Not IsNothing(indiSelectionne) Then
            indiVerilait.Rafraichit(rationEnCours, Nothing)
        Else
            indiVerilait.Visibility = Visibility.Collapsed
        End If

        titreIndice = False

        'Initialise les AGI
        'AGI régime pré-partum et ou post-partum
        'Sous YA
        indiSelectionne = (From liste As IndicateurCalcul In rationEnCours.IndicateurViewModel.ListeIndicateur
                      Where liste.Code_indicateur = 23
                      Select liste).SingleOrDefault
        ' Code 24 is looked up only when code 23 is absent, and both drive the same indiAGIR
        ' control.
        If Not IsNothing(indiSelectionne) Then
            If indiAGIR.Rafraichit(rationEnCours.EtapeEnCours.Donnees, indiSelectionne.Code_indicateur, rationEnCours, False) Then
                titreIndice = True
            End If
        Else
            'Sous LAI
            indiSelectionne = (From liste As IndicateurCalcul In rationEnCours.IndicateurViewModel.ListeIndicateur
                                        Where liste.Code_indicateur = 24
                                        Select liste).SingleOrDefault
            If Not IsNothing(indiSelectionne) Then
                If indiAGIR.Rafraichit(rationEnCours.EtapeEnCours.Donnees, indiSelectionne.Code_indicateur, rationEnCours, False) Then
                    titreIndice = True
                End If
            Else
                indiAGIR.Visibility = Visibility.Collapsed
            End If
        End If

        'AGI Pré-partum
        indiSelectionne = (From liste As IndicateurCalcul In rationEnCours.IndicateurViewModel.ListeIndicateur
                      Where liste.Code_indicateur = 25
                      Select liste).SingleOrDefault
        If Not IsNothing(indiSelectionne) Then
            If indiAGIP.Rafraichit(rationEnCours.EtapeEnCours.Donnees, indiSelectionne.Code_indicateur, rationEnCours, False) Then
                titreIndice = True
            End If
        Else
            indiAGIP.Visibility = Visibility.Collapsed
        End If

        'Initialise MG maison / besoin d'entretien
        indiSelectionne = (From liste As IndicateurCalcul In rationEnCours.IndicateurViewModel.ListeIndicateur
                      Where liste.Code_indicateur = 20 Or liste.Code_indicateur = 21
                      Select liste).FirstOrDefault
        If Not IsNothing(indiSelectionne) Then
            If indiMGR.Rafraichit(rationEnCours.EtapeEnCours.Donnees, indiSelectionne.Code_indicateur, rationEnCours) Then
                titreIndice = True
            End If
        Else
            indiMGR.Visibility = Visibility.Collapsed
        End If

        'Initialise MG passage
        indiSelectionne = (From liste As IndicateurCalcul In rationEnCours.IndicateurViewModel.ListeIndicateur
              Where liste.Code_indicateur = 22
              Select liste).FirstOrDefault
        If Not IsNothing(indiSelectionne) Then
            If indiMGPass.Rafraichit(rationEnCours.EtapeEnCours.Donnees, indiSelectionne.Code_indicateur, rationEnCours) Then
                titreIndice = True
            End If
        Else
            indiMGPass.Visibility = Visibility.Collapsed
        End If

        If titreIndice Then
            txtTitreMG.Visibility = Visibility.Visible
        Else
            txtTitreMG.Visibility = Visibility.Collapsed
        End If

    End Sub

#End Region

#Region "Rafraichit"

    ''' <summary>
    ''' Rafraichit l'indice de structure
    ''' </summary>
    Public Sub RafraichitIndiceStructure()
        ' This moves the marker and the bar only. grdIndiceStructure stays collapsed, as Init
        ' leaves it.
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        'Objectif : PL 27 ou 28
        Dim objectifPL As Single = rationEnCours.CriteresViewModel.criteresProduction.PL
        Dim Min As Single = 0
        Dim Max As Single = 2

        'Récupère la valeur du nutriment 12 de la ration en cours
        Dim cdDNR As NutrimentCalcul = (From nutr As NutrimentCalcul In rationEnCours.EtapeEnCours.Donnees.ListeNutrimentsEtapeEnCours
                                    Where nutr.Code_nutriment = 12
                                    Select nutr).SingleOrDefault
        Dim cdDRNRation As Single
        If Not IsNothing(cdDNR) Then
            ' A missing nutrient 12 is treated as 0. SingleOrDefault throws if the step lists code
            ' 12 twice.
            cdDRNRation = cdDNR.Valeur
        Else
            cdDRNRation = 0.0
        End If
        ' The target grows by 0.008 for each unit of PL above 25. PL 27 gives 1 + 0.008 × 2 =
        ' 1.016 and PL 28 gives 1.024. A PL below 25 drops it under 1.
        Dim cdDRNCible As Single = 1 + (0.008 * (Val(objectifPL) - 25))

        Dim pcPositionRecommendation As Single = (cdDRNCible - Min) / (Max - Min)
        ' The scale runs from Min to Max across the width of grdIndice. A target of 1.016 gives
        ' 0.508 × 225.5 ≈ 114.6 px from the left.
        Canvas.SetLeft(grdRecommendation, pcPositionRecommendation * grdIndice.Width)

        'Valeur de la ration en cours
        cdDRNRation = Math.Max(cdDRNRation, 0)
        Dim pcPositionRation As Single = (cdDRNRation - Min) / (Max - Min)
        rectValeurIndice.Width = pcPositionRation * grdIndice.Width
        'MANTIS 2830 Le rectange sort du canvas et vient se superposer à la fermeture
        rectValeurIndice.Width = Math.Min(rectValeurIndice.Width, 250)
        txtValeurIndice.Text = Format(cdDRNRation, "##0.##")

    End Sub

#End Region

#Region "Contrôles"

    ''' <summary>
    ''' Lorsque l'on clique sur 'Fermer' ferme la fenêtre
    ''' </summary>
    Private Sub BtnFermerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' The page must be the direct content of a Window, otherwise this cast fails.
        DirectCast(Parent, Window).Close()
    End Sub

    ''' <summary>
    ''' Changer la forme du pointeur à la passée de la souris (appuis)
    ''' </summary>
    Private Sub AppuisMouseEnter(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles indiCO2.MouseEnter
        ' OverrideCursor applies to the whole application, so each MouseEnter here is paired with
        ' a MouseLeave that resets it.
        Mouse.OverrideCursor = Cursors.Help
    End Sub

    ''' <summary>
    ''' Changer la forme du pointeur à la sortie de la souris (appuis)
    ''' </summary>
    Private Sub AppuisMouseLeave(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles indiCO2.MouseLeave
        Mouse.OverrideCursor = Nothing
    End Sub

    ''' <summary>
    ''' Affiche l'appuis GES
    ''' </summary>
    Private Sub IndiCO2MouseRightButtonUp(sender As Object, e As MouseButtonEventArgs) Handles indiCO2.MouseRightButtonUp
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        'Appuis CO2
        'CHANTIER 446 - appuis indicateur réservé à atelier engraissement
        FunctionsApplication.AfficheAppui(Declarations.Appuis.CO2, Me, rationEnCours.ProductionX, rationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub

    ''' <summary>
    ''' Affiche l'appuis AGI-Vache
    ''' </summary>
    Private Sub IndiAGIPMouseRightButtonUp(sender As Object, e As MouseButtonEventArgs) Handles indiAGIP.MouseRightButtonUp
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        'Appuis AGIP
        FunctionsApplication.AfficheAppui(Declarations.Appuis.AGIP, Me, rationEnCours.ProductionX, rationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub

    ''' <summary>
    ''' Affiche l'appuis AGI-Brebis
    ''' </summary>
    Private Sub IndiAGIRMouseRightButtonUp(sender As Object, e As MouseButtonEventArgs) Handles indiAGIR.MouseRightButtonUp
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        'Appuis AGIR
        FunctionsApplication.AfficheAppui(Declarations.Appuis.AGIR, Me, rationEnCours.ProductionX, rationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub

    ''' <summary>
    ''' Affiche l'appui Verilait
    ''' </summary>
    Private Sub IndiVerilaitMouseRightButtonUp(sender As Object, e As MouseButtonEventArgs) Handles indiVerilait.MouseRightButtonUp
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        'Veri lait
        FunctionsApplication.AfficheAppui(Declarations.Appuis.Verilait, Me, rationEnCours.ProductionX, rationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub

    ''' <summary>
    ''' Changer la forme du pointeur à la passée de la souris (indicateurs MG)
    ''' </summary>
    Private Sub IndiMGRMouseEnter(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles indiVerilait.MouseEnter, indiMGR.MouseEnter, indiMGPass.MouseEnter, indiAGIR.MouseEnter, indiAGIP.MouseEnter
        Mouse.OverrideCursor = Cursors.Help
    End Sub

    ''' <summary>
    ''' Changer la forme du pointeur à la sortie de la souris (indicateurs MG)
    ''' </summary>
    Private Sub IndiMGPassMouseLeave(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles indiVerilait.MouseLeave, indiMGR.MouseLeave, indiMGPass.MouseLeave, indiAGIR.MouseLeave, indiAGIP.MouseLeave
        Mouse.OverrideCursor = Nothing
    End Sub

    ''' <summary>
    ''' Affiche les appui consommation MG maison / besoins d'entretien en MG
    ''' </summary>
    Private Sub IndiMGRMouseRightButtonUp(sender As Object, e As MouseButtonEventArgs) Handles indiMGR.MouseRightButtonUp
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        'Appuis MG maison
        Try
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
            ' An error while showing the explanation is logged and does not leave the handler.
            FunctionsApplication.AfficheAppui(Declarations.Appuis.MGR, Me, rationEnCours.ProductionX, rationEnCours.ProductionX.AtelierX, 0, Nothing)
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
        End Try

    End Sub

    ''' <summary>
    ''' Affiche les appui consommation MG Pass
    ''' </summary>
    Private Sub IndiMGPassMouseRightButtonUp(sender As Object, e As MouseButtonEventArgs) Handles indiMGPass.MouseRightButtonUp
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        'Appuis MG passage
        Try
            ' As for MG maison, an error here is logged and does not leave the handler.
            FunctionsApplication.AfficheAppui(Declarations.Appuis.MGP, Me, rationEnCours.ProductionX, rationEnCours.ProductionX.AtelierX, 0, Nothing)
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
        End Try

    End Sub

    ''' <summary>
    ''' S'assure que seulement une ligne est sélectionné
    ''' </summary>
    Private Sub DgNutrimentsSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgNutriments.SelectionChanged
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        'Enlève la sélection
        For Each ligne As Object In dgNutriments.ItemsSource
            DirectCast(ligne, NutrimentCalcul).Etat.EstSelectionne = False
        Next

        'S'assure que la ligne sélectionné est bien une donnée
        If Not IsNothing(dgNutriments.SelectedItem) Then
            DirectCast(dgNutriments.SelectedItem, NutrimentCalcul).Etat.EstSelectionne = True
        End If
    End Sub

#End Region

End Class
