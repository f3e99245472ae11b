' Maps three nutrient tables to classes for LINQ to SQL and declares the context that exposes
' them, along with other product tables, as queryable tables. Each class pairs a private backing
' field with a public property, and each Column attribute names that field through Storage, so
' LINQ to SQL reads and writes the field directly and skips the property code. Keys are composite:
' several columns carry IsPrimaryKey, and a row is identified only by all of them together.
' XmlElement attributes rename some properties when instances go through XmlSerializer.
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Xml.Serialization

Namespace Produits.Database

    ''' <summary>
    ''' Links a nutrient to a category. Code_nutriment and Code_categorie together form the key, so
    ''' one nutrient can appear in several categories but only once in each.
    ''' </summary>
    <System.Data.Linq.Mapping.Table(Name:="NUTRIMENT_CATEGORIE")>
    Public Class NutrimentCategorie


        ''' <summary>
        ''' LINQ to SQL writes this field directly through Storage, and the NutrimentX setter also
        ''' writes it so the key stays in step with the linked entity.
        ''' </summary>
        Private _Code_nutriment As Integer
        <System.Data.Linq.Mapping.Column(Storage:="_Code_nutriment", IsPrimaryKey:=True)>
        Public Property Code_nutriment() As Integer
            Get
                Return _Code_nutriment
            End Get
            Set(ByVal value As Integer)
                _Code_nutriment = value
            End Set
        End Property


        ''' <summary>
        ''' Second half of the key; it is never touched by the NutrimentX association.
        ''' </summary>
        Private _Code_categorie As Integer
        <System.Data.Linq.Mapping.Column(Storage:="_Code_categorie", IsPrimaryKey:=True)>
        Public Property Code_categorie() As Integer
            Get
                Return _Code_categorie
            End Get
            Set(ByVal value As Integer)
                _Code_categorie = value
            End Set
        End Property


        ''' <summary>
        ''' Nullable, so a NULL column reads back as no value rather than as 0.
        ''' </summary>
        Private _Statut As Nullable(Of Byte)
        <System.Data.Linq.Mapping.Column(Storage:="_Statut")>
        Public Property Statut() As Nullable(Of Byte)
            Get
                Return _Statut
            End Get
            Set(ByVal value As Nullable(Of Byte))
                _Statut = value
            End Set
        End Property

        ''' <summary>
        ''' EntityRef holds the related Nutriment, and ThisKey makes Code_nutriment the local column
        ''' of the join. XmlIgnore keeps XmlSerializer from following this link when a category is
        ''' serialized.
        ''' </summary>
        Private _NutrimentX As EntityRef(Of Nutriment)
        <Association(Storage:="_NutrimentX", ThisKey:="Code_nutriment"), XmlIgnore()> _
        Public Property NutrimentX() As Nutriment
            Get
                Return _NutrimentX.Entity
            End Get
            Set(ByVal value As Nutriment)
                ' Assigning an entity also copies its key: setting a nutriment whose
                ' Code_nutriment is 12 makes this row's Code_nutriment 12. Assigning Nothing
                ' clears the link but leaves the old code in the field.
                _NutrimentX.Entity = value
                If Not IsNothing(value) Then
                    _Code_nutriment = value.Code_nutriment
                End If
            End Set
        End Property
    End Class

    ''' <summary>
    ''' One nutrient value for one product. The key spans nutrient, product, user and the user's
    ''' region, so the same nutrient and product can hold a separate value for each user and region
    ''' pair.
    ''' </summary>
    <System.Data.Linq.Mapping.Table(Name:="NUTRIMENT_PRODUIT")>
    Public Class NutrimentProduit

        Private _Code_nutriment As Integer
        ''' <summary>
        ''' XmlElement only changes the element name to CodeNutriment. Public read/write properties
        ''' without the attribute, such as Code_produit, are still written by XmlSerializer under
        ''' their own names.
        ''' </summary>
        <System.Xml.Serialization.XmlElement("CodeNutriment", Namespace:="")>
        <System.Data.Linq.Mapping.Column(Storage:="_Code_nutriment", IsPrimaryKey:=True)>
        Public Property Code_nutriment() As Integer
            Get
                Return _Code_nutriment
            End Get
            Set(ByVal value As Integer)
                _Code_nutriment = value
            End Set
        End Property


        Private _Code_produit As Integer
        <System.Data.Linq.Mapping.Column(Storage:="_Code_produit", IsPrimaryKey:=True)>
        Public Property Code_produit() As Integer
            Get
                Return _Code_produit
            End Get
            Set(ByVal value As Integer)
                _Code_produit = value
            End Set
        End Property


        Private _Code_user As Integer
        <System.Data.Linq.Mapping.Column(Storage:="_Code_user", IsPrimaryKey:=True)>
        Public Property Code_user() As Integer
            Get
                Return _Code_user
            End Get
            Set(ByVal value As Integer)
                _Code_user = value
            End Set
        End Property


        ''' <summary>
        ''' Last part of the four-column key. A row with the same nutrient, product and user but
        ''' another region is a distinct row.
        ''' </summary>
        Private _Code_region_user As Integer
        <System.Data.Linq.Mapping.Column(Storage:="_Code_region_user", IsPrimaryKey:=True)>
        Public Property Code_region_user() As Integer
            Get
                Return _Code_region_user
            End Get
            Set(ByVal value As Integer)
                _Code_region_user = value
            End Set
        End Property


        ''' <summary>
        ''' CanBeNull False declares the column required, which matches the non-nullable Boolean it
        ''' loads into.
        ''' </summary>
        Private _Ms As Boolean
        <System.Xml.Serialization.XmlElement("Ms", Namespace:="")>
        <System.Data.Linq.Mapping.Column(Storage:="_Ms", CanBeNull:=False)>
        Public Property Ms() As Boolean
            Get
                Return _Ms
            End Get
            Set(ByVal value As Boolean)
                _Ms = value
            End Set
        End Property


        Private _Valeur As Single
        <System.Xml.Serialization.XmlElement("Valeur", Namespace:="")>
        <System.Data.Linq.Mapping.Column(Storage:="_Valeur", CanBeNull:=False)>
        Public Property Valeur() As Single
            Get
                Return _Valeur
            End Get
            Set(ByVal value As Single)
                _Valeur = value
            End Set
        End Property


        ''' <summary>
        ''' Nullable, so a row with no earlier value holds NULL rather than 0, and callers can tell
        ''' a missing previous value from a previous value of zero.
        ''' </summary>
        Private _Valeur_precedente As Nullable(Of Single)
        <System.Xml.Serialization.XmlElement("ValeurPrecedente", Namespace:="")>
        <System.Data.Linq.Mapping.Column(Storage:="_Valeur_precedente")>
        Public Property Valeur_precedente() As Nullable(Of Single)
            Get
                Return _Valeur_precedente
            End Get
            Set(ByVal value As Nullable(Of Single))
                _Valeur_precedente = value
            End Set
        End Property


        ''' <summary>
        ''' Reference type with CanBeNull True, so Nothing here round-trips as a NULL column.
        ''' </summary>
        Private _Gere_par As String
        <System.Xml.Serialization.XmlElement("GerePar", Namespace:="")>
        <System.Data.Linq.Mapping.Column(Storage:="_Gere_par", CanBeNull:=True)>
        Public Property Gere_par() As String
            Get
                Return _Gere_par
            End Get
            Set(ByVal value As String)
                _Gere_par = value
            End Set
        End Property


        Private _Statut As Nullable(Of Byte)
        <System.Data.Linq.Mapping.Column(Storage:="_Statut")>
        Public Property Statut() As Nullable(Of Byte)
            Get
                Return _Statut
            End Get
            Set(ByVal value As Nullable(Of Byte))
                _Statut = value
            End Set
        End Property


    End Class

    ''' <summary>
    ''' Same value properties and XML element names as NutrimentProduit, but keyed by nutrient,
    ''' regional product and region, with no user column. XML built from either type therefore
    ''' carries the same CodeNutriment, Ms, Valeur, ValeurPrecedente and GerePar elements.
    ''' </summary>
    <System.Data.Linq.Mapping.Table(Name:="NUTRIMENT_PRODUIT_REGIONAL")>
    Public Class NutrimentProduitRegional

        Private _Code_nutriment As Integer
        <System.Xml.Serialization.XmlElement("CodeNutriment", Namespace:="")>
        <System.Data.Linq.Mapping.Column(Storage:="_Code_nutriment", IsPrimaryKey:=True)>
        Public Property Code_nutriment() As Integer
            Get
                Return _Code_nutriment
            End Get
            Set(ByVal value As Integer)
                _Code_nutriment = value
            End Set
        End Property


        ''' <summary>
        ''' Together with Code_nutriment and Code_region this forms the key, so one regional product
        ''' keeps one value per nutrient in each region.
        ''' </summary>
        Private _Code_produit_regional As Integer
        <System.Data.Linq.Mapping.Column(Storage:="_Code_produit_regional", IsPrimaryKey:=True)>
        Public Property Code_produit_regional() As Integer
            Get
                Return _Code_produit_regional
            End Get
            Set(ByVal value As Integer)
                _Code_produit_regional = value
            End Set
        End Property


        Private _Code_region As Integer
        <System.Data.Linq.Mapping.Column(Storage:="_Code_region", IsPrimaryKey:=True)>
        Public Property Code_region() As Integer
            Get
                Return _Code_region
            End Get
            Set(ByVal value As Integer)
                _Code_region = value
            End Set
        End Property


        Private _Ms As Boolean
        <System.Xml.Serialization.XmlElement("Ms", Namespace:="")>
        <System.Data.Linq.Mapping.Column(Storage:="_Ms", CanBeNull:=False)>
        Public Property Ms() As Boolean
            Get
                Return _Ms
            End Get
            Set(ByVal value As Boolean)
                _Ms = value
            End Set
        End Property


        Private _Valeur As Single
        <System.Xml.Serialization.XmlElement("Valeur", Namespace:="")>
        <System.Data.Linq.Mapping.Column(Storage:="_Valeur", CanBeNull:=False)>
        Public Property Valeur() As Single
            Get
                Return _Valeur
            End Get
            Set(ByVal value As Single)
                _Valeur = value
            End Set
        End Property


        Private _Valeur_precedente As Nullable(Of Single)
        <System.Xml.Serialization.XmlElement("ValeurPrecedente", Namespace:="")>
        <System.Data.Linq.Mapping.Column(Storage:="_Valeur_precedente")>
        Public Property Valeur_precedente() As Nullable(Of Single)
            Get
                Return _Valeur_precedente
            End Get
            Set(ByVal value As Nullable(Of Single))
                _Valeur_precedente = value
            End Set
        End Property


        Private _Gere_par As String
        <System.Xml.Serialization.XmlElement("GerePar", Namespace:="")>
        <System.Data.Linq.Mapping.Column(Storage:="_Gere_par", CanBeNull:=True)>
        Public Property Gere_par() As String
            Get
                Return _Gere_par
            End Get
            Set(ByVal value As String)
                _Gere_par = value
            End Set
        End Property


        Private _Statut As Nullable(Of Byte)
        <System.Data.Linq.Mapping.Column(Storage:="_Statut")>
        Public Property Statut() As Nullable(Of Byte)
            Get
                Return _Statut
            End Get
            Set(ByVal value As Nullable(Of Byte))
                _Statut = value
            End Set
        End Property


    End Class

    ''' <summary>
    ''' Context for product data. It adds no behavior to its base and only declares one Table field
    ''' per entity type, with national and regional variants side by side.
    ''' </summary>
    Public Class ProduitDbContext
        Inherits DbContext

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Forwards the given string unchanged to the base constructor.
        ''' </summary>
        Public Sub New(database As String)
            MyBase.New(database)

        End Sub

        ''' <summary>
        ''' These are public fields, not properties, and nothing in this class assigns them.
        ''' </summary>
        Public NutrimentProduit As System.Data.Linq.Table(Of Database.NutrimentProduit)
        Public NutrimentCategorie As System.Data.Linq.Table(Of Database.NutrimentCategorie)

        Public Produit As System.Data.Linq.Table(Of Database.Produit)
        Public ProduitTypeFourrage As System.Data.Linq.Table(Of Database.ProduitTypeFourrage)
        Public ProduitObjectifMineral As System.Data.Linq.Table(Of Database.ProduitObjectifMineral)

        ''' <summary>
        ''' Regional tables, grouped apart from the national ones above, one field per regional
        ''' entity type.
        ''' </summary>
        Public NutrimentProduitRegional As System.Data.Linq.Table(Of Database.NutrimentProduitRegional)
        Public ProduitRegional As System.Data.Linq.Table(Of Database.ProduitRegional)
        Public ProduitRegionalTypeFourrage As System.Data.Linq.Table(Of Database.ProduitRegionalTypeFourrage)
        Public ProduitRegionalObjectifMineral As System.Data.Linq.Table(Of Database.ProduitRegionalObjectifMineral)

    End Class


End Namespace
