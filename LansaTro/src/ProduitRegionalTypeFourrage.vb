' Maps one PRODUIT_REGIONAL_TYPE_FOURRAGE row for LINQ to SQL, keyed on product, region and forage
' type codes together. SetCodeProduit and SetCodeEntite override ProduitCommunTypeFourrage hooks
' to fill the product key and pin the region key. RegionX and TypeFourrageX hold the related
' entities and copy their keys into the matching fields. Key setters raise change notification
' only when the value actually changes.
Imports System.Data.Linq.Mapping

<Table(Name:="PRODUIT_REGIONAL_TYPE_FOURRAGE")> _
Public Class ProduitRegionalTypeFourrage
    Inherits ProduitCommunTypeFourrage

#Region "CONSTRUCTEURS"
    Public Sub New()
    End Sub
#End Region

#Region "METHODES"
    Public Overrides Sub SetCodeProduit(codeProduit As Integer)
        ' Uses the property setter, so PropertyChanged fires for Code_produit_regional when the
        ' code differs.
        Me.Code_produit_regional = codeProduit
    End Sub

    Public Overrides Sub SetCodeEntite()
        ' Always sets the region to the base region constant, overwriting whatever was there.
        Me.Code_region = Declarations.CODE_REGION_BASE
    End Sub
#End Region

#Region "PROPRIETES"
    ''' <summary>
    ''' LINQ to SQL reads and writes the field named in Storage directly, so this setter runs only
    ''' for application code.
    ''' </summary>
    <Column(Storage:="_Code_produit_regional", IsPrimaryKey:=True)> _
    Public Property Code_produit_regional As Integer
        Get
            Return Me._Code_produit_regional
        End Get
        Set(ByVal value As Integer)
            ' IsEquals filters out no-op assignments, so listeners see no event for them.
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
            ' Copies the Region key into the field itself, so no PropertyChanged for Code_region
            ' is raised. With a Region of code 3, _Code_region becomes 3; with Nothing the
            ' previous key stays.
            Me._RegionX.Entity = value

            If Not IsNothing(value) Then
                Me._Code_region = Me._RegionX.Entity.Code_region
            End If
        End Set
    End Property

    <Column(Storage:="_Code_type_fourrage", IsPrimaryKey:=True)> _
    Public Overrides Property Code_type_fourrage As Integer
        Get
            Return Me._Code_type_fourrage
        End Get
        Set(ByVal value As Integer)
            If Not FunctionsApplication.IsEquals(Me._Code_type_fourrage, value) Then
                Me._Code_type_fourrage = value

                Me.OnPropertyChanged("Code_type_fourrage")
            End If
        End Set
    End Property

    <Association(ThisKey:="Code_type_fourrage", Storage:="_TypeFourrageX")> _
    Public Property TypeFourrageX As TypeFourrage
        Get
            Return Me._TypeFourrageX.Entity
        End Get
        Set(value As TypeFourrage)
            ' Same pattern: attaching a TypeFourrage whose code is 12 sets _Code_type_fourrage to
            ' 12 without notification.
            Me._TypeFourrageX.Entity = value

            If Not IsNothing(value) Then
                Me._Code_type_fourrage = Me._TypeFourrageX.Entity.Code_type_fourrage
            End If
        End Set
    End Property

    <Column(Storage:="_Statut")> _
Public Overrides Property Statut As System.Nullable(Of Byte)
        Get
            Return Me._Statut
        End Get
        Set(ByVal value As System.Nullable(Of Byte))
            ' Plain assignment, no notification.
            Me._Statut = value
        End Set
    End Property
#End Region

#Region "VARIABLES PRIVEES"
    Private _Code_produit_regional As Integer
    Private _Code_region As Integer
    Private _RegionX As Data.Linq.EntityRef(Of Region)
    Private _Code_type_fourrage As Integer
    Private _TypeFourrageX As Data.Linq.EntityRef(Of TypeFourrage)
    Private _Statut As System.Nullable(Of Byte)
#End Region

End Class
