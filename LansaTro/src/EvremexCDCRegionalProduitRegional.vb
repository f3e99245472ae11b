' Maps one regional product line of a regional specification to the
' EVREMEX_CDC_REGIONAL_PRODUIT_REGIONAL table, keyed by specification, region and product codes,
' and exposes it as a selectable item. Mapped setters notify only on a real change, and edits to
' the label or the quantity also raise ElementChanged for listeners. The display unit is not
' stored but computed on each read from a module-wide mode.
Imports System.Data.Linq.Mapping
Imports System.Data.Linq

<Table(Name:="EVREMEX_CDC_REGIONAL_PRODUIT_REGIONAL")>
Public Class EvremexCDCRegionalProduitRegional
    Inherits SelectableItem

    Private _Code_evremex_CDC_regional As Integer
    Private _UniteMP As String
    Private _Code_region As Integer
    Private _Code_produit_regional As Integer
    Private _ProduitX As EntityRef(Of ProduitRegional)
    Private _libelle As String
    Private _quantite As Single
    Private _Statut As Byte?
    ''' <summary>
    ''' Nutrient list held only in memory; it has no Column attribute, so it is not part of the
    ''' table row.
    ''' </summary>
    Private _ListeNutriments As List(Of NutrimentProduitRegional)

    ''' <summary>
    ''' UniteMP has no setter that could raise its own notification, so it is announced here once
    ''' when the item is created.
    ''' </summary>
    Sub New()
        Me.OnPropertyChanged("UniteMP")
    End Sub


    ''' <summary>
    ''' Raised only after Libelle or Quantite actually change; edits to key codes or status don't
    ''' raise it.
    ''' </summary>
    Public Event ElementChanged()


    <Column(Storage:="_Code_evremex_CDC_regional", IsPrimaryKey:=True)> Public Property Code_evremex_CDC_regional() As Integer
        Get
            Return Me._Code_evremex_CDC_regional
        End Get
        Set(ByVal value As Integer)
            If (FunctionsApplication.IsEquals(Me._Code_evremex_CDC_regional, value) = False) Then
                Me._Code_evremex_CDC_regional = value
                Me.OnPropertyChanged("Code_evremex_CDC_regional")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Example: with mineral management by ration active, the unit reads as the translation of
    ''' "g/animal/j", otherwise as that of "g/kg". The mode is checked again on every read.
    ''' </summary>
    Public ReadOnly Property UniteMP As String
        Get
            If ModuleRegionalViewModel.EstGestionMineralCarteOptimisationParRationActive() Then
                Return TraitementChaines.Traduire("g/animal/j", False, False, "")
            Else
                Return TraitementChaines.Traduire("g/kg", False, False, "")
            End If
        End Get
    End Property


    <Column(Storage:="_Code_region", IsPrimaryKey:=True)> Public Property Code_region() As Integer
        Get
            Return Me._Code_region
        End Get
        Set(ByVal value As Integer)
            If (FunctionsApplication.IsEquals(Me._Code_region, value) = False) Then
                Me._Code_region = value
                Me.OnPropertyChanged("Code_region")
            End If
        End Set
    End Property

    <Column(Storage:="_Code_produit_regional", IsPrimaryKey:=True)> Public Property Code_produit_regional() As Integer
        Get
            Return Me._Code_produit_regional
        End Get
        Set(ByVal value As Integer)
            If (FunctionsApplication.IsEquals(Me._Code_produit_regional, value) = False) Then
                Me._Code_produit_regional = value
                Me.OnPropertyChanged("Code_produit_regional")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Joins on both product and region code, so a product code alone does not select the
    ''' ProduitRegional.
    ''' </summary>
    <Association(Storage:="_ProduitX", ThisKey:="Code_produit_regional, Code_region", OtherKey:="Code_produit_regional,Code_region")> Public Property ProduitX() As ProduitRegional
        Get
            Return Me._ProduitX.Entity
        End Get
        Set(ByVal value As ProduitRegional)
            Me._ProduitX.Entity = value
            ' Only the product code is copied from the assigned entity. Code_region is left
            ' unchanged and no PropertyChanged is raised. Assigning Nothing clears the reference
            ' but keeps the old product code.
            If Not IsNothing(value) Then
                Me._Code_produit_regional = Me._ProduitX.Entity.Code_produit_regional
            End If
        End Set
    End Property

    <Column(Storage:="_libelle", CanBeNull:=False)> Public Property Libelle() As String
        Get
            Return Me._libelle
        End Get
        Set(ByVal value As String)
            If (FunctionsApplication.IsEquals(Me._libelle, value) = False) Then
                Me._libelle = value
                Me.OnPropertyChanged("Libelle")
                RaiseEvent ElementChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Quantity is non-nullable, so a row that was never set holds 0 rather than NULL.
    ''' </summary>
    <Column(Storage:="_quantite", CanBeNull:=False)> Public Property Quantite() As Single
        Get
            Return Me._quantite
        End Get
        Set(ByVal value As Single)
            If (FunctionsApplication.IsEquals(Me._quantite, value) = False) Then
                Me._quantite = value
                Me.OnPropertyChanged("Quantite")
                RaiseEvent ElementChanged()
            End If
        End Set
    End Property

    <Column(Storage:="_Statut")> Public Property Statut() As Byte?
        Get
            Return Me._Statut
        End Get
        Set(ByVal value As Byte?)
            Me._Statut = value
        End Set
    End Property

    ''' <summary>
    ''' Identifies the item to the SelectableItem base by its regional product code alone, without
    ''' the region.
    ''' </summary>
    Public Overrides ReadOnly Property Code As Integer
        Get
            Return Me.Code_produit_regional
        End Get
    End Property

    Public Overrides Function Clone() As Object
        ' MemberwiseClone is shallow, so the copy shares ListeNutriments and the product reference
        ' with the source. Etat is cloned separately to give the copy its own state.
        Dim Item As EvremexCDCRegionalProduitRegional = Me.MemberwiseClone()
        Item.Etat = Me.Etat.Clone()
        Return Item
    End Function

    Public Property ListeNutriments As List(Of NutrimentProduitRegional)
        Get
            Return Me._ListeNutriments
        End Get
        Set(value As List(Of NutrimentProduitRegional))
            If (FunctionsApplication.IsEquals(Me._ListeNutriments, value) = False) Then
                Me._ListeNutriments = value
                Me.OnPropertyChanged("ListeNutriments")
            End If
        End Set
    End Property

End Class
