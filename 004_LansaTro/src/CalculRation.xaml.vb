Imports System.Data.SqlServerCe
Imports System.Drawing

Partial Public Class CalculRation
    Inherits System.Windows.Controls.Page

#Region "Variables et propriétés"

    ''' <summary>
    ''' ViewModel is not WithEvents, so events it raises reach the page only through explicit
    ''' AddHandler calls.
    ''' </summary>
    Private ViewModel As RationnementViewModel

#End Region


#Region "Fonctions"
#Region "Fonction d'actions sur la page"
    Private windowVide As WindowVide

#End Region

#End Region

    Friend WithEvents LayoutGrid As System.Windows.Controls.Grid
    Friend WithEvents borderAlternative As System.Windows.Shapes.Rectangle
    Friend WithEvents grdLancementCalcul As System.Windows.Controls.Grid
    Friend WithEvents imgWaiting As System.Windows.Controls.Image
    Friend WithEvents grdListeProduits As System.Windows.Controls.Grid
    ''' <summary>
    ''' Each overlay grid (product list, save, balancing list, environment, potential and sieving
    ''' entry) is declared with its own Unenabled... border. Changes to one pair do not affect the
    ''' others.
    ''' </summary>
    Friend WithEvents UnenabledBorder As System.Windows.Controls.Border
    Friend WithEvents ucListeProduitsEleveur As ListeProduitsJalvelio
    Friend WithEvents grdSauvegarde As System.Windows.Controls.Grid
    Friend WithEvents UnenabledBorderSauvegarde As System.Windows.Controls.Border
    Friend WithEvents ucSasieNom As SaisieNom
    Friend WithEvents grdGrapheCI As System.Windows.Controls.Grid
    Friend WithEvents graphCIBorder As System.Windows.Controls.Border
    Friend WithEvents graphCI As GraphCI
    Friend WithEvents grdListeProduitsEquilibre As System.Windows.Controls.Grid
    Friend WithEvents UnenabledBorderEquilibre As System.Windows.Controls.Border
    Friend WithEvents ucListeProduits As Itineraires.ListeAjouter
    Friend WithEvents grdCalcul As System.Windows.Controls.Grid
    Friend WithEvents grdIndicateurs As System.Windows.Controls.Canvas
    Friend WithEvents grpApportsBesoins As System.Windows.Controls.GroupBox
    Friend WithEvents ucApportsBesoins As GraphApportsBesoins
    Friend WithEvents txtJBBiPhase As System.Windows.Controls.TextBlock
    Friend WithEvents imgAnimal As System.Windows.Controls.Image
    ''' <summary>
    ''' Every indicator is its own WithEvents field, so a shared handler must list each one in its
    ''' Handles clause.
    ''' </summary>
    Friend WithEvents indiGLUF4 As Camembert
    Friend WithEvents indiMAF4 As Camembert
    Friend WithEvents indiMGR As Camembert
    Friend WithEvents indiMGP As Camembert
    Friend WithEvents indiMPR As Camembert
    Friend WithEvents indiMPI As Camembert
    Friend WithEvents indiGR As Camembert
    Friend WithEvents indiIdealPro As Camembert
    Friend WithEvents indiEffiMat As Camembert
    Friend WithEvents indiEFFI4 As Camembert
    Friend WithEvents indiBaca As Camembert
    Friend WithEvents indiBilletBanque As BilletBanque
    Friend WithEvents indiGpH As GpH
    Friend WithEvents indiProductionPermise As ProductionPermise
    Friend WithEvents indiToni As PuissanceToni
    Friend WithEvents indiTenor As Tenor
    Friend WithEvents indiVerilait As Verilait
    Friend WithEvents indiECMMSI As ECMMSI
    Friend WithEvents indiGMQvache As GMQveau
    Friend WithEvents btnBoutons As System.Windows.Controls.StackPanel
    Friend WithEvents btnDetailRation As System.Windows.Controls.Button
    Friend WithEvents btnCristalSystem As System.Windows.Controls.Button
    Friend WithEvents btnOptipHibre As System.Windows.Controls.Button
    Friend WithEvents indiPotentielColostral As PotentielColostral
    Friend WithEvents indiAppetit As Camembert
    Friend WithEvents imgRoboPratik As System.Windows.Controls.Image
    ''' <summary>
    ''' The calculation steps are the tab items tbEtape1 to tbEtape8 of tbEtapesCalcul. The step
    ''' numbers in the control names below follow that tab numbering.
    ''' </summary>
    Friend WithEvents tbEtapesCalcul As System.Windows.Controls.TabControl
    Friend WithEvents tbEtape1 As System.Windows.Controls.TabItem
    Friend WithEvents grdEtape1 As System.Windows.Controls.Grid
    Friend WithEvents ucPremiereEtape As PremiereEtapeCalcul
    Friend WithEvents tbEtape2 As System.Windows.Controls.TabItem
    Friend WithEvents grdEtape2 As System.Windows.Controls.Grid
    Friend WithEvents grpChoixNiveauRace As System.Windows.Controls.GroupBox
    Friend WithEvents stkChoixProduction As System.Windows.Controls.StackPanel
    Friend WithEvents cboChoixProduction As System.Windows.Controls.ComboBox
    Friend WithEvents stkChoixNiveau As System.Windows.Controls.StackPanel
    Friend WithEvents cboNiveau As System.Windows.Controls.ComboBox
    Friend WithEvents stkChoixRace As System.Windows.Controls.StackPanel
    Friend WithEvents cboRace As System.Windows.Controls.ComboBox
    Friend WithEvents stkTypeRationVL As System.Windows.Controls.StackPanel
    Friend WithEvents cboTypeRationVL As System.Windows.Controls.ComboBox
    Friend WithEvents stkPhase As System.Windows.Controls.StackPanel
    Friend WithEvents cboPhase As System.Windows.Controls.ComboBox
    Friend WithEvents stkGMQ As System.Windows.Controls.StackPanel
    Friend WithEvents cboGMQ As System.Windows.Controls.ComboBox
    Friend WithEvents stkGMQBande As System.Windows.Controls.StackPanel
    Friend WithEvents txtGMQBande As System.Windows.Controls.TextBlock
    Friend WithEvents stkTypeRation As System.Windows.Controls.StackPanel
    Friend WithEvents cboTypeRation As System.Windows.Controls.ComboBox
    Friend WithEvents chkDispersionElevee As System.Windows.Controls.CheckBox
    Friend WithEvents txtAvertissementJB As System.Windows.Controls.TextBlock
    Friend WithEvents grpChoixCriteresElevage As System.Windows.Controls.GroupBox
    ''' <summary>
    ''' DataGrid columns are not part of the WPF visual tree and do not inherit DataContext. A
    ''' binding placed on a column property, rather than on a cell template, does not see the row or
    ''' the page data.
    ''' </summary>
    Friend WithEvents dgCriteresElevage As System.Windows.Controls.DataGrid
    Friend WithEvents txtNomCritereElevege As System.Windows.Controls.DataGridTextColumn
    Friend WithEvents ValeurCritereElevageColumn As System.Windows.Controls.DataGridTemplateColumn
    Friend WithEvents txtUniteMesureCritereElevage As System.Windows.Controls.DataGridTextColumn
    Friend WithEvents grpChoixCriteresProduction As System.Windows.Controls.GroupBox
    Friend WithEvents dgCriteresProduction As System.Windows.Controls.DataGrid
    Friend WithEvents txtNomCritere As System.Windows.Controls.DataGridTextColumn
    Friend WithEvents ValeurCritereProductionColumn As System.Windows.Controls.DataGridTemplateColumn
    Friend WithEvents txtUniteMesureCritere As System.Windows.Controls.DataGridTextColumn
    Friend WithEvents grpChoixCriteresProductionJB As System.Windows.Controls.GroupBox
    Friend WithEvents dgPeriodeEngraissementJB As System.Windows.Controls.DataGrid
    Friend WithEvents colPerionde As System.Windows.Controls.DataGridTemplateColumn
    Friend WithEvents colNomPeriode As System.Windows.Controls.DataGridTextColumn
    Friend WithEvents colPV As System.Windows.Controls.DataGridTemplateColumn
    Friend WithEvents colGMQ As System.Windows.Controls.DataGridTemplateColumn
    Friend WithEvents chkPlanEngraissement As System.Windows.Controls.CheckBox
    Friend WithEvents dgCriteresProductionJB As System.Windows.Controls.DataGrid
    Friend WithEvents txtNomCritereJB As System.Windows.Controls.DataGridTextColumn
    Friend WithEvents ValeurCritereProductionJBColumn As System.Windows.Controls.DataGridTemplateColumn
    Friend WithEvents txtUniteMesureCritereJB As System.Windows.Controls.DataGridTextColumn
    Friend WithEvents grpChoixCriteresConduite As System.Windows.Controls.GroupBox
    Friend WithEvents dgCriteresConduite As System.Windows.Controls.DataGrid
    Friend WithEvents txtNomCritereConduitr As System.Windows.Controls.DataGridTextColumn
    Friend WithEvents txtUniteMesureCritereConduite As System.Windows.Controls.DataGridTextColumn
    Friend WithEvents grpChoixCriteresEconomiques As System.Windows.Controls.GroupBox
    Friend WithEvents dgCriteresEconomiques As System.Windows.Controls.DataGrid
    Friend WithEvents txtNomCritereEconomoque As System.Windows.Controls.DataGridTextColumn
    Friend WithEvents txtUniteMesureCritereEconomique As System.Windows.Controls.DataGridTextColumn
    Friend WithEvents chkIdealSystem As System.Windows.Controls.CheckBox
    Friend WithEvents imgChevrettes As System.Windows.Controls.Image
    Friend WithEvents imgCI1 As System.Windows.Controls.Image
    Friend WithEvents imgCI1Icownic As System.Windows.Controls.Image
    Friend WithEvents imgCI1IcownicEn As System.Windows.Controls.Image
    Friend WithEvents grpImagesJB As System.Windows.Controls.GroupBox
    Friend WithEvents imgPVJB As System.Windows.Controls.Image
    Friend WithEvents imgRecommendationGMQ As System.Windows.Controls.Image
    Friend WithEvents imgRecommendationGMQ2019 As System.Windows.Controls.Image
    Friend WithEvents txtAvertissementBovins As System.Windows.Controls.TextBlock
    Friend WithEvents stpData As System.Windows.Controls.StackPanel
    Friend WithEvents chkRationData As System.Windows.Controls.CheckBox
    Friend WithEvents stpDateApplication As System.Windows.Controls.StackPanel
    ''' <summary>
    ''' The application date is entered as free text. Any value read from it must cope with an empty
    ''' or malformed entry before it is used as a date.
    ''' </summary>
    Friend WithEvents txtDateApplication As System.Windows.Controls.TextBox
    Friend WithEvents txtAvertissementVL As System.Windows.Controls.TextBlock
    Friend WithEvents tbEtape3 As System.Windows.Controls.TabItem
    Friend WithEvents grdEtape3 As System.Windows.Controls.Grid
    Friend WithEvents tbEtape4 As System.Windows.Controls.TabItem
    Friend WithEvents grdEtape4 As System.Windows.Controls.Grid
    ''' <summary>
    ''' Step 4 has two grids, grdEtape4Sandifeed and grdEtape4Icownic. Each grid has its own product
    ''' control, action combo box and delete button.
    ''' </summary>
    Friend WithEvents grdEtape4Sandifeed As System.Windows.Controls.Grid
    Friend WithEvents ucProduitRationSandifeed As ProduitRation1
    Friend WithEvents grdActionCalculSandifeed As System.Windows.Controls.Grid
    Friend WithEvents cboActionCalculSandifeed As System.Windows.Controls.ComboBox
    Friend WithEvents btnSupprimerActionSandifeed As System.Windows.Controls.Button
    Friend WithEvents grdEtape4Icownic As System.Windows.Controls.Grid
    Friend WithEvents imgSansLogo As System.Windows.Controls.Image
    Friend WithEvents imgAvecLogo As System.Windows.Controls.Image
    Friend WithEvents lblAccueil As System.Windows.Controls.TextBlock
    Friend WithEvents ucProduitRationIcownic As ProduitRation1
    Friend WithEvents btnParametrage As BtnParametrage
    Friend WithEvents lblAccueil_Copy As System.Windows.Controls.TextBlock
    Friend WithEvents ucRappelObjectifs As RappelObjectifs
    Friend WithEvents grdEffetZootechnique As System.Windows.Controls.Grid
    Friend WithEvents btnAjouterEffetZootechnique As btnEffetZootechnique
    Friend WithEvents lblAccueil_Copy1 As System.Windows.Controls.TextBlock
    Friend WithEvents grdActionCalculIcownic As System.Windows.Controls.Grid
    Friend WithEvents cboActionCalculIcownic As System.Windows.Controls.ComboBox
    Friend WithEvents btnSupprimerActionIcownic As System.Windows.Controls.Button
    Friend WithEvents btnExtractionMelange As ucExtractionMelange
    Friend WithEvents btnModifier As btnModifier
    Friend WithEvents btnValider As btnValider
    Friend WithEvents ucApportsBesoinsIcownic As ApportsBesoinsIcownic
    Friend WithEvents ucNutrimentsIcownic As NutrimentsIcownic
    ''' <summary>
    ''' The Icownic gauges use CamembertIcownic. The three Icownic gauges that follow use the plain
    ''' Camembert type, so code that walks these fields cannot treat them as one type.
    ''' </summary>
    Friend WithEvents ucGLFlashIcownic As CamembertIcownic
    Friend WithEvents ucGLRumIcownic As CamembertIcownic
    Friend WithEvents ucGLPassIcownic As CamembertIcownic
    Friend WithEvents ucLysDiIcownic As CamembertIcownic
    Friend WithEvents ucMAFlashIcownic As CamembertIcownic
    Friend WithEvents ucMARumIcownic As CamembertIcownic
    Friend WithEvents ucMAPassIcownic As CamembertIcownic
    Friend WithEvents ucMetDiIcownic As CamembertIcownic
    Friend WithEvents ucMGRumIcownic As CamembertIcownic
    Friend WithEvents ucMGPassIcownic As CamembertIcownic
    Friend WithEvents ucSynchroRuminaleIcownic As Camembert
    Friend WithEvents ucRisqueAcidogeneIcownic As Camembert
    Friend WithEvents ucBACAIcownic As Camembert
    Friend WithEvents btnPlanDeComplementation As System.Windows.Controls.Button
    Friend WithEvents ucProductionPermise As ProductionPermiseIcownic
    Friend WithEvents btnDetailRationIcownic As btnDetailRation
    Friend WithEvents btnCristalSystemIcownic As btnCristalSystem
    Friend WithEvents btnRationAlternativeIcownic As btnRationAlternative
    Friend WithEvents grdBilanEconomique As System.Windows.Controls.Border
    Friend WithEvents ucEfficacite As EfficaciteAlimentaire
    Friend WithEvents ucBilanEconomique As IndicateurEconomiquesRation
    Friend WithEvents lblDetailRation As System.Windows.Controls.TextBlock
    Friend WithEvents ucVerilait As VerilaitRation
    Friend WithEvents tbEtape5 As System.Windows.Controls.TabItem
    Friend WithEvents grdEtape5 As System.Windows.Controls.Grid
    Friend WithEvents grpOptionsCouverture As System.Windows.Controls.Border
    ''' <summary>
    ''' Only one of these three coverage options can be checked at a time. That exclusion comes from
    ''' WPF radio-button grouping (shared parent or GroupName), not from this class.
    ''' </summary>
    Friend WithEvents optUFLPDIN As System.Windows.Controls.RadioButton
    Friend WithEvents optUFLPDIE As System.Windows.Controls.RadioButton
    Friend WithEvents optPDINPDIE As System.Windows.Controls.RadioButton
    Friend WithEvents ucProduit1 As ProduitEquilibre
    Friend WithEvents ucProduit2 As ProduitEquilibre
    Friend WithEvents tbEtape6 As System.Windows.Controls.TabItem
    Friend WithEvents grdEtape6 As System.Windows.Controls.Grid
    Friend WithEvents ucMineral As ProduitEquilibre
    Friend WithEvents tbEtape7 As System.Windows.Controls.TabItem
    Friend WithEvents ucComplementationBE As ComplementationBE
    Friend WithEvents ucComplementationVLMultipares As ComplementationVL
    Friend WithEvents ucComplementationVLPremipares As ComplementationVL
    Friend WithEvents tbEtape8 As System.Windows.Controls.TabItem
    Friend WithEvents grdEtape8 As System.Windows.Controls.Grid
    Friend WithEvents grdEtape9Icownic As System.Windows.Controls.Grid
    Friend WithEvents imgBandeauBasIcownic As System.Windows.Controls.Image
    Friend WithEvents lblRoadbook As System.Windows.Controls.TextBlock
    Friend WithEvents cboChoixImpression As System.Windows.Controls.ComboBox
    ''' <summary>
    ''' The three comment zones are separate ZoneCommentaire instances.
    ''' </summary>
    Friend WithEvents grdCommentaire As System.Windows.Controls.StackPanel
    Friend WithEvents ucComment1 As ZoneCommentaire
    Friend WithEvents ucComment2 As ZoneCommentaire
    Friend WithEvents ucComment3 As ZoneCommentaire
    Friend WithEvents ucBandeauButtons As BandeauButtons
    Friend WithEvents grdSaisieEnvironnement As System.Windows.Controls.Grid
    Friend WithEvents UnenabledBorderSaisieEnvironnement As System.Windows.Controls.Border
    Friend WithEvents ucSaisieEnvironnement As SaisieEnvironnement
    Friend WithEvents grdSaisiePotentiel As System.Windows.Controls.Grid
    Friend WithEvents UnenabledBorderSaisiePotentiel As System.Windows.Controls.Border
    Friend WithEvents ucSaisiePotentiel As SaisiePotentiel
    Friend WithEvents grdCriteresInfo As System.Windows.Controls.Grid
    Friend WithEvents PVBorder As System.Windows.Controls.Border
    Friend WithEvents imgInfoPV As System.Windows.Controls.Image
    Friend WithEvents CIBorder As System.Windows.Controls.Border
    Friend WithEvents imgInfoCI As System.Windows.Controls.Image
    Friend WithEvents imgInfoCIIcownic As System.Windows.Controls.Image
    Friend WithEvents imgInfoCIIcownicEn As System.Windows.Controls.Image
    Friend WithEvents BrebisBorder As System.Windows.Controls.Border
    Friend WithEvents imgInfoBrebis As System.Windows.Controls.Image
    Friend WithEvents THIBorder As System.Windows.Controls.Border
    Friend WithEvents imgInfoTHI As System.Windows.Controls.Image
    Friend WithEvents GMQBorder As System.Windows.Controls.Border
    Friend WithEvents imgInfoGMQ As System.Windows.Controls.Image
    Friend WithEvents GMQBorder2019 As System.Windows.Controls.Border
    Friend WithEvents imgInfoGMQ2019 As System.Windows.Controls.Image
    Friend WithEvents grdSaisieTamisage As System.Windows.Controls.Grid
    Friend WithEvents UnenabledBorderTamisage As System.Windows.Controls.Border
    Friend WithEvents ucSaisieTamisage As SaisieTamisage

End Class
