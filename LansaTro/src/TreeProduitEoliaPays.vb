' Builds a two-level checkbox tree for binding: a synthetic root, one node per country and, under
' each, that country's regions, then reads back which regions are checked. ChargeTousRegion builds
' it with every box cleared, and ChargeTousRegionByProduit pre-checks the countries and regions
' linked to one product code. Both must call Initialize only after every node is added, because
' the parent links it sets are what carry check changes upward. Setting IsChecked pushes the value
' down to children, then asks the parent to recompute its own state from its children.
' RenvoieListeRegion walks the root's children and collects the checked regions.
Imports System.Collections.Generic
Imports System.Linq
Imports System.ComponentModel

Public Class TreeProduitEoliaPays
    Implements INotifyPropertyChanged, ICloneable
    Public Shared Function ChargeTousRegion() As List(Of TreeProduitEoliaPays)
        Try
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

            ' Create artificial root
            Dim root = New TreeProduitEoliaPays("Pays", -1) With {
            .IsInitiallySelected = True
        }

            Dim lstPays = PaysViewModel.GetListeElements()
            For Each unPays In lstPays
                Dim codePays As Integer = unPays.Code_pays()

                Dim paysNode = New TreeProduitEoliaPays(unPays.Nom(), unPays.Code_pays(), isPays:=True)
                ' The database is queried once per country for the regions linked to it; they are
                ' listed by name.
                Dim rgns = From source In db.PaysRegion
                           Where source.Code_pays = codePays
                           Order By source.RegionX.Nom
                           Select source.RegionX
                For Each rgn As Region In rgns.OrderBy(Function(x) x.Nom)
                    paysNode.Children.Add(New TreeProduitEoliaPays(rgn.Nom(), rgn.Code_region()))
                Next

                root.Children.Add(paysNode)
            Next

            ' Until this runs no node has a parent, so the checks set in the constructors never
            ' bubbled up.
            root.Initialize()

            ' Return root node and rest of tree will follow.
            Return New List(Of TreeProduitEoliaPays)() From {
            root
        }
        Finally
        End Try
    End Function
    Public Shared Function ChargeTousRegionByProduit(ByVal codeProduitEolia As Integer) As List(Of TreeProduitEoliaPays)
        Try
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

            ' Create artificial root
            Dim root = New TreeProduitEoliaPays("Pays", -1) With {
            .IsInitiallySelected = True
        }

            Dim lstPays = PaysViewModel.GetListeElements()
            Dim rgns = (From source In db.ProduitEoliaRegion
                        Where CBool(source.Code_produit_eolia)
                        Where source.Code_produit_eolia = codeProduitEolia
                        Select source).ToList()
            For Each unPays In lstPays
                Dim codePays = unPays.Code_pays()

                Dim isEnabled As Boolean = False

                ' A country starts checked when any link row carries its code.
                For Each paysCombi In rgns
                    If (paysCombi.Code_pays = unPays.Code_pays()) Then
                        isEnabled = True
                    End If
                Next

                Dim paysNode = New TreeProduitEoliaPays(unPays.Nom(), unPays.Code_pays(), isPays:=True, isNodeChecked:=isEnabled)
                Dim filtsrgns = From source In db.PaysRegion
                                Where source.Code_pays = codePays
                                Order By source.RegionX.Nom
                                Select source.RegionX
                For Each rgn As Region In filtsrgns.OrderBy(Function(x) x.Nom)
                    isEnabled = False
                    For Each paysCombi In rgns
                        ' A region is checked when any link row has its region code, whatever
                        ' country that row names.
                        If (rgn.Code_region = paysCombi.Code_region) Then
                            isEnabled = True
                        End If
                    Next

                    paysNode.Children.Add(New TreeProduitEoliaPays(rgn.Nom(), rgn.Code_region(), isNodeChecked:=isEnabled))
                Next

                ' The guard keeps countries without regions at their link-based state;
                ' VerifyCheckState on an empty list would find nothing unchecked and set True.
                If (paysNode.Children.Count > 0) Then
                    ' This replaces the country's initial state: True only when every region is
                    ' checked. For example, 2 of 3 regions checked gives False even if the country
                    ' had a link row.
                    paysNode.VerifyCheckState()
                End If
                root.Children.Add(paysNode)
            Next

            root.Initialize()

            ' Return root node and rest of tree will follow.
            Return New List(Of TreeProduitEoliaPays) From {root}
        Finally
        End Try
    End Function
    Public Shared Function RenvoieListeRegion(ByVal techModel As List(Of TreeProduitEoliaPays)) As List(Of Region)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim listRegions As List(Of Region) = New List(Of Region)

        ' First throws on an empty list; this test only covers a Nothing first element.
        If (techModel.First() IsNot Nothing) Then
            Dim paysModel As TreeProduitEoliaPays = techModel.First()
            For Each childModel In paysModel.Children
                ' Region nodes hanging directly off the root are taken as they are; country nodes
                ' contribute only their checked regions, never themselves.
                If (childModel.IsRegion) Then
                    Dim codeRegion As Integer = childModel.Code
                    ' A Nothing IsChecked counts as unchecked here.
                    If (childModel.IsChecked) Then
                        listRegions.Add(RegionRepository.GetElementByCode(codeRegion))
                    End If
                Else
                    listRegions.AddRange(From childOfChild In childModel.Children
                                         Where childOfChild.IsChecked
                                         Select RegionRepository.GetElementByCode(childOfChild.Code))
                End If
            Next
        End If

        Return listRegions
    End Function
    Public Sub New()
    End Sub
    Private Sub New(ByVal nodeName As String, ByVal nodeCode As Integer, Optional ByVal nodeLocation As String = "", Optional ByVal isPays As Boolean = False, Optional ByVal isNodeChecked As Boolean = False)
        Me.Name = nodeName
        Me.Location = nodeLocation
        Me.Code = nodeCode
        Me.Children = New List(Of TreeProduitEoliaPays)()
        ' IsRegion is simply the inverse of isPays, so the root, built without isPays, also
        ' reports IsRegion True.
        Me.IsRegion = Not isPays
        ' Children is created first, so the cascade in the IsChecked setter sees an empty list; a
        ' False value returns early because the field already starts False.
        Me.IsChecked = isNodeChecked
    End Sub

    Public Function Clone() As Object Implements ICloneable.Clone
        ' The copy is shallow: it shares the same Children list and parent link as the original.
        Return Me.MemberwiseClone()
    End Function

    ''' <summary>
    ''' Recursively gives every descendant its parent link; the root's parent stays Nothing, which
    ''' stops upward propagation there.
    ''' </summary>
    Private Sub Initialize()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        For Each gameTech In Children
            gameTech._parent = Me
            gameTech.Initialize()
        Next
    End Sub

    Public Property Children() As List(Of TreeProduitEoliaPays)
        Get
            Return m_Children
        End Get
        Private Set(value As List(Of TreeProduitEoliaPays))
            m_Children = value
        End Set
    End Property
    Private m_Children As List(Of TreeProduitEoliaPays)

    Public Property IsInitiallySelected() As Boolean
        Get
            Return m_IsInitiallySelected
        End Get
        Private Set(value As Boolean)
            m_IsInitiallySelected = value
        End Set
    End Property
    Private m_IsInitiallySelected As Boolean
    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Private Set(value As String)
            m_Name = value
        End Set
    End Property
    Private m_Name As String
    Public Property Location() As String
        Get
            Return m_Location
        End Get
        Private Set(value As String)
            m_Location = value
        End Set
    End Property
    Private m_Location As String
    Public Property Code() As Integer
        Get
            Return m_Code
        End Get
        Private Set(value As Integer)
            m_Code = value
        End Set
    End Property
    Private m_Code As Integer
    Public Property IsRegion() As Boolean
        Get
            Return m_IsRegion
        End Get
        Private Set(value As Boolean)
            m_IsRegion = value
        End Set
    End Property
    Private m_IsRegion As Boolean
#Region "JeuCarto related Properties"
    Public Property IsChecked() As Boolean?
        Get
            Return _isChecked
        End Get
        Set(value As Boolean?)
            ' The public setter updates both directions; internal calls choose which direction to
            ' update.
            SetIsChecked(value, True, True)
        End Set
    End Property
    Private _isChecked As Boolean? = False
    Private Sub SetIsChecked(value As Boolean?, updateChildren As Boolean, updateParent As Boolean)
        ' If either side is Nothing the comparison is not True, so the change goes ahead.
        If value = _isChecked Then
            Return
        End If

        _isChecked = value

        ' Children are only overwritten by a definite True or False, never by Nothing.
        If updateChildren AndAlso _isChecked.HasValue Then
            For Each child In Children
                ' Children do not update their parent during the loop; this node notifies its own
                ' parent once, after the loop.
                child.SetIsChecked(_isChecked, True, False)
            Next
        End If

        If updateParent AndAlso _parent IsNot Nothing Then
            _parent.VerifyCheckState()
        End If

        OnPropertyChanged("IsChecked")
    End Sub

    Private Sub VerifyCheckState()
        Dim hasUnchecked As Boolean = False
        For x As Integer = 0 To Children.Count - 1
            ' A Nothing child state counts as checked here, because Not Nothing is not True.
            If Not Children(x).IsChecked Then
                hasUnchecked = True
                Exit For
            End If
        Next
        ' The children are left untouched so recomputing does not overwrite them, and the change
        ' still bubbles on to the root. For example, checking the last unchecked region sets its
        ' country to True, which then re-verifies the root.
        SetIsChecked(Not hasUnchecked, False, True)
    End Sub
    Private Sub OnPropertyChanged(ByVal prop As String)
        RaiseEvent INotifyPropertyChanged_PropertyChanged(Me, New PropertyChangedEventArgs(prop))
    End Sub
    Private _parent As TreeProduitEoliaPays
#End Region
#Region "INotifyPropertyChanged Members"
    ''' <summary>
    ''' The event is private but implements the interface, so listeners can subscribe only through
    ''' INotifyPropertyChanged.
    ''' </summary>
    Private Event INotifyPropertyChanged_PropertyChanged As PropertyChangedEventHandler _
Implements INotifyPropertyChanged.PropertyChanged
#End Region
End Class
