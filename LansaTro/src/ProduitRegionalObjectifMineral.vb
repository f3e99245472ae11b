' Maps one PRODUIT_REGIONAL_OBJECTIF_MINERAL row for LINQ to SQL, keyed on product, region and
' mineral objective codes together. Callers fill the product key through SetCodeProduit and the
' region key through SetCodeEntite, both overrides of ProduitCommunObjectifMineral hooks. The two
' navigation properties copy the key of an attached entity into the matching field. Key setters
' notify only on a real change.
Imports System.Data.Linq.Mapping

<Table(Name:="PRODUIT_REGIONAL_OBJECTIF_MINERAL")> _
Public Class ProduitRegionalObjectifMineral
    Inherits ProduitCommunObjectifMineral

#Region "CONSTRUCTEURS"
    Public Sub New()
    End Sub
#End Region

#Region "METHODES"
    ''' <summary>
    ''' Goes through the property setter, so a new value raises PropertyChanged for
    ''' Code_produit_regional.
    ''' </summary>
    Public Overrides Sub SetCodeProduit(codeProduit As Integer)
        Me.Code_produit_regional = codeProduit
    End Sub

    Public Overrides Sub SetCodeEntite()
        ' Replaces any earlier region with the fixed base region constant.
        Me.Code_region = Declarations.CODE_REGION_BASE
    End Sub
#End Region

#Region "PROPRIETES"
    ''' <summary>
    ''' Storage points LINQ to SQL at the private field, so loads and saves bypass this setter; the
    ''' three IsPrimaryKey columns form one composite key.
    ''' </summary>
    <Column(Storage:="_Code_produit_regional", IsPrimaryKey:=True)> _
    Public Property Code_produit_regional As Integer
        Get
            Return Me._Code_produit_regional
        End Get
        Set(ByVal value As Integer)
            ' An equal value returns early with no notification.
            If Not FunctionsApplication.IsEquals(Me._Code_produit_regional, value) Then
                Me._Code_produit_regional = value

                Me.OnPropertyChanged("Code_produit_regional")
            End If
        End Set
    End Property

    <Column(Storage:="_Code_region", IsPrimaryKey:=True)> _
    Public Property Code_region As Integer
        Get
            Return Me._Code_region
        End Get
        Set(ByVal value As Integer)
            If Not FunctionsApplication.IsEquals(Me._Code_region, value) Then
                Me._Code_region = value

                Me.OnPropertyChanged("Code_region")
            End If
        End Set
    End Property

    <Association(ThisKey:="Code_region", Storage:="_RegionX")> _
    Public Property RegionX As Region
        Get
            Return Me._RegionX.Entity
        End Get
        Set(value As Region)
            ' The key goes straight into the field, skipping the Code_region setter and its
            ' notification: attaching a Region whose Code_region is 7 makes _Code_region 7
            ' silently. Passing Nothing clears the reference but keeps the old key.
            Me._RegionX.Entity = value

            If Not IsNothing(value) Then
                Me._Code_region = Me._RegionX.Entity.Code_region
            End If
        End Set
    End Property

    <Column(Storage:="_Code_objectif_mineral", IsPrimaryKey:=True)> _
    Public Overrides Property Code_objectif_mineral As Integer
        Get
            Return Me._Code_objectif_mineral
        End Get
        Set(ByVal value As Integer)
            If Not FunctionsApplication.IsEquals(Me._Code_objectif_mineral, value) Then
                Me._Code_objectif_mineral = value

                Me.OnPropertyChanged("Code_objectif_mineral")
            End If
        End Set
    End Property

    <Association(ThisKey:="Code_objectif_mineral", Storage:="_ObjectifMineralX")> _
    Public Property ObjectifMineralX As ObjectifMineral
        Get
            Return Me._ObjectifMineralX.Entity
        End Get
        Set(value As ObjectifMineral)
            Me._ObjectifMineralX.Entity = value

            If Not IsNothing(value) Then
                ' Same rule as RegionX: silent key copy, and the old key survives a Nothing value.
                Me._Code_objectif_mineral = Me._ObjectifMineralX.Entity.Code_objectif_mineral
            End If
        End Set
    End Property

    <Column(Storage:="_Statut")> _
    Public Overrides Property Statut As System.Nullable(Of Byte)
        Get
            Return Me._Statut
        End Get
        Set(ByVal value As System.Nullable(Of Byte))
            ' Stored with no equality check and no PropertyChanged, unlike the key columns.
            Me._Statut = value
        End Set
    End Property
#End Region

#Region "VARIABLES PRIVEES"
    Private _Code_produit_regional As Integer
    Private _Code_region As Integer
    ''' <summary>
    ''' Holds the attached Region whose Code_region is mirrored in _Code_region.
    ''' </summary>
    Private _RegionX As Data.Linq.EntityRef(Of Region)
    Private _Code_objectif_mineral As Integer
    Private _ObjectifMineralX As Data.Linq.EntityRef(Of ObjectifMineral)
    Private _Statut As System.Nullable(Of Byte)
#End Region

End Class
