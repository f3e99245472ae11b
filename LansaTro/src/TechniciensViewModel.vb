' Builds check-box tree models of technicians for a tree view and reads back which technicians end
' up ticked. Each shared loader builds a root node named "Techniciens" with code -1, adds region
' nodes or technician leaves as children, and then calls Initialize. Initialize links each child
' to its parent, and the upward check propagation depends on those links. Setting IsChecked pushes
' a definite value down to all descendants and then asks each parent to recompute its own state. A
' parent whose children disagree becomes Nothing, which a tree view can show as a partial tick.
' RenvoieListeTechniciens walks the returned list to collect the ticked technicians.
Imports System.ComponentModel

Public Class TechniciensViewModel
    Implements INotifyPropertyChanged

#Region "Fields"


    ''' <summary>
    ''' Nullable so that a parent can be Nothing when its children are mixed; every node starts
    ''' unticked.
    ''' </summary>
    Private _isChecked As Boolean? = False
    ''' <summary>
    ''' Set only by Initialize; stays Nothing on the root, which ends upward propagation there.
    ''' </summary>
    Private _parent As TechniciensViewModel
    Private m_Children As List(Of TechniciensViewModel)
    Private m_IsInitiallySelected As Boolean
    Private m_Name As String
    Private m_Location As String
    Private m_Code As Integer
    Private m_IsTechnicien As Boolean

#End Region ' Fields

#Region "Public Shared Methods"

#Region "Méthodes de récupération des techniciens"

    ''' <summary>
    ''' Charge et renvoie tous les techniciens récupérés depuis la base de données, et les insère dans une List utilisée en modèle pour le treeview
    ''' </summary>
    ''' <returns>List de TechniciensViewModel</returns>
    ''' <remarks></remarks>
    Public Shared Function ChargeTousTechniciens(Optional ByVal paysEnCours As Boolean = False) As List(Of TechniciensViewModel)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod) 'écrit log
        ' The root is built with region False, so its IsTechnicien is True, like the technician
        ' leaves.
        Dim viewModel As New TechniciensViewModel("Techniciens", -1, "", False) With {.IsInitiallySelected = True}
        Dim listeRegions As List(Of Region)

        If paysEnCours Then
            listeRegions = RegionModel.GetListeElementsByPays(CODE_PAYS_BASE)
        Else
            listeRegions = RegionModel.GetListeElements(False)
        End If

        'Techniciens et regions 
        For Each regionX As Region In listeRegions
            ' Region nodes hold the region code in Code, while leaves hold technician codes, so
            ' IsTechnicien is what tells the two apart.
            Dim regionVM As TechniciensViewModel = New TechniciensViewModel(regionX.Nom, regionX.Code_region, "", True)
            ' The region code is copied into a local so the query compares against a plain integer
            ' rather than a member of the loop variable.
            Dim localCodeRegion As Integer = regionX.Code_region

            Dim lesTechniciensX = From tech In db.RegionTechnicien
                                  Where tech.Code_region = localCodeRegion _
                                  And tech.TechnicienX.Inactif <> True
                                  Order By tech.TechnicienX.Nom, tech.TechnicienX.Prenom
                                  Select tech.TechnicienX
            ' Re-sorts by Nom alone after the query's Nom, Prenom ordering. A technician linked to
            ' several regions appears under each of them.
            lesTechniciensX = lesTechniciensX.OrderBy(Function(x) x.Nom)

            For Each tec In lesTechniciensX
                regionVM.Children.Add(New TechniciensViewModel(tec.NomPrenom, tec.Code_technicien, "", False))
            Next
            viewModel.Children.Add(regionVM)
        Next
        ' Must run after all nodes are added; nodes added later would have no parent to notify.
        viewModel.Initialize()

        Return New List(Of TechniciensViewModel) From {viewModel}
    End Function

    ''' <summary>
    ''' Charge les techniciens de la région de base, et renvoie cela dans la List de TechnicienViewModel pour son exploitation dans la treeview
    ''' </summary>
    ''' <returns>List de TechniciensViewModel</returns>
    ''' <remarks></remarks>
    Public Shared Function ChargeTechinciensRegion() As List(Of TechniciensViewModel)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod) 'écrit log
        Dim viewModel As New TechniciensViewModel("Techniciens", -1, "", False) With {.IsInitiallySelected = True}
        ' Distinct keeps a technician linked more than once to the base region from appearing
        ' twice in this flat list of leaves.
        Dim lesTechniciens = From reg In db.RegionTechnicien
                             Where reg.Code_region = CODE_REGION_BASE _
                             And reg.TechnicienX.Inactif <> True
                            Select reg.TechnicienX Distinct
        lesTechniciens = lesTechniciens.OrderBy(Function(x) x.Nom)
        For Each tech In lesTechniciens
            viewModel.Children.Add(New TechniciensViewModel(tech.NomPrenom, tech.Code_technicien, "", False))
        Next
        viewModel.Initialize()

        Return New List(Of TechniciensViewModel) From {viewModel}
    End Function

    ''' <summary>
    ''' Charge la List de responsables nationaux et l'insère dans une List de TechniciensViewModel pour son exploitation dans la treeview
    ''' </summary>
    ''' <returns> List de TechniciensViewModel</returns>
    ''' <remarks></remarks>
    Public Shared Function ChargeResponsablesNationaux() As List(Of TechniciensViewModel)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod) 'écrit log
        Dim viewModel As New TechniciensViewModel("Techniciens", -1, "", False) With {.IsInitiallySelected = True}
        ' Pairs each country with its active responsible technician. One leaf is added per pair
        ' returned, with the country name as Location, so someone responsible for two countries
        ' appears twice.
        Dim result = (From ps In db.Pays, tech In db.Technicien _
                          Where ps.Code_technicien_responsable = tech.Code_technicien _
                          And tech.Inactif <> True
                          Order By tech.Nom, tech.Prenom
                          Select responsable = tech, pays = ps Distinct).OrderBy(Function(x) x.responsable.Nom)

        For Each res In result
            viewModel.Children.Add(New TechniciensViewModel(res.responsable.NomPrenom, res.responsable.Code_technicien, res.pays.Nom, False))
        Next
        viewModel.Initialize()
        Return New List(Of TechniciensViewModel) From {viewModel}
    End Function
#End Region 'Méthodes de récupération des techniciens

    ''' <summary>
    ''' Prend la list générée par treeview/tv pour une région/techniciens et renvoie une liste de tous les techniciens cochés (Where Is Checked = True etc )
    ''' </summary>
    ''' <param name="techModel"></param>
    ''' <returns>List de Technicien</returns>
    ''' <remarks></remarks>
    Public Shared Function RenvoieListeTechniciens(ByVal techModel As List(Of TechniciensViewModel)) As List(Of Technicien)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod) 'écrit log

        Dim listeSelectionTechs As New List(Of Technicien)

        ' techModel.First throws on an empty list, so callers must pass the list returned by one
        ' of the loaders.
        If techModel.First Is Nothing = False Then
            Dim frèreparentiste = techModel.First
            ' Only two levels are examined: children of the root, and the children of region
            ' nodes.
            For Each child In frèreparentiste.Children
                If child.IsTechnicien Then        'technicien unique
                    Dim unCode = child.Code
                    ' An IsChecked of Nothing fails this If just as False does, so partly ticked
                    ' nodes are not added here.
                    If child.IsChecked Then
                        ' FirstOrDefault adds Nothing to the list if no technician has this code.
                        listeSelectionTechs.Add(db.Technicien.Where(Function(tech) tech.Code_technicien = unCode).Select( _
                                                                    Function(tech) tech).FirstOrDefault())
                    End If
                Else                               ' région avec sous techniciens
                    ' Single throws unless exactly one technician matches the leaf's code.
                    listeSelectionTechs.AddRange(child.Children.Where(Function(childOfChild) childOfChild.IsChecked).Select( _
                                                                      Function(childOfChild) db.Technicien.Where(Function( _
                                                                          tech) tech.Code_technicien = childOfChild.Code).Select( _
                                                                      Function(tech) tech).Single()))
                End If
            Next
        End If

        Return listeSelectionTechs
    End Function


#End Region ' Public Shared Methods

#Region "Constructors"


    ''' <summary>
    ''' Leaves Children as Nothing. Initialize and VerifyCheckState enumerate Children, so a node
    ''' built this way cannot take part in the tree until Children is assigned.
    ''' </summary>
    Public Sub New()

    End Sub

    Private Sub New(ByVal name As String, ByVal code As Integer, Optional ByVal location As String = "", Optional ByVal region As Boolean = False)
        Me.Name = name
        Me.Location = location
        Me.Code = code
        Me.Children = New List(Of TechniciensViewModel)
        ' region True makes a grouping node; any other call gives a node treated as a technician.
        Me.IsTechnicien = Not region
    End Sub

    Private Sub Initialize()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod) 'écrit log
        For Each child In Children
            child._parent = Me
            ' Recursion sets the parent links at every depth, whichever loader built the tree.
            child.Initialize()
        Next
    End Sub

#End Region ' Constructors

#Region "Public Properties"

    Public Property Children As List(Of TechniciensViewModel)
        Get
            Return m_Children
        End Get
        Private Set(ByVal value As List(Of TechniciensViewModel))
            m_Children = value
        End Set
    End Property

    Public Property IsInitiallySelected As Boolean
        Get
            Return m_IsInitiallySelected
        End Get
        Private Set(ByVal value As Boolean)
            m_IsInitiallySelected = value
        End Set
    End Property

    Public Property Name As String
        Get
            Return m_Name
        End Get
        Private Set(ByVal value As String)
            m_Name = value
        End Set
    End Property

    Public Property Location As String
        Get
            Return m_Location
        End Get
        Private Set(ByVal value As String)
            m_Location = value
        End Set
    End Property

    Public Property Code As Integer
        Get
            Return m_Code
        End Get
        Private Set(ByVal value As Integer)
            m_Code = value
        End Set
    End Property

    Public Property IsTechnicien As Boolean
        Get
            Return m_IsTechnicien
        End Get
        Private Set(ByVal value As Boolean)
            m_IsTechnicien = value
        End Set
    End Property

    Public Property IsChecked As Boolean?
        Get
            Return _isChecked
        End Get

        Set(ByVal value As Boolean?)
            ' A user change both cascades downward and refreshes every ancestor.
            SetIsChecked(value, True, True)

        End Set
    End Property

    Private Sub SetIsChecked(ByVal value As Boolean?, ByVal updateChildren As Boolean, ByVal updateParent As Boolean)
        ' When either side is Nothing the comparison yields Nothing, which If treats as False.
        ' Setting Nothing twice therefore still runs the rest and raises the event again.
        If value = _isChecked Then
            Return
        End If
        _isChecked = value

        ' Nothing is never pushed down, so a parent that turns indeterminate keeps its children's
        ' individual ticks.
        If updateChildren AndAlso _isChecked.HasValue Then
            For Each child In Children
                ' updateParent is False so children do not each re-verify this node; it notifies
                ' its own parent once below.
                child.SetIsChecked(_isChecked, True, False)
            Next
        End If

        If updateParent AndAlso _parent IsNot Nothing Then
            ' The parent recomputes from all its children. Its own SetIsChecked then goes on
            ' upward, so the change climbs to the root.
            _parent.VerifyCheckState()
        End If

        OnPropertyChanged("IsChecked")
    End Sub


    ''' <summary>
    ''' Example: children True, True gives True; True, False gives Nothing. With no children the
    ''' state stays Nothing.
    ''' </summary>
    Private Sub VerifyCheckState()
        Dim state As Boolean? = Nothing
        For i As Integer = 0 To Children.Count - 1
            Dim current As Boolean? = Children(i).IsChecked
            If i = 0 Then
                state = current
            ElseIf Not Nullable.Equals(state, current) Then
                state = Nothing
                Exit For
            End If
        Next
        ' updateChildren is False so a computed state is not pushed back down over the children it
        ' was derived from.
        SetIsChecked(state, False, True)
    End Sub

#End Region ' Public Properties

#Region "INotifyPropertyChanged Members"

    Private Sub OnPropertyChanged(ByVal prop As String)
        ' The tree view's binding listens on this to refresh each check box after cascades.
        RaiseEvent INotifyPropertyChanged_PropertyChanged(Me, New PropertyChangedEventArgs(prop))
    End Sub

    ''' <summary>
    ''' Private but implementing the interface event, so bindings can still subscribe through
    ''' INotifyPropertyChanged.
    ''' </summary>
    Private Event INotifyPropertyChanged_PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region ' INotifyPropertyChanged Members

    ''' <summary>
    ''' Charge les responsables régionaux (de la région, ou des régions du pays de base si paysEnCours) pour la treeview
    ''' </summary>
    Public Shared Function ChargeResponsablesRegionaux(ByVal paysEnCours As Boolean) As List(Of TechniciensViewModel)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod) 'écrit log
        Dim viewModel As New TechniciensViewModel("Techniciens", -1, "", False) With {.IsInitiallySelected = True}
        ' Chooses the regions the same way as ChargeTousTechniciens.
        Dim listeRegions As List(Of Region) = If(paysEnCours, RegionModel.GetListeElementsByPays(CODE_PAYS_BASE), RegionModel.GetListeElements(False))
        ' The technician table is loaded into memory with ToList, and the match against the
        ' in-memory region list runs in memory. One leaf is produced per region, with the region
        ' name as Location.
        Dim result = (From reg In listeRegions, tech In db.Technicien.ToList() _
                      Where reg.Code_technicien_responsable = tech.Code_technicien And tech.Inactif <> True
                      Select responsable = tech, region = reg).OrderBy(Function(x) x.responsable.Nom)
        For Each res In result
            viewModel.Children.Add(New TechniciensViewModel(res.responsable.NomPrenom, res.responsable.Code_technicien, res.region.Nom, False))
        Next
        ' The leaves here are direct children of the root, so RenvoieListeTechniciens reads them
        ' as single technicians.
        viewModel.Initialize()
        Return New List(Of TechniciensViewModel) From {viewModel}
    End Function
End Class
