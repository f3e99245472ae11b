' Maps two LINQ to SQL entities that each belong to one evremex code for a given user and user
' region. The first is a nutrient with optional lower and upper bounds. The second is a regional
' product with a label and a quantity. Each column lives in a private field named in its Column
' attribute, and most setters raise OnPropertyChanged only when IsEquals reports that the value
' differs. The nutrient bound setters also call OnElementChanged, which the key setters do not.
Imports System.ComponentModel
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.Windows.Forms

''' <summary>
''' Row of EVREMEX_CDC_NUTRIMENT. Its key has four columns (evremex code, user, user region,
''' nutrient), so changing any of them gives the object a different row identity.
''' </summary>
<Table(Name:="EVREMEX_CDC_NUTRIMENT")>
Public Class EvremexCDCNutriment
    Inherits EvremexCDCNutrimentCommun

    Private _Code_evremex_CDC As Integer
    <Column(Storage:="_Code_evremex_CDC", IsPrimaryKey:=True, Name:="Code_evremex_CDC")>
    Public Property Code_evremex_CDC() As Integer
        Get
            Return _Code_evremex_CDC
        End Get
        Set(ByVal value As Integer)
            ' Comparing first means that assigning the current value again raises no notification;
            ' the same check guards the other key setters below.
            If Not IsEquals(_Code_evremex_CDC, value) Then
                _Code_evremex_CDC = value
                OnPropertyChanged("Code_evremex_CDC")
            End If
        End Set
    End Property

    Private _Code_user As Integer
    <Column(Storage:="_Code_user", IsPrimaryKey:=True)>
    Public Property Code_user() As Integer
        Get
            Return _Code_user
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_user, value) Then
                _Code_user = value
                OnPropertyChanged("Code_user")
            End If
        End Set
    End Property

    Private _Code_region_user As Integer
    <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)>
    Public Property Code_region_user() As Integer
        Get
            Return _Code_region_user
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_region_user, value) Then
                _Code_region_user = value
                OnPropertyChanged("Code_region_user")
            End If
        End Set
    End Property

    Private _Code_nutriment As Integer
    <Column(Storage:="_Code_nutriment", IsPrimaryKey:=True)>
    Public Overrides Property Code_nutriment() As Integer
        Get
            Return _Code_nutriment
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_nutriment, value) Then
                _Code_nutriment = value
                OnPropertyChanged("Code_nutriment")
            End If
        End Set
    End Property

    Private _NutrimentX As EntityRef(Of Nutriment)
    ''' <summary>
    ''' With no OtherKey given, LINQ to SQL matches Code_nutriment against the primary key of
    ''' Nutriment. The setter only replaces the referenced entity and does not write Code_nutriment.
    ''' </summary>
    <Association(Storage:="_NutrimentX", ThisKey:="Code_nutriment")>
    Public Overrides Property NutrimentX() As Nutriment
        Get
            Return _NutrimentX.Entity
        End Get
        Set(ByVal value As Nutriment)
            _NutrimentX.Entity = value
        End Set
    End Property

    Private _mini As System.Nullable(Of Single)
    <Column(Storage:="_mini", CanBeNull:=True)>
    Public Overrides Property Mini() As Single?
        Get
            Return _mini
        End Get
        Set(ByVal value As Single?)
            If Not IsEquals(_mini, value) Then
                _mini = value
                OnPropertyChanged("Mini")
                ' A real change to a bound also signals OnElementChanged after the property
                ' notification, a step the key setters skip.
                OnElementChanged()
            End If
        End Set
    End Property

    Private _maxi As System.Nullable(Of Single)
    <Column(Storage:="_maxi", CanBeNull:=True)>
    Public Overrides Property Maxi() As Single?
        Get
            Return _maxi
        End Get
        Set(ByVal value As Single?)
            If Not IsEquals(_maxi, value) Then
                _maxi = value
                OnPropertyChanged("Maxi")
                OnElementChanged()
            End If
        End Set
    End Property

    Private _Statut As System.Nullable(Of Byte)
    <Column(Storage:="_Statut")>
    Public Property Statut() As Byte?
        Get
            Return _Statut
        End Get
        Set(ByVal value As Byte?)
            ' Statut is assigned without a comparison and raises no notification, so nothing bound
            ' to it is told when it changes.
            _Statut = value
        End Set
    End Property
End Class

''' <summary>
''' Row of EVREMEX_CDC_PRODUIT_REGIONAL. The key has five columns, including the boolean
''' Produit_CDC, so two rows can share a product code and differ only by that flag.
''' </summary>
<Table(Name:="EVREMEX_CDC_PRODUIT_REGIONAL")>
Public Class EvremexCDCProduitRegional
    Inherits SelectableItem

    Private _Code_evremex_CDC As Integer
    <Column(Storage:="_Code_evremex_CDC", IsPrimaryKey:=True, Name:="Code_evremex_CDC")>
    Public Property Code_evremex_CDC() As Integer
        Get
            Return _Code_evremex_CDC
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_evremex_CDC, value) Then
                _Code_evremex_CDC = value
                OnPropertyChanged("Code_evremex_CDC")
            End If
        End Set
    End Property

    Private _Code_user As Integer
    <Column(Storage:="_Code_user", IsPrimaryKey:=True)>
    Public Property Code_user() As Integer
        Get
            Return _Code_user
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_user, value) Then
                _Code_user = value
                OnPropertyChanged("Code_user")
            End If
        End Set
    End Property

    Private _Code_region_user As Integer
    <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)>
    Public Property Code_region_user() As Integer
        Get
            Return _Code_region_user
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_region_user, value) Then
                _Code_region_user = value
                OnPropertyChanged("Code_region_user")
            End If
        End Set
    End Property

    Private _Code_produit_regional As Integer
    <Column(Storage:="_Code_produit_regional", IsPrimaryKey:=True)>
    Public Property Code_produit_regional() As Integer
        Get
            Return _Code_produit_regional
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_produit_regional, value) Then
                _Code_produit_regional = value
                OnPropertyChanged("Code_produit_regional")
            End If
        End Set
    End Property

    Private _ProduitX As EntityRef(Of ProduitRegional)
    ''' <summary>
    ''' ThisKey pairs Code_produit_regional with Code_produit_regional and Code_region_user with
    ''' Code_region on ProduitRegional, so the product is looked up within the user's region.
    ''' </summary>
    <Association(Storage:="_ProduitX", ThisKey:="Code_produit_regional, Code_region_user", OtherKey:="Code_produit_regional,Code_region")>
    Public Property ProduitX() As ProduitRegional
        Get
            Return _ProduitX.Entity
        End Get
        Set(ByVal value As ProduitRegional)
            _ProduitX.Entity = value
            ' After a non-Nothing assignment, the product code is written straight into the
            ' backing field, so no notification for Code_produit_regional is raised.
            ' Code_region_user keeps its value, and assigning Nothing leaves the stored code
            ' unchanged.
            If Not IsNothing(value) Then
                Me._Code_produit_regional = _ProduitX.Entity.Code_produit_regional
            End If
        End Set
    End Property

    Private _produit_cdc As Boolean
    <Column(Storage:="_produit_cdc", IsPrimaryKey:=True, CanBeNull:=False)>
    Public Property Produit_CDC() As Boolean
        Get
            Return _produit_cdc
        End Get
        Set(ByVal value As Boolean)
            ' Produit_CDC is part of the key, so flipping it changes the row identity. This setter
            ' notifies on every assignment, even when the value is unchanged.
            _produit_cdc = value
            OnPropertyChanged("Produit_CDC")
        End Set
    End Property

    Private _libelle As String
    <Column(Storage:="_libelle", CanBeNull:=False)>
    Public Property Libelle() As String
        Get
            Return _libelle
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_libelle, value) Then
                _libelle = value
                OnPropertyChanged("Libelle")
            End If
        End Set
    End Property

    Private _quantite As Single
    <Column(Storage:="_quantite", CanBeNull:=False)>
    Public Property Quantite() As Single
        Get
            Return _quantite
        End Get
        Set(ByVal value As Single)
            If Not IsEquals(_quantite, value) Then
                _quantite = value
                OnPropertyChanged("Quantite")
            End If
        End Set
    End Property

    Private _Statut As System.Nullable(Of Byte)
    <Column(Storage:="_Statut")>
    Public Property Statut() As Byte?
        Get
            Return _Statut
        End Get
        Set(ByVal value As Byte?)
            _Statut = value
        End Set
    End Property

    Public Overrides Function Clone() As Object
        Dim newMp As EvremexCDCProduitRegional
        ' MemberwiseClone copies each field as it stands, so reference fields such as the label
        ' string are shared with the original. Etat is replaced next, so the copy holds the object
        ' returned by Etat.Clone instead of the original's Etat reference.
        newMp = MemberwiseClone
        newMp.Etat = Etat.Clone
        Return newMp
    End Function

    Public Overrides ReadOnly Property Code() As Integer
        Get
            ' The SelectableItem code is the product code alone, so two rows that differ only in
            ' Produit_CDC, user or region report the same Code.
            Return Code_produit_regional
        End Get
    End Property
End Class
