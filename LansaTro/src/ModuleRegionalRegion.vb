' Maps a MODULE_REGIONAL_REGION row, keyed by the pair of module and region codes, as a node in a
' tree of IModuleRegionalElement items. The module column is also the foreign key behind
' ModuleRegionalX, which LINQ to SQL fills through an EntityRef. ChildrenVisibility depends on
' both Children and the inherited Etat. Anything that changes either one must raise a notification
' for ChildrenVisibility, through the Children setter or through UpdateChildren. Clone copies both
' of them, so a copy's children and state are separate objects.
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.Windows

<System.Data.Linq.Mapping.Table(Name:="MODULE_REGIONAL_REGION")> _
Public Class ModuleRegionalRegion
    Inherits SelectableItem
    Implements IModuleRegionalElement

    ''' <summary>
    ''' The explicit interface members forward to the class's own Init and VerifierDisponibilite, so
    ''' calls through the interface and through the class reach the same code.
    ''' </summary>
    Private Sub IModuleRegionalElement_Init(ByVal listeCodesUtilise As List(Of Integer)) Implements IModuleRegionalElement.Init
        Init(listeCodesUtilise)
    End Sub

    Private Function IModuleRegionalElement_VerifierDisponibilite(ByVal listeModulesDispoByPresentations As List(Of Integer), ByVal EditionPossible As Boolean) As Boolean Implements IModuleRegionalElement.VerifierDisponibilite
        Return VerifierDisponibilite(listeModulesDispoByPresentations, EditionPossible)
    End Function

    Public Sub New()
        MyBase.New()
    End Sub

    Private _Code_module_regional As Integer

    <Column(Storage:="_Code_module_regional", IsPrimaryKey:=True)> _
    Public Property Code_module_regional() As Integer Implements IModuleRegionalElement.Code_module_regional
        Get
            Return _Code_module_regional
        End Get
        Set(ByVal value As Integer)
            If Not FunctionsApplication.IsEquals(_Code_module_regional, value) Then
                _Code_module_regional = value
                OnPropertyChanged("Code_module_regional")
            End If
        End Set
    End Property

    Public Overrides ReadOnly Property Code() As Integer
        Get
            Return Code_module_regional
        End Get
    End Property

    Private _Code_region As Integer
    ''' <summary>
    ''' This is the second half of the composite key: a row is identified only by this value
    ''' together with Code_module_regional.
    ''' </summary>
    <Column(Storage:="_Code_region", IsPrimaryKey:=True)> _
    Public Property Code_region() As Integer
        Get
            Return Me._Code_region
        End Get
        Set(ByVal value As Integer)
            If Not FunctionsApplication.IsEquals(_Code_region, value) Then
                _Code_region = value
                OnPropertyChanged("Code_region")
            End If
        End Set
    End Property

    Private _ModuleRegionalX As EntityRef(Of ModuleRegional)
    <Association(Storage:="_ModuleRegionalX", ThisKey:="Code_module_regional")> _
    Public Property ModuleRegionalX() As ModuleRegional Implements IModuleRegionalElement.ModuleRegionalX
        Get
            Return _ModuleRegionalX.Entity
        End Get
        Set(ByVal value As ModuleRegional)
            If Not IsNothing(value) Then
                Me._Code_module_regional = value.Code_module_regional
            End If
            _ModuleRegionalX.Entity = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as False rather than Nothing, so a newly built instance reads as active before any
    ''' value is loaded.
    ''' </summary>
    Private _Inactif As Boolean? = False
    <Column(Storage:="_Inactif")> _
    Public Property Inactif() As Boolean?
        Get
            Return Me._Inactif
        End Get
        Set(ByVal value As Boolean?)

            If Not FunctionsApplication.IsEquals(_Inactif, value) Then
                _Inactif = value
                OnPropertyChanged("Inactif")
            End If

        End Set
    End Property

    Private _Date_application As Date?
    <Column(Storage:="_Date_application", CanBeNull:=True)> _
    Public Property Date_application() As Date? Implements IModuleRegionalElement.Date_application
        Get
            Return _Date_application
        End Get
        Set(ByVal value As Date?)
            If Not FunctionsApplication.IsEquals(_Date_application, value) Then
                _Date_application = value
                OnPropertyChanged("Date_application")
            End If
        End Set
    End Property

    Private _Statut As Byte?
    <Column(Storage:="_Statut")> _
    Public Property Statut() As Byte? Implements IModuleRegionalElement.Statut
        Get
            Return _Statut
        End Get
        Set(ByVal value As Byte?)
            _Statut = value
        End Set
    End Property

    Private Property IModuleRegionalElement_Etat As Etat Implements IModuleRegionalElement.Etat
        Get
            Return Me.Etat
        End Get
        Set(ByVal value As Etat)
            Me.Etat = value
        End Set
    End Property

    Public Overrides Function Clone() As Object
        ' MemberwiseClone alone would leave the copy pointing at the same Children list and Etat
        ' object, so selecting or editing one would change the other.
        Dim t = CType(MyBase.MemberwiseClone(), ModuleRegionalRegion)
        t.Children = FunctionsApplication.CloneListe(Of IModuleRegionalElement)(Children)
        t.Etat = CType(Me.Etat.Clone, Etat)
        Return t
    End Function

    Private _children As List(Of IModuleRegionalElement)

    Public Property Children As List(Of IModuleRegionalElement) Implements IModuleRegionalElement.Children
        Get
            Return _children
        End Get
        Set(ByVal value As List(Of IModuleRegionalElement))
            ' ChildrenVisibility is derived from this list, so it is announced together with
            ' Children.
            _children = value
            OnPropertyChanged("Children")
            OnPropertyChanged("ChildrenVisibility")
        End Set
    End Property

    ''' <summary>
    ''' Needed when the list is changed in place or the selection state changes, because neither
    ''' change passes through the Children setter.
    ''' </summary>
    Public Sub UpdateChildren() Implements IModuleRegionalElement.UpdateChildren
        OnPropertyChanged("ChildrenVisibility")
    End Sub

    Public ReadOnly Property ChildrenVisibility As Visibility
        Get
            ' Visible only for a selected item that has at least one child. For example, three
            ' children with EstSelectionne false give Collapsed, and so does a selected item whose
            ' list is Nothing or empty.
            If Not IsNothing(Children) AndAlso Children.Count > 0 Then

                If Etat.EstSelectionne Then
                    Return Visibility.Visible
                Else
                    Return Visibility.Collapsed
                End If

            Else
                Return Visibility.Collapsed
            End If
        End Get

    End Property


End Class
