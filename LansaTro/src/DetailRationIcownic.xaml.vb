''' <summary>
''' Shows a detailed breakdown of one ration. Init builds a DetailRationIcownicView, sets it as the
''' data context and hands its nutrient and code lists to six nutrient panels. It then asks each
''' indicator panel to refresh and reveals that panel's grid only when the panel reports something
''' to show. New must run before Init, and closing goes through the hosting Window.
''' </summary>
Public Class DetailRationIcownic

#Region "Variables"

    Private rationEnCours As Ration
    Private ParentPage As CalculRation
    Private fileName As String = Declarations.REP_TEMP + "/impressionDetailRation.png"
#End Region

    'Initialisation de la fenetre
    Public Sub New()

        InitializeComponent()

        ' Translation runs after InitializeComponent so that every named control already exists to
        ' be translated.
        GestionApplication.TraduireForm(Me)
        ucBandeauButtons.InitFermer()
        ucBandeauButtons.MiseAJourAffichageBoutonAction()
    End Sub

    ''' <summary>
    ''' Call once after New. Passing True for ongletEconomiqueActive selects the second tab (index
    ''' 1), after all panels are filled.
    ''' </summary>
    Public Sub Init(page As CalculRation, ration As Ration, Optional ongletEconomiqueActive As Boolean = False)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        ParentPage = page
        rationEnCours = ration
        Dim detailRatIcownicView As New DetailRationIcownicView
        detailRatIcownicView.Init(page, ration)
        Me.DataContext = detailRatIcownicView
        ucGeneral.nutrimentsPave = detailRatIcownicView.nutrimentsGeneral
        ucProteine.nutrimentsPave = detailRatIcownicView.nutrimentsProteine
        ucGlucides.nutrimentsPave = detailRatIcownicView.nutrimentsGlucides
        ucFibre.nutrimentsPave = detailRatIcownicView.nutrimentsFibre
        ucMG.nutrimentsPave = detailRatIcownicView.nutrimentsMatiereGrasse
        ucMineraux.nutrimentsPave = detailRatIcownicView.nutrimentsMineraux

        ucGeneral.Code = detailRatIcownicView.codesGeneral
        ucProteine.Code = detailRatIcownicView.codesProteine
        ucGlucides.Code = detailRatIcownicView.codesGlucides
        ucFibre.Code = detailRatIcownicView.codesFibre
        ucMG.Code = detailRatIcownicView.codesMatiereGrasse
        ucMineraux.Code = detailRatIcownicView.codesMineraux

        ' SingleOrDefault gives Nothing when no indicator has code 44 and throws if several do.
        ' With Nothing, the acidogenic-risk grid stays collapsed.
        Dim RiskSnc = ( _
            From indic In rationEnCours.IndicateurViewModel.ListeIndicateur _
            Where indic.Code_indicateur = 44 _
            Select indic _
        ).SingleOrDefault()
        ' Each grid starts collapsed, so it appears only when its indicator exists and the panel's
        ' refresh returns True.
        grdRisqueAcidogene.Visibility = Windows.Visibility.Collapsed
        If Not IsNothing(RiskSnc) Then
            If ucRisqueAcidogene.Rafraichit(rationEnCours.EtapeEnCours.Donnees, 44, rationEnCours) Then
                grdRisqueAcidogene.Visibility = Windows.Visibility.Visible
            End If
        End If

        ucEconomique.Rafraichit(rationEnCours)

        ' Same pattern for code 34: the climate-impact grid needs both the indicator and a True
        ' from ucImpact.Rafraichit.
        Dim IC = ( _
            From IC1 In rationEnCours.IndicateurViewModel.ListeIndicateur _
            Where IC1.Code_indicateur = 34 _
            Select IC1 _
        ).SingleOrDefault()
        grdImpactClimatique.Visibility = Windows.Visibility.Collapsed
        If Not IsNothing(IC) Then
            If ucImpact.Rafraichit(rationEnCours) Then
                grdImpactClimatique.Visibility = Windows.Visibility.Visible
            End If
        End If

        grdDiagnosticBIO.Visibility = Windows.Visibility.Collapsed
        ' The BIO and temperature panels decide from the current step's computed indicators.
        ' Temperature also receives the rearing criteria.
        If ucBIO.Init(rationEnCours.EtapeEnCours.Donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul) Then
            grdDiagnosticBIO.Visibility = Windows.Visibility.Visible
        End If

        grdTemperature.Visibility = Windows.Visibility.Collapsed
        If ucTemperature.Init(rationEnCours.EtapeEnCours.Donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul, rationEnCours.CriteresViewModel.criteresElevage) Then
            grdTemperature.Visibility = Windows.Visibility.Visible
        End If

        grdBalance.Visibility = Windows.Visibility.Collapsed
        If ucBalance.Rafraichit(rationEnCours) Then
            grdBalance.Visibility = Windows.Visibility.Visible
        End If

        grdFibre.Visibility = Windows.Visibility.Collapsed
        ' AndAlso refreshes ucNDFIndig only if ucDigestibilite returned True. Both must succeed
        ' for the fibre grid and its two panels to be shown.
        If ucDigestibilite.Rafraichit(rationEnCours) AndAlso ucNDFIndig.Rafraichit(rationEnCours) Then
            ucDigestibilite.Visibility = Windows.Visibility.Visible
            ucNDFIndig.Visibility = Windows.Visibility.Visible
            grdFibre.Visibility = Windows.Visibility.Visible
        End If

        If ongletEconomiqueActive Then
            tbDetailRation.SelectedIndex = 1
        End If

    End Sub

    Private Sub BtnFermerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        ' The control's Parent must be the hosting Window; otherwise the cast fails or Parent is
        ' Nothing.
        CType(Me.Parent, Window).Close()
    End Sub

End Class
