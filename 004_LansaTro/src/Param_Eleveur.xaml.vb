#Region "Imports"

Imports LansaTro.EleveurModel
Imports LansaTro.CalculsStocksModel

#End Region

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Param_Eleveur
    Inherits System.Windows.Controls.Page
    Implements System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector

#Region "Declarations"

    ''' <summary>
    ''' Uses the same Declarations.EtatEcran type as ActionUtilisateur, but it is a separate field,
    ''' so the two can hold different states at once. It starts at the enum's zero value.
    ''' </summary>
    Dim EcranEnCours As Declarations.EtatEcran


    ''' <summary>
    ''' Action de l'utilisateur, edit ou lecture
    ''' </summary>
    ''' <remarks></remarks>
    Dim ActionUtilisateur As Declarations.EtatEcran

    ''' <summary>
    ''' Typed As Object, so any member used on it needs a cast or late binding, and a wrong type
    ''' only shows up at run time.
    ''' </summary>
    Dim ParentPage As Object

    ''' <summary>
    ''' Starts at the zero value of Declarations.EcranAtelier until it is assigned.
    ''' </summary>
    Dim typePageAtelier As Declarations.EcranAtelier

    ''' <summary>
    ''' Starts at 0, so a read before any epuisette type choice sees 0.
    ''' </summary>
    Dim intTypeEpuisetteSelectionne As Integer

#End Region

    ''' <summary>
    ''' These control fields stay Nothing until the XAML content is connected through
    ''' IComponentConnector, so no code may touch them before the page content has loaded.
    ''' </summary>
    Friend WithEvents LayoutRoot As System.Windows.Controls.Grid
    Friend WithEvents mnuIcownic As MenuIcownic
    Friend WithEvents LayoutListeEleveur As System.Windows.Controls.Grid
    Friend WithEvents grid As System.Windows.Controls.Grid
    Friend WithEvents grdListe As System.Windows.Controls.Grid
    Friend WithEvents lvEleveur As System.Windows.Controls.ListView
    Friend WithEvents chkInactifs As System.Windows.Controls.CheckBox
    Friend WithEvents btnAjouterProduit As ucAjouter
    Friend WithEvents txtbTitre As System.Windows.Controls.TextBlock
    Friend WithEvents LigneHaut As System.Windows.Shapes.Rectangle
    Friend WithEvents LigneBas As System.Windows.Shapes.Rectangle
    Friend WithEvents LayoutFicheEleveur As System.Windows.Controls.Grid
    Friend WithEvents mnuSandifeed As System.Windows.Controls.ScrollViewer
    Friend WithEvents StackVerticalMenu As System.Windows.Controls.StackPanel
    Friend WithEvents btnExploitation As System.Windows.Controls.Button
    Friend WithEvents stkExploitation As System.Windows.Controls.StackPanel
    Friend WithEvents btnFiche As System.Windows.Controls.Button
    Friend WithEvents btnProductions As System.Windows.Controls.Button
    Friend WithEvents btnCultures As System.Windows.Controls.Button
    Friend WithEvents btnAtelier As System.Windows.Controls.Button
    Friend WithEvents stkAtelier As System.Windows.Controls.StackPanel
    Friend WithEvents btnRation As System.Windows.Controls.Button
    Friend WithEvents btnEvremex As System.Windows.Controls.Button
    Friend WithEvents StackContent As System.Windows.Controls.Grid
    Friend WithEvents txtNomEleveur As System.Windows.Controls.TextBlock
    Friend WithEvents Rectangle2_Copy As System.Windows.Shapes.Rectangle
    Friend WithEvents grdExploitation As System.Windows.Controls.Grid
    Friend WithEvents tabcrtlExploitation As System.Windows.Controls.TabControl
    Friend WithEvents tabFiche As System.Windows.Controls.TabItem
    Friend WithEvents grdFiche As System.Windows.Controls.Grid
    Friend WithEvents txtNom As System.Windows.Controls.TextBox
    Friend WithEvents grdNonCommun As System.Windows.Controls.Grid
    Friend WithEvents txtPrenom As System.Windows.Controls.TextBox
    Friend WithEvents lblasterisqueNomExploitation As System.Windows.Controls.TextBlock
    Friend WithEvents txtExploitation As System.Windows.Controls.TextBox
    Friend WithEvents grdCanope As System.Windows.Controls.Grid
    Friend WithEvents txtCodeSiret As System.Windows.Controls.TextBox
    Friend WithEvents txtCodeEDE As System.Windows.Controls.TextBox
    Friend WithEvents txtCodeHeracles As System.Windows.Controls.TextBox
    Friend WithEvents txtAdresse2 As System.Windows.Controls.TextBox
    Friend WithEvents lblPhase As System.Windows.Controls.TextBlock
    Friend WithEvents cboPhase As System.Windows.Controls.ComboBox
    Friend WithEvents tabcrtlCriteres As System.Windows.Controls.TabControl
    Friend WithEvents tabDonneesTechniques As System.Windows.Controls.TabItem
    Friend WithEvents dgCriteresTechniques As System.Windows.Controls.DataGrid
    ''' <summary>
    ''' This template column and the next one are fields of their own, so code can reach them
    ''' directly without looking them up in the DataGrid columns.
    ''' </summary>
    Friend WithEvents ValeurCritereProductionColumn As System.Windows.Controls.DataGridTemplateColumn
    Friend WithEvents ValeurCritereProductionReferenceColumn As System.Windows.Controls.DataGridTemplateColumn
    Friend WithEvents tabDonneesEconomiques As System.Windows.Controls.TabItem
    Friend WithEvents dgCriteresEconomiques As System.Windows.Controls.DataGrid
    Friend WithEvents tabCriteresElevage As System.Windows.Controls.TabItem
    Friend WithEvents dgCriteresElevage As System.Windows.Controls.DataGrid
    ''' <summary>
    ''' Like the technical criteria columns, this value column and its reference column are kept as
    ''' fields for direct access.
    ''' </summary>
    Friend WithEvents ValeurCritereElevageColumn As System.Windows.Controls.DataGridTemplateColumn
    Friend WithEvents ValeurCritereElevageRef As System.Windows.Controls.DataGridTemplateColumn
    Friend WithEvents btnOK As System.Windows.Controls.Button
    Friend WithEvents tabRations As System.Windows.Controls.TabItem
    Friend WithEvents grdRations As System.Windows.Controls.Grid
    ''' <summary>
    ''' This ListeCalculs instance is distinct from ucListeCalculs, so each instance raises and
    ''' handles its own events.
    ''' </summary>
    Friend WithEvents ucListeCalculsAtelier As ListeCalculs
    Friend WithEvents tabEpuisettes As System.Windows.Controls.TabItem
    Friend WithEvents grdEpuisettes As System.Windows.Controls.Grid
    Friend WithEvents lvEpuisettes As System.Windows.Controls.ListView
    Friend WithEvents stcChoixGraphes As System.Windows.Controls.StackPanel
    Friend WithEvents grdChoixGraphes As System.Windows.Controls.GroupBox
    Friend WithEvents lvGraphes As System.Windows.Controls.ListView
    Friend WithEvents chkGrapheLait As System.Windows.Controls.CheckBox
    Friend WithEvents chkGrapheTB As System.Windows.Controls.CheckBox
    Friend WithEvents chkGrapheCellules As System.Windows.Controls.CheckBox
    Friend WithEvents chkGrapheEfficatite As System.Windows.Controls.CheckBox
    Friend WithEvents stcChoixTypeEpuisette As System.Windows.Controls.StackPanel
    Friend WithEvents grdChoixTypeEpuisette As System.Windows.Controls.GroupBox
    Friend WithEvents lvTypeEpuisette As System.Windows.Controls.ListView
    Friend WithEvents optBroutardRepousses As System.Windows.Controls.RadioButton
    Friend WithEvents optJB As System.Windows.Controls.RadioButton
    Friend WithEvents optGenissesPrim As System.Windows.Controls.RadioButton
    Friend WithEvents txtAucuneEpuisette As System.Windows.Controls.TextBlock
    Friend WithEvents tabITK As System.Windows.Controls.TabItem
    Friend WithEvents grdITK As System.Windows.Controls.Grid
    Friend WithEvents txtAucunITK As System.Windows.Controls.TextBlock
    Friend WithEvents lvITK As System.Windows.Controls.ListView
    Friend WithEvents txtDescriptionITK As System.Windows.Controls.TextBox
    Friend WithEvents stpChoixTypeITK As System.Windows.Controls.StackPanel
    Friend WithEvents grdChoixTypeITK As System.Windows.Controls.GroupBox
    Friend WithEvents lvCheckBoxITK As System.Windows.Controls.ListView
    Friend WithEvents optITKJB As System.Windows.Controls.RadioButton
    Friend WithEvents optITKGenisses As System.Windows.Controls.RadioButton
    Friend WithEvents optITKVaches As System.Windows.Controls.RadioButton
    Friend WithEvents optITKGenissesPrim As System.Windows.Controls.RadioButton
    Friend WithEvents optITKBR As System.Windows.Controls.RadioButton
    Friend WithEvents stpChoixRace As System.Windows.Controls.StackPanel
    Friend WithEvents grdChoixRace As System.Windows.Controls.GroupBox
    Friend WithEvents lvRaceITK As System.Windows.Controls.ListView
    Friend WithEvents optRaceLaitiere As System.Windows.Controls.RadioButton
    Friend WithEvents optRaceAViande As System.Windows.Controls.RadioButton
    Friend WithEvents tabEvremex As System.Windows.Controls.TabItem
    Friend WithEvents grdEvremexAtelier As System.Windows.Controls.Grid
    Friend WithEvents txtAucunEvremex As System.Windows.Controls.TextBlock
    Friend WithEvents lvEvremex As System.Windows.Controls.ListView
    Friend WithEvents grdCalculs As System.Windows.Controls.Grid
    ''' <summary>
    ''' This is a separate ListeCalculs instance from ucListeCalculsAtelier, so its state and events
    ''' are not shared with that one.
    ''' </summary>
    Friend WithEvents ucListeCalculs As ListeCalculs
    Friend WithEvents grdEvremex As System.Windows.Controls.Grid
    Friend WithEvents Rectangle1_Copy As System.Windows.Shapes.Rectangle
    ''' <summary>
    ''' Being WithEvents, any Handles clause on this BandeauButtons follows the instance held in
    ''' this field.
    ''' </summary>
    Friend WithEvents ucBandeauButtons As BandeauButtons
    Friend WithEvents grdSaisieEnvironnement As System.Windows.Controls.Grid
    Friend WithEvents UnenabledBorderSaisieEnvironnement As System.Windows.Controls.Border
    ''' <summary>
    ''' Being WithEvents, any Handles clauses for this control attach to whichever
    ''' SaisieEnvironnement instance is stored here.
    ''' </summary>
    Friend WithEvents ucSaisieEnvironnement As SaisieEnvironnement
    Friend WithEvents grdSaisiePotentiel As System.Windows.Controls.Grid
    Friend WithEvents UnenabledBorderSaisiePotentiel As System.Windows.Controls.Border
    ''' <summary>
    ''' Being WithEvents, any Handles clauses for this control attach to whichever SaisiePotentiel
    ''' instance is stored here.
    ''' </summary>
    Friend WithEvents ucSaisiePotentiel As SaisiePotentiel

    ''' <summary>
    ''' Starts False for each new page instance and marks whether the XAML content has already been
    ''' loaded, so that loading runs only once.
    ''' </summary>
    Private _contentLoaded As Boolean

End Class
