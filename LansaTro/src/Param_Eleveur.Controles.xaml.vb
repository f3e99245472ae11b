' Declares the page's named WPF controls as fields: address and contact inputs, status check
' boxes, lists and grids for production data, and selectors for production, race, level and ration
' type. Each field is Friend and WithEvents, so any code in the assembly can reach it, and other
' parts of this partial class can attach handlers with Handles clauses. The CA1823 suppression on
' each field stops code analysis from flagging fields that no code in this part reads. The class
' holds no logic; it only exposes the controls.
Partial Public Class Param_Eleveur
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' The SuppressMessage attribute only affects static analysis, never runtime behaviour.
    ''' WithEvents turns each field into a property, so assigning a different TextBox moves every
    ''' Handles handler from the old instance to the new one.
    ''' </summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents txtAdresse1 As System.Windows.Controls.TextBox
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents txtAdresse3 As System.Windows.Controls.TextBox
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents txtCodePostal As System.Windows.Controls.TextBox
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents txtVille As System.Windows.Controls.TextBox
    
    ''' <summary>
    ''' Reading SelectedItem gives Nothing and SelectedIndex gives -1 while no country is chosen, so
    ''' any code that reads the choice must cover that case.
    ''' </summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents cboPays As System.Windows.Controls.ComboBox
    
    ''' <summary>
    ''' A TextBlock displays text but takes no keyboard input, so this label cannot be edited by the
    ''' user.
    ''' </summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents lblasterisquePays As System.Windows.Controls.TextBlock
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents lblRegion As System.Windows.Controls.TextBlock
    
    ''' <summary>
    ''' Like the country box, this combo reports SelectedIndex -1 when empty; clearing its
    ''' ItemsSource also resets the selection.
    ''' </summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents cboRegion As System.Windows.Controls.ComboBox
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents lblasterisqueRegion As System.Windows.Controls.TextBlock
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents txtTelephone As System.Windows.Controls.TextBox
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents txtFax As System.Windows.Controls.TextBox
    
    ''' <summary>
    ''' IsChecked is a Nullable(Of Boolean); it is Nothing only when IsThreeState is enabled and the
    ''' box is in its indeterminate state, so compare it with True rather than casting it.
    ''' </summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents chkProspect As System.Windows.Controls.CheckBox
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents txtEmail As System.Windows.Controls.TextBox
    
    ''' <summary>
    ''' Shares the nullable IsChecked rule described for chkProspect.
    ''' </summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents chkProjetData As System.Windows.Controls.CheckBox
    
    ''' <summary>
    ''' Shares the same nullable IsChecked rule.
    ''' </summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents chkInactif As System.Windows.Controls.CheckBox
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents lblasterisqueNom As System.Windows.Controls.TextBlock
    
    ''' <summary>
    ''' A TabItem's content is created once and kept while the user switches tabs, so values typed
    ''' in its controls survive a tab change.
    ''' </summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents tabProductions As System.Windows.Controls.TabItem
    
    ''' <summary>
    ''' TabControl raises SelectionChanged, a routed event that bubbles. SelectionChanged from any
    ''' ComboBox or DataGrid placed inside it also reaches a handler on this control, so such a
    ''' handler should check e.OriginalSource before acting.
    ''' </summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents tabcrtlProduction As System.Windows.Controls.TabControl
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents tabProdSystemes As System.Windows.Controls.TabItem
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents grdSystemes As System.Windows.Controls.Grid
    
    ''' <summary>
    ''' DataGrid creates its columns automatically from the ItemsSource item type unless
    ''' AutoGenerateColumns is turned off, so changing the bound type can change the visible
    ''' columns.
    ''' </summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents lvSystemes As System.Windows.Controls.DataGrid
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents tabProdAteliers As System.Windows.Controls.TabItem
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents grdProdAtelier As System.Windows.Controls.Grid
    
    ''' <summary>
    ''' Follows the same automatic-column rule as lvSystemes; edits in the grid are committed to the
    ''' bound item only when the row edit ends.
    ''' </summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents lvAteliers As System.Windows.Controls.DataGrid
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents tabProdProductions As System.Windows.Controls.TabItem
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents grdProduction As System.Windows.Controls.Grid
    
    ''' <summary>
    ''' Follows the same DataGrid behaviour as lvSystemes and lvAteliers.
    ''' </summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents lvProductions As System.Windows.Controls.DataGrid
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents tabProdRaces As System.Windows.Controls.TabItem
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents grdRace As System.Windows.Controls.Grid
    
    ''' <summary>
    ''' Follows the same DataGrid behaviour as the other production grids.
    ''' </summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents lvProdRace As System.Windows.Controls.DataGrid
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents tabCultures As System.Windows.Controls.TabItem
    
    ''' <summary>
    ''' This second TabControl also receives bubbled SelectionChanged events, as noted for
    ''' tabcrtlProduction.
    ''' </summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents tabcrtlCultures As System.Windows.Controls.TabControl
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents tabSurface As System.Windows.Controls.TabItem
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents grdSurface As System.Windows.Controls.Grid
    
    ''' <summary>
    ''' Text is always a String, never a number; a value such as "12,5" has to be parsed with the
    ''' intended culture before it is used as an area.
    ''' </summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents txtSAU As System.Windows.Controls.TextBox
    
    ''' <summary>
    ''' A ListView, unlike the DataGrid fields, has no automatic columns; what it shows depends on
    ''' its View or item template.
    ''' </summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents lvAssolement As System.Windows.Controls.ListView
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents tabStock As System.Windows.Controls.TabItem
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents grdStock As System.Windows.Controls.Grid
    
    ''' <summary>
    ''' A TextBox does no date checking of its own, so any entry, including an empty string, reaches
    ''' code that reads Text unchanged.
    ''' </summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents txtDateStock As System.Windows.Controls.TextBox
    
    ''' <summary>
    ''' Follows the ListView rule described for lvAssolement.
    ''' </summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents lvStocks As System.Windows.Controls.ListView
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents grdAtelier As System.Windows.Controls.Grid
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents lblNomAtelier As System.Windows.Controls.TextBlock
    
    ''' <summary>
    ''' Despite the txt prefix, this is a TextBlock, so the atelier name shown here is display-only
    ''' and cannot be typed into.
    ''' </summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents txtNomAtelier As System.Windows.Controls.TextBlock
    
    ''' <summary>
    ''' A third TabControl; its SelectionChanged handler faces the same bubbling from inner
    ''' selectors.
    ''' </summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents tabcrtlAtelier As System.Windows.Controls.TabControl
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents tabParametres As System.Windows.Controls.TabItem
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents grdParametres As System.Windows.Controls.Grid
    
    ''' <summary>
    ''' Another auto-columned DataGrid; setting IsReadOnly on it would block the cell edits that the
    ''' production grids allow.
    ''' </summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents dgParametres As System.Windows.Controls.DataGrid
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents tabCriteres As System.Windows.Controls.TabItem
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents grdCriteres As System.Windows.Controls.Grid
    
    ''' <summary>
    ''' A StackPanel lays its children out in one line and never wraps them, so extra combos added
    ''' here may be clipped on a narrow page.
    ''' </summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents stkMenuProduction As System.Windows.Controls.StackPanel
    
    ''' <summary>
    ''' Reports SelectedIndex -1 while nothing is chosen; its SelectionChanged bubbles to the
    ''' enclosing TabControl as described for tabcrtlProduction.
    ''' </summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents cboProduction As System.Windows.Controls.ComboBox
    
    ''' <summary>
    ''' Has the same empty-selection and bubbling behaviour as cboProduction; replacing its items
    ''' while an item is selected raises SelectionChanged again.
    ''' </summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents cboRace As System.Windows.Controls.ComboBox
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents lblNiveau As System.Windows.Controls.TextBlock
    
    ''' <summary>
    ''' Follows the ComboBox selection rules given for cboProduction.
    ''' </summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents cboNiveau As System.Windows.Controls.ComboBox
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents lblTypeRation As System.Windows.Controls.TextBlock
    
    ''' <summary>
    ''' Follows the same ComboBox rules, including SelectionChanged bubbling to any enclosing
    ''' TabControl.
    ''' </summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents cboTypeRation As System.Windows.Controls.ComboBox

End Class
