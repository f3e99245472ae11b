Option Strict On
Option Explicit On


<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Param_tonnage
    Inherits System.Windows.Controls.Page
    Implements Global.System.Windows.Markup.IComponentConnector
    
    '''<summary>
    '''grid Control.
    '''</summary>
    Friend WithEvents grid As Global.System.Windows.Controls.Grid
    
    '''<summary>
    '''txtbTitre Control.
    '''</summary>
    Friend WithEvents txtbTitre As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''LigneHaut Control.
    '''</summary>
    Friend WithEvents LigneHaut As Global.System.Windows.Shapes.Rectangle
    
    '''<summary>
    '''LigneBas Control.
    '''</summary>
    Friend WithEvents LigneBas As Global.System.Windows.Shapes.Rectangle
    
    '''<summary>
    '''grdListe Control.
    '''</summary>
    Friend WithEvents grdListe As Global.System.Windows.Controls.Grid
    
    '''<summary>
    '''lvTonnage Control.
    '''</summary>
    Friend WithEvents lvTonnage As Global.System.Windows.Controls.ListView
    
    '''<summary>
    '''grdFiche Control.
    '''</summary>
    Friend WithEvents grdFiche As Global.System.Windows.Controls.Grid
    
    '''<summary>
    '''txtNom Control.
    '''</summary>
    Friend WithEvents txtNom As Global.System.Windows.Controls.TextBox
    
    '''<summary>
    '''lblasterisqueNom Control.
    '''</summary>
    Friend WithEvents lblasterisqueNom As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''ChkAffiche Control.
    '''</summary>
    Friend WithEvents ChkAffiche As Global.System.Windows.Controls.CheckBox
    
    '''<summary>
    '''txtMini Control.
    '''</summary>
    Friend WithEvents txtMini As Global.System.Windows.Controls.TextBox
    
    '''<summary>
    '''lblasterisqueMini Control.
    '''</summary>
    Friend WithEvents lblasterisqueMini As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''txtMaxi Control.
    '''</summary>
    Friend WithEvents txtMaxi As Global.System.Windows.Controls.TextBox
    
    '''<summary>
    '''lblasterisqueMaxi Control.
    '''</summary>
    Friend WithEvents lblasterisqueMaxi As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''txtCout Control.
    '''</summary>
    Friend WithEvents txtCout As Global.System.Windows.Controls.TextBox
    
    '''<summary>
    '''lblasterisqueCout Control.
    '''</summary>
    Friend WithEvents lblasterisqueCout As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''ucBandeauButtons Control.
    '''</summary>
    Friend WithEvents ucBandeauButtons As Global.LansaTro.BandeauButtons
    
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
        Dim resourceLocater As System.Uri = New System.Uri("/Caltalin;component/modulemineralalacarte/view/page/param_tonnage.xaml", System.UriKind.Relative)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend Function _CreateDelegate(ByVal delegateType As System.Type, ByVal handler As String) As System.[Delegate]
        Return System.[Delegate].CreateDelegate(delegateType, Me, handler)
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1033:InterfaceMethodsShouldBeCallableByChildTypes"),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity"),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1800:DoNotCastUnnecessarily")>  _
    Sub System_Windows_Markup_IComponentConnector_Connect(ByVal connectionId As Integer, ByVal target As Object) Implements Global.System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.grid = CType(target,Global.System.Windows.Controls.Grid)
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
            Me.grdListe = CType(target,Global.System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 6) Then
            Me.lvTonnage = CType(target,Global.System.Windows.Controls.ListView)
            Return
        End If
        If (connectionId = 7) Then
            Me.grdFiche = CType(target,Global.System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 8) Then
            Me.txtNom = CType(target,Global.System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 9) Then
            Me.lblasterisqueNom = CType(target,Global.System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 10) Then
            Me.ChkAffiche = CType(target,Global.System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 11) Then
            Me.txtMini = CType(target,Global.System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 12) Then
            Me.lblasterisqueMini = CType(target,Global.System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 13) Then
            Me.txtMaxi = CType(target,Global.System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 14) Then
            Me.lblasterisqueMaxi = CType(target,Global.System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 15) Then
            Me.txtCout = CType(target,Global.System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 16) Then
            Me.lblasterisqueCout = CType(target,Global.System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 17) Then
            Me.ucBandeauButtons = CType(target,Global.LansaTro.BandeauButtons)
            Return
        End If
        Me._contentLoaded = true
    End Sub
    
End Class
