Imports System.ComponentModel
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.Windows

''' <summary>
''' Maps to the MODULE_REGIONAL_TECHNICIEN table through LINQ to SQL. Three columns are marked
''' IsPrimaryKey, so a row is identified by module, technician and region together.
''' </summary>
<Table(Name:="MODULE_REGIONAL_TECHNICIEN")>
Public Class ModuleRegionalTechnicien
    Inherits SelectableItem
    Implements IModuleRegionalElement

    Private _Code_module_regional As Integer
    <Column(Storage:="_Code_module_regional", IsPrimaryKey:=True)>
    Public Property Code_module_regional() As Integer Implements IModuleRegionalElement.Code_module_regional
        Get
            Return Me._Code_module_regional
        End Get
        Set(ByVal value As Integer)
            ' Change notification is raised only when FunctionsApplication.IsEquals reports a
            ' different value, so assigning the same code again does not fire PropertyChanged.
            If FunctionsApplication.IsEquals(Me._Code_module_regional, value) = False Then
                Me._Code_module_regional = value
                Me.OnPropertyChanged("Code_module_regional")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Base-class code that reads Code identifies this item by its regional module code, not by the
    ''' technician or region.
    ''' </summary>
    Public Overrides ReadOnly Property Code() As Integer
        Get
            Return Me.Code_module_regional
        End Get
    End Property

    Public Sub UpdateChildren() Implements IModuleRegionalElement.UpdateChildren

    End Sub

    Private _Code_technicien As Integer
    <Column(Storage:="_Code_technicien", IsPrimaryKey:=True)>
    Public Property Code_technicien() As Integer
        Get
            Return Me._Code_technicien
        End Get
        Set(ByVal value As Integer)
            If FunctionsApplication.IsEquals(Me._Code_technicien, value) = False Then
                Me._Code_technicien = value
                Me.OnPropertyChanged("Code_technicien")
            End If
        End Set
    End Property

    Private _Code_region As Integer
    <Column(Storage:="_Code_region", IsPrimaryKey:=True)>
    Public Property Code_region() As Integer
        Get
            Return Me._Code_region
        End Get
        Set(ByVal value As Integer)
            If FunctionsApplication.IsEquals(Me._Code_region, value) = False Then
                Me._Code_region = value
                Me.OnPropertyChanged("Code_region")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A new instance starts with Inactif set to False rather than Nothing.
    ''' </summary>
    Private _Inactif As Boolean? = False
    <Column(Storage:="_Inactif")>
    Public Property Inactif() As Boolean?
        Get
            Return Me._Inactif
        End Get
        Set(ByVal value As Boolean?)
            If FunctionsApplication.IsEquals(Me._Inactif, value) = False Then
                Me._Inactif = value
                Me.OnPropertyChanged("Inactif")
            End If
        End Set
    End Property

    Private _ModuleRegionalX As EntityRef(Of ModuleRegional)
    ''' <summary>
    ''' The association is keyed on Code_module_regional, so the loaded ModuleRegional is the one
    ''' whose code matches this row's module code.
    ''' </summary>
    <Association(Storage:="_ModuleRegionalX", ThisKey:="Code_module_regional")>
    Public Property ModuleRegionalX As ModuleRegional Implements IModuleRegionalElement.ModuleRegionalX
        Get
            Return Me._ModuleRegionalX.Entity
        End Get
        Set(ByVal value As ModuleRegional)
            ' The key field is written directly, so the Code_module_regional setter is bypassed
            ' and no PropertyChanged is raised for it. Assigning Nothing leaves the previous code
            ' in place and only clears the entity.
            If IsNothing(value) = False Then
                Me._Code_module_regional = value.Code_module_regional
            End If
            Me._ModuleRegionalX.Entity = value
        End Set
    End Property


    Private _Date_application As Nullable(Of DateTime)
    <Column(Storage:="_Date_application", CanBeNull:=True)>
    Public Property Date_application() As Nullable(Of DateTime) Implements IModuleRegionalElement.Date_application
        Get
            Return Me._Date_application
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            If FunctionsApplication.IsEquals(Me._Date_application, value) = False Then
                Me._Date_application = value
                Me.OnPropertyChanged("Date_application")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Children has no Column attribute, so it is held only in memory and never loaded from or
    ''' saved to the table.
    ''' </summary>
    Private _children As List(Of IModuleRegionalElement)
    Public Property Children() As List(Of IModuleRegionalElement) Implements IModuleRegionalElement.Children
        Get
            Return Me._children
        End Get
        Set(ByVal value As List(Of IModuleRegionalElement))
            ' Unlike the column setters, this always raises Children, even when the same list is
            ' assigned again.
            Me._children = value
            Me.OnPropertyChanged("Children")
        End Set
    End Property


    ''' <summary>
    ''' Storage names _Statut, the backing field VB generates for this auto-property, so LINQ to SQL
    ''' reads and writes that field directly.
    ''' </summary>
    <Column(Storage:="_Statut")>
    Public Property Statut() As System.Nullable(Of Byte) Implements IModuleRegionalElement.Statut

    ''' <summary>
    ''' Init, VerifierDisponibilite and Etat are implemented privately and forward to the inherited
    ''' members, so callers using IModuleRegionalElement get the SelectableItem behaviour.
    ''' </summary>
    Private Sub InitElement(listeCodesUtilise As List(Of Integer)) Implements IModuleRegionalElement.Init
        Init(listeCodesUtilise)
    End Sub

    Private Function VerifierDisponibiliteElement(listeModulesDispoByPresentations As List(Of Integer), EditionPossible As Boolean) As Boolean Implements IModuleRegionalElement.VerifierDisponibilite
        Return VerifierDisponibilite(listeModulesDispoByPresentations, EditionPossible)
    End Function

    Private Property EtatElement() As Etat Implements IModuleRegionalElement.Etat
        Get
            Return Me.Etat
        End Get
        Set(ByVal value As Etat)
            Me.Etat = value
        End Set
    End Property


    Public Overrides Function Clone() As Object
        ' MemberwiseClone makes a shallow copy, so reference fields such as the Children list are
        ' shared with the original.
        Dim m As ModuleRegionalTechnicien = MyBase.MemberwiseClone

        ' Etat is cloned separately so that selecting or deselecting the copy does not change the
        ' original's state.
        m.Etat = Me.Etat.Clone

        Return m

    End Function

    Public ReadOnly Property ChildrenVisibility() As Visibility
        Get

            ' The result is Visible only when the Children list is non-empty and the item is
            ' selected. For example, three children with EstSelectionne False gives Collapsed, and
            ' a null list gives Collapsed regardless of selection.
            If IsNothing(Me.Children) = False AndAlso Me.Children.Count > 0 Then

                If Me.Etat.EstSelectionne Then
                    Return Visibility.Visible
                Else
                    Return Visibility.Collapsed
                End If
            End If

            Return Visibility.Collapsed
        End Get

    End Property


End Class
