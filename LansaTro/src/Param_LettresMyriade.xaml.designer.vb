Option Strict On
Option Explicit On


'''<summary>
'''Param_LettresMyriade
'''</summary>
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Param_LettresMyriade
    Inherits Global.System.Windows.Controls.Page
    Implements Global.System.Windows.Markup.IComponentConnector
    
    
    #ExternalSource("..\..\..\..\..\Presentation\Pages\Parametrage\Param_LettresMyriade.xaml",11)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents Page As Global.LansaTro.Param_LettresMyriade
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\..\..\Presentation\Pages\Parametrage\Param_LettresMyriade.xaml",50)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents txtbTitre As Global.System.Windows.Controls.TextBlock
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\..\..\Presentation\Pages\Parametrage\Param_LettresMyriade.xaml",62)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents LigneHaut As Global.System.Windows.Shapes.Rectangle
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\..\..\Presentation\Pages\Parametrage\Param_LettresMyriade.xaml",122)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents LigneBas As Global.System.Windows.Shapes.Rectangle
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\..\..\Presentation\Pages\Parametrage\Param_LettresMyriade.xaml",135)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents ucBandeauButtons As Global.LansaTro.BandeauButtons
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\..\..\Presentation\Pages\Parametrage\Param_LettresMyriade.xaml",142)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents grdLettres As Global.System.Windows.Controls.Grid
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\..\..\Presentation\Pages\Parametrage\Param_LettresMyriade.xaml",148)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents dgLettres As Global.System.Windows.Controls.DataGrid
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\..\..\Presentation\Pages\Parametrage\Param_LettresMyriade.xaml",200)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents txtNom As Global.System.Windows.Controls.DataGridTextColumn
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\..\..\Presentation\Pages\Parametrage\Param_LettresMyriade.xaml",204)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents cboCategorie As Global.System.Windows.Controls.DataGridComboBoxColumn
    
    #End ExternalSource
    
    Private _contentLoaded As Boolean
    
    '''<summary>
    '''InitializeComponent
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements Global.System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As Global.System.Uri = New Global.System.Uri("/Caltalin;component/presentation/pages/parametrage/param_lettresmyriade.xaml", Global.System.UriKind.Relative)
        
        #ExternalSource("..\..\..\..\..\Presentation\Pages\Parametrage\Param_LettresMyriade.xaml",1)
        Global.System.Windows.Application.LoadComponent(Me, resourceLocater)
        
        #End ExternalSource
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend Function _CreateDelegate(ByVal delegateType As Global.System.Type, ByVal handler As String) As Global.System.Delegate
        Return Global.System.Delegate.CreateDelegate(delegateType, Me, handler)
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1033:InterfaceMethodsShouldBeCallableByChildTypes"),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity"),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1800:DoNotCastUnnecessarily")>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Global.System.Object) Implements Global.System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.Page = CType(target,Global.LansaTro.Param_LettresMyriade)
            Return
        End If
        If (connectionId = 2) Then
            Me.txtbTitre = CType(target,Global.System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 3) Then
            Me.LigneHaut = CType(target,Global.System.Windows.Shapes.Rectangle)
            Return
        End If
        If (connectionId = 4) Then
            Me.LigneBas = CType(target,Global.System.Windows.Shapes.Rectangle)
            Return
        End If
        If (connectionId = 5) Then
            Me.ucBandeauButtons = CType(target,Global.LansaTro.BandeauButtons)
            Return
        End If
        If (connectionId = 6) Then
            Me.grdLettres = CType(target,Global.System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 7) Then
            Me.dgLettres = CType(target,Global.System.Windows.Controls.DataGrid)
            Return
        End If
        If (connectionId = 8) Then
            Me.txtNom = CType(target,Global.System.Windows.Controls.DataGridTextColumn)
            Return
        End If
        If (connectionId = 9) Then
            Me.cboCategorie = CType(target,Global.System.Windows.Controls.DataGridComboBoxColumn)
            Return
        End If
        Me._contentLoaded = true
    End Sub
End Class
