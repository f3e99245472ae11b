' Maps six calculation result tables to LINQ to SQL entity classes, which can also be written out
' by XmlSerializer. Each class uses Table and Column attributes, and some properties get
' XmlElement names. Every class has a composite primary key that includes Code_calcul, Code_user
' and Code_region_user, so each row belongs to one calculation of one user in one region. Further
' key columns separate indicators, CI levels, nutrients, products or product info. Each property
' passes straight through to a private field, and each Column names that field as Storage. No
' class raises change notifications, so LINQ to SQL tracks edits by comparing against copies of
' the original values.
Option Explicit On

Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.Xml.Serialization

Namespace Rations.Database
    ''' <summary>
    ''' Holds one computed value per indicator. Seven of the nine mapped columns form the composite
    ''' primary key, which leaves only Valeur and Statut as data, so the DataContext identifies a
    ''' row by all seven key values together.
    ''' </summary>
    <Table(Name:="INDICATEUR_CALCUL")>
    Public Class IndicateurCalcul
        ''' <summary>
        ''' These fields are the Storage targets named in the Column attributes. LINQ to SQL assigns
        ''' them directly when it builds an object from a query, so any check or side effect added
        ''' to a setter will not run for loaded rows.
        ''' </summary>
        Private _Code_indicateur As Integer
        Private _Code_calcul As Integer
        Private _Code_user As Integer
        Private _Code_region_user As Integer
        ''' <summary>
        ''' As a Single, Valeur maps to a 32-bit float column and keeps about seven significant
        ''' digits. A value such as 1234.5678 may therefore come back slightly rounded.
        ''' </summary>
        Private _Valeur As Single
        Private _Code_etape_calcul As Integer
        ''' <summary>
        ''' Niveau is a plain Integer here, unlike the Integer? used in NutrimentCalcul and
        ''' ProduitCalcul. A new object always has level 0 in its key until the caller sets it.
        ''' </summary>
        Private _Niveau As Integer
        Private _Robot As Boolean
        ''' <summary>
        ''' Statut is nullable, and its Column sets no CanBeNull, so a database null loads as
        ''' Nothing instead of raising an error.
        ''' </summary>
        Private _Statut As Byte?

        ''' <summary>
        ''' Serialized under the element name Code instead of Code_indicateur, so XML consumers must
        ''' use that name. Because it is part of the key, LINQ to SQL rejects a change to it on an
        ''' object already attached to a DataContext.
        ''' </summary>
        <Column(Storage:="_Code_indicateur", IsPrimaryKey:=True, CanBeNull:=False), XmlElement("Code", Namespace:="")>
        Public Property Code_indicateur() As Integer
            Get
                Return _Code_indicateur
            End Get
            Set(ByVal value As Integer)
                _Code_indicateur = Value
            End Set
        End Property

        ''' <summary>
        ''' Code_calcul, Code_user, Code_region_user and Statut carry no XmlElement attribute in any
        ''' class here. As public read-write properties, XmlSerializer still writes them, under
        ''' their own property names.
        ''' </summary>
        <Column(Storage:="_Code_calcul", IsPrimaryKey:=True, CanBeNull:=False)>
        Public Property Code_calcul() As Integer
            Get
                Return _Code_calcul
            End Get
            Set(ByVal value As Integer)
                _Code_calcul = Value
            End Set
        End Property

        <Column(Storage:="_Code_user", IsPrimaryKey:=True, CanBeNull:=False)>
        Public Property Code_user() As Integer
            Get
                Return _Code_user
            End Get
            Set(ByVal value As Integer)
                _Code_user = Value
            End Set
        End Property

        <Column(Storage:="_Code_region_user", IsPrimaryKey:=True, CanBeNull:=False)>
        Public Property Code_region_user() As Integer
            Get
                Return _Code_region_user
            End Get
            Set(ByVal value As Integer)
                _Code_region_user = Value
            End Set
        End Property

        ''' <summary>
        ''' Valeur and Statut are the only columns outside the key, so updating a stored indicator
        ''' value changes these two fields in place rather than creating a new row.
        ''' </summary>
        <Column(Storage:="_Valeur", CanBeNull:=False), XmlElement("Valeur", Namespace:="")> _
        Public Property Valeur() As Single
            Get
                Return _Valeur
            End Get
            Set(ByVal value As Single)
                _Valeur = value
            End Set
        End Property

        ''' <summary>
        ''' Serialized as CodeEtapeCalcul, the same element name used for the step code in
        ''' NiveauCIRobotCalcul, NutrimentCalcul and ProduitCalcul.
        ''' </summary>
        <Column(Storage:="_Code_etape_calcul", IsPrimaryKey:=True, CanBeNull:=False), XmlElement("CodeEtapeCalcul", Namespace:="")> _
        Public Property Code_etape_calcul() As Integer
            Get
                Return _Code_etape_calcul
            End Get
            Set(ByVal value As Integer)
                _Code_etape_calcul = value
            End Set
        End Property

        <Column(Storage:="_Niveau", IsPrimaryKey:=True, CanBeNull:=False), XmlElement("Niveau", Namespace:="")> _
        Public Property Niveau() As Integer
            Get
                Return _Niveau
            End Get
            Set(ByVal value As Integer)
                _Niveau = value
            End Set
        End Property

        ''' <summary>
        ''' Robot is part of the key. For the same indicator, calculation, user, region, step and
        ''' level, a row with Robot True and a row with Robot False are two separate records, each
        ''' with its own Valeur.
        ''' </summary>
        <Column(Storage:="_Robot", IsPrimaryKey:=True, CanBeNull:=False), XmlElement("Robot", Namespace:="")> _
        Public Property Robot() As Boolean
            Get
                Return _Robot
            End Get
            Set(ByVal value As Boolean)
                _Robot = value
            End Set
        End Property


        <Column(Storage:="_Statut")> _
        Public Property Statut() As Byte?
            Get
                Return _Statut
            End Get
            Set(ByVal value As Byte?)
                _Statut = value
            End Set
        End Property

    End Class


    <Table(Name:="NIVEAU_CI_ROBOT_CALCUL")>
    Partial Public Class NiveauCIRobotCalcul
        ''' <summary>
        ''' Rows of this table are keyed by five columns: Code_niveau_CI, Code_etape_calcul,
        ''' Code_calcul, Code_user and Code_region_user. Unlike the indicator and nutrient tables,
        ''' it has no Niveau or Robot key, so one CI level holds a single Valeur per step of a
        ''' calculation. The class is Partial, so other declarations may add members to it.
        ''' </summary>
        Private _Code_niveau_CI As Integer
        Private _Code_etape_calcul As Integer
        Private _Code_calcul As Integer
        Private _Code_user As Integer
        Private _Code_region_user As Integer
        Private _Valeur As Single
        Private _Statut As Byte?

        ''' <summary>
        ''' Key values here are plain Integers, so a newly created object has 0 in every key column
        ''' until the caller fills them. Two objects left unfilled would share one identity in a
        ''' DataContext.
        ''' </summary>
        <Column(Storage:="_Code_niveau_CI", IsPrimaryKey:=True), XmlElement("CodeNiveauCI", Namespace:="")> _
        Public Property Code_niveau_CI() As Integer
            Get
                Return _Code_niveau_CI
            End Get
            Set(ByVal value As Integer)
                _Code_niveau_CI = value
            End Set
        End Property

        <Column(Storage:="_Code_etape_calcul", IsPrimaryKey:=True), XmlElement("CodeEtapeCalcul", Namespace:="")> _
        Public Property Code_etape_calcul() As Integer
            Get
                Return _Code_etape_calcul
            End Get
            Set(ByVal value As Integer)
                _Code_etape_calcul = Value
            End Set
        End Property

        <Column(Storage:="_Code_calcul", IsPrimaryKey:=True)> _
        Public Property Code_calcul() As Integer
            Get
                Return _Code_calcul
            End Get
            Set(ByVal value As Integer)
                _Code_calcul = value
            End Set
        End Property

        <Column(Storage:="_Code_user", IsPrimaryKey:=True)> _
        Public Property Code_user() As Integer
            Get
                Return _Code_user
            End Get
            Set(ByVal value As Integer)
                _Code_user = Value
            End Set
        End Property

        <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)> _
        Public Property Code_region_user() As Integer
            Get
                Return _Code_region_user
            End Get
            Set(ByVal value As Integer)
                _Code_region_user = value
            End Set
        End Property

        ''' <summary>
        ''' Valeur is declared non-nullable both in its type and in the mapping, so it always holds
        ''' a number, 0 by default.
        ''' </summary>
        <Column(Storage:="_Valeur", CanBeNull:=False), XmlElement("Valeur", Namespace:="")> _
        Public Property Valeur() As Single
            Get
                Return _Valeur
            End Get
            Set(ByVal value As Single)
                _Valeur = value
            End Set
        End Property

        <Column(Storage:="_Statut")> _
        Public Property Statut() As Byte?
            Get
                Return _Statut
            End Get
            Set(ByVal value As Byte?)
                _Statut = value
            End Set
        End Property


    End Class


    <Table(Name:="NUTRIMENT_CALCUL")>
    Partial Public Class NutrimentCalcul
        ''' <summary>
        ''' NutrimentCalcul mirrors IndicateurCalcul, with a nutrient code in place of the indicator
        ''' code. It uses the same seven-column key shape and the same Valeur and Statut data,
        ''' except that Niveau is nullable.
        ''' </summary>
        Private _Code_nutriment As Integer
        Private _Code_calcul As Integer
        Private _Code_user As Integer
        Private _Code_region_user As Integer
        Private _Valeur As Single
        Private _Code_etape_calcul As Integer
        ''' <summary>
        ''' Niveau is Integer? here, so an object may hold no level at all, whereas an
        ''' IndicateurCalcul object always has one.
        ''' </summary>
        Private _Niveau As Integer?
        Private _Robot As Boolean
        Private _Statut As Byte?

        ''' <summary>
        ''' Serialized as CodeNutriment, the same element name NutrimentProduitCalcul uses for its
        ''' nutrient code.
        ''' </summary>
        <Column(Storage:="_Code_nutriment", IsPrimaryKey:=True), XmlElement("CodeNutriment", Namespace:="")> _
        Public Property Code_nutriment() As Integer
            Get
                Return _Code_nutriment
            End Get
            Set(ByVal value As Integer)
                _Code_nutriment = Value
            End Set
        End Property

        <Column(Storage:="_Code_calcul", IsPrimaryKey:=True)> _
        Public Property Code_calcul() As Integer
            Get
                Return _Code_calcul
            End Get
            Set(ByVal value As Integer)
                _Code_calcul = value
            End Set
        End Property

        <Column(Storage:="_Code_user", IsPrimaryKey:=True)> _
        Public Property Code_user() As Integer
            Get
                Return _Code_user
            End Get
            Set(ByVal value As Integer)
                _Code_user = Value
            End Set
        End Property

        <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)> _
        Public Property Code_region_user() As Integer
            Get
                Return _Code_region_user
            End Get
            Set(ByVal value As Integer)
                _Code_region_user = value
            End Set
        End Property

        <Column(Storage:="_Valeur", CanBeNull:=False), XmlElement("Valeur", Namespace:="")> _
        Public Property Valeur() As Single
            Get
                Return _Valeur
            End Get
            Set(ByVal value As Single)
                _Valeur = value
            End Set
        End Property

        <Column(Storage:="_Code_etape_calcul", IsPrimaryKey:=True), XmlElement("CodeEtapeCalcul", Namespace:="")> _
        Public Property Code_etape_calcul() As Integer
            Get
                Return _Code_etape_calcul
            End Get
            Set(ByVal value As Integer)
                _Code_etape_calcul = value
            End Set
        End Property

        <Column(Storage:="_Niveau", IsPrimaryKey:=True), XmlElement("Niveau", Namespace:="")> _
        Public Property Niveau() As Integer?
            Get
                Return _Niveau
            End Get
            Set(ByVal value As Integer?)
                _Niveau = value
            End Set
        End Property

        ''' <summary>
        ''' Example: with Code_nutriment 12, Code_calcul 5, step 2 and level 1, a row with Robot
        ''' True and a row with Robot False are stored side by side. Saving one does not overwrite
        ''' the other.
        ''' </summary>
        <Column(Storage:="_Robot", IsPrimaryKey:=True), XmlElement("Robot", Namespace:="")> _
        Public Property Robot() As Boolean
            Get
                Return _Robot
            End Get
            Set(ByVal value As Boolean)
                _Robot = value
            End Set
        End Property

        <Column(Storage:="_Statut")> _
        Public Property Statut() As Byte?
            Get
                Return _Statut
            End Get
            Set(ByVal value As Byte?)
                _Statut = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Holds one value per nutrient of each product in a calculation, keyed by Code_calcul,
    ''' Code_produit, Code_user, Code_region_user and Code_nutriment. There is no step, level or
    ''' Robot key, so each product and nutrient pair has a single value per calculation, user and
    ''' region.
    ''' </summary>
    <Table(Name:="NUTRIMENT_PRODUIT_CALCUL")>
    Public Class NutrimentProduitCalcul
        Private _Code_calcul As Integer
        Private _Code_produit As Integer
        Private _Code_user As Integer
        Private _Code_region_user As Integer
        Private _Code_nutriment As Integer
        ''' <summary>
        ''' Valeur is Single? in this class only, so an object here can carry no value, while the
        ''' other result classes always hold a number.
        ''' </summary>
        Private _Valeur As Single?
        ''' <summary>
        ''' Ms is outside the key. Changing the flag for the same product and nutrient updates the
        ''' existing row instead of adding a new one.
        ''' </summary>
        Private _Ms As Boolean
        Private _Statut As Byte?

        <Column(Storage:="_Code_calcul", IsPrimaryKey:=True)> _
        Public Property Code_calcul() As Integer
            Get
                Return _Code_calcul
            End Get
            Set(ByVal value As Integer)
                _Code_calcul = value
            End Set
        End Property

        <Column(Storage:="_Code_produit", IsPrimaryKey:=True), XmlElement("CodeProduit", Namespace:="")> _
        Public Property Code_produit() As Integer
            Get
                Return _Code_produit
            End Get
            Set(ByVal value As Integer)
                _Code_produit = value
            End Set
        End Property

        <Column(Storage:="_Code_user", IsPrimaryKey:=True)> _
        Public Property Code_user() As Integer
            Get
                Return _Code_user
            End Get
            Set(ByVal value As Integer)
                _Code_user = Value
            End Set
        End Property

        <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)> _
        Public Property Code_region_user() As Integer
            Get
                Return _Code_region_user
            End Get
            Set(ByVal value As Integer)
                _Code_region_user = value
            End Set
        End Property

        <Column(Storage:="_Code_nutriment", IsPrimaryKey:=True), XmlElement("CodeNutriment", Namespace:="")> _
        Public Property Code_nutriment() As Integer
            Get
                Return _Code_nutriment
            End Get
            Set(ByVal value As Integer)
                _Code_nutriment = value
            End Set
        End Property

        <Column(Storage:="_Valeur", CanBeNull:=False), XmlElement("Valeur", Namespace:="")> _
        Public Property Valeur() As Single?
            Get
                Return _Valeur
            End Get
            Set(ByVal value As Single?)
                _Valeur = value
            End Set
        End Property

        <Column(Storage:="_Ms", CanBeNull:=False), XmlElement("Ms", Namespace:="")> _
        Public Property Ms() As Boolean
            Get
                Return _Ms
            End Get
            Set(ByVal value As Boolean)
                _Ms = value
            End Set
        End Property

        <Column(Storage:="_Statut")> _
        Public Property Statut() As Byte?
            Get
                Return _Statut
            End Get
            Set(ByVal value As Byte?)
                _Statut = value
            End Set
        End Property

    End Class

    <Table(Name:="PRODUIT_CALCUL")>
    Partial Public Class ProduitCalcul
        ''' <summary>
        ''' This table has the widest key of the six, eight columns. It adds Code_groupe_produit and
        ''' Code_produit to calculation, user, region, step, level and Robot. For example, the same
        ''' product listed under two product groups in one step is stored as two rows.
        ''' </summary>
        Private _Code_groupe_produit As Integer
        Private _Code_calcul As Integer
        Private _Code_produit As Integer
        Private _Code_user As Integer
        Private _Code_region_user As Integer
        Private _Code_etape_calcul As Integer
        Private _Niveau As Integer?
        ''' <summary>
        ''' Numero_ordre and the quantity and percentage fields after it are nullable and outside
        ''' the key. Any of them can be absent, and each loads as Nothing from a database null.
        ''' </summary>
        Private _Numero_ordre As Integer?
        Private _Quantite_imposee As Single?
        Private _Quantite_MB As Single?
        Private _Pourcentage As Single?
        ''' <summary>
        ''' Quantite_min and Quantite_max are stored independently as given, with no check between
        ''' them or against Quantite_imposee in this class.
        ''' </summary>
        Private _Quantite_min As Single?
        Private _Quantite_max As Single?
        Private _Robot As Boolean
        Private _Statut As Byte?

        ''' <summary>
        ''' Code_groupe_produit is the only key column in this class that states CanBeNull:=False
        ''' explicitly; the other key columns leave it unset. It is serialized as CodeGroupeProduit.
        ''' </summary>
        <Column(Storage:="_Code_groupe_produit", IsPrimaryKey:=True, CanBeNull:=False), XmlElement("CodeGroupeProduit", Namespace:="")> _
        Public Property Code_groupe_produit() As Integer
            Get
                Return _Code_groupe_produit
            End Get
            Set(value As Integer)
                _Code_groupe_produit = value
            End Set
        End Property

        <Column(Storage:="_Code_calcul", IsPrimaryKey:=True)> _
        Public Property Code_calcul() As Integer
            Get
                Return _Code_calcul
            End Get
            Set(ByVal value As Integer)
                _Code_calcul = value
            End Set
        End Property

        <Column(Storage:="_Code_produit", IsPrimaryKey:=True), XmlElement("CodeProduit", Namespace:="")> _
        Public Property Code_produit() As Integer
            Get
                Return _Code_produit
            End Get
            Set(ByVal value As Integer)
                _Code_produit = value
            End Set
        End Property

        <Column(Storage:="_Code_user", IsPrimaryKey:=True)> _
        Public Property Code_user() As Integer
            Get
                Return _Code_user
            End Get
            Set(ByVal value As Integer)
                _Code_user = Value
            End Set
        End Property

        <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)> _
        Public Property Code_region_user() As Integer
            Get
                Return _Code_region_user
            End Get
            Set(ByVal value As Integer)
                _Code_region_user = value
            End Set
        End Property

        <Column(Storage:="_Code_etape_calcul", IsPrimaryKey:=True), XmlElement("CodeEtapeCalcul", Namespace:="")> _
        Public Property Code_etape_calcul() As Integer
            Get
                Return _Code_etape_calcul
            End Get
            Set(value As Integer)
                _Code_etape_calcul = value
            End Set
        End Property

        <Column(Storage:="_Niveau", IsPrimaryKey:=True), XmlElement("Niveau", Namespace:="")> _
        Public Property Niveau() As Integer?
            Get
                Return _Niveau
            End Get
            Set(ByVal value As Integer?)
                _Niveau = value
            End Set
        End Property

        ''' <summary>
        ''' Serialized as NoOrdre, an element name that differs from the property name Numero_ordre.
        ''' </summary>
        <Column(Storage:="_Numero_ordre"), XmlElement("NoOrdre", Namespace:="")> _
        Public Property Numero_ordre() As Integer?
            Get
                Return _Numero_ordre
            End Get
            Set(ByVal value As Integer?)
                _Numero_ordre = value
            End Set
        End Property

        <Column(Storage:="_Quantite_imposee"), XmlElement("QuantiteImposee", Namespace:="")> _
        Public Property Quantite_imposee() As Single?
            Get
                Return _Quantite_imposee
            End Get
            Set(ByVal value As Single?)
                _Quantite_imposee = value
            End Set
        End Property

        ''' <summary>
        ''' Serialized as QuantiteMb. The element name uses different casing from the property
        ''' Quantite_MB, so XML readers must match the lowercase b.
        ''' </summary>
        <Column(Storage:="_Quantite_MB"), XmlElement("QuantiteMb", Namespace:="")> _
        Public Property Quantite_MB() As Single?
            Get
                Return _Quantite_MB
            End Get
            Set(ByVal value As Single?)
                _Quantite_MB = value
            End Set
        End Property

        <Column(Storage:="_Pourcentage"), XmlElement("Pourcentage", Namespace:="")> _
        Public Property Pourcentage() As Single?
            Get
                Return _Pourcentage
            End Get
            Set(ByVal value As Single?)
                _Pourcentage = value
            End Set
        End Property


        <Column(Storage:="_Quantite_min"), XmlElement("QuantiteMin", Namespace:="")> _
        Public Property Quantite_min() As Single?
            Get
                Return _Quantite_min
            End Get
            Set(ByVal value As Single?)
                _Quantite_min = value
            End Set
        End Property

        <Column(Storage:="_Quantite_max"), XmlElement("QuantiteMax", Namespace:="")> _
        Public Property Quantite_max() As Single?
            Get
                Return _Quantite_max
            End Get
            Set(ByVal value As Single?)
                _Quantite_max = value
            End Set
        End Property

        ''' <summary>
        ''' Robot is part of the key here as in the indicator and nutrient tables. An otherwise
        ''' identical product row can exist once with the flag set and once without.
        ''' </summary>
        <Column(Storage:="_Robot", IsPrimaryKey:=True), XmlElement("Robot", Namespace:="")> _
        Public Property Robot() As Boolean
            Get
                Return _Robot
            End Get
            Set(value As Boolean)
                _Robot = value
            End Set
        End Property

        <Column(Storage:="_Statut")> _
        Public Property Statut() As Byte?
            Get
                Return _Statut
            End Get
            Set(ByVal value As Byte?)
                _Statut = value
            End Set
        End Property

    End Class

    <Table(Name:="PRODUIT_CALCUL_INFO")>
    Partial Public Class ProduitCalculInfo
        ''' <summary>
        ''' Holds per-product details for a calculation, keyed only by Code_calcul, Code_produit,
        ''' Code_user and Code_region_user. There is one record per product for each calculation,
        ''' user and region, independent of step, level, group or Robot. No association to
        ''' ProduitCalcul is mapped, so matching rows must be joined on those four columns in
        ''' queries.
        ''' </summary>
        Private _Code_calcul As Integer
        Private _Code_produit As Integer
        Private _Code_user As Integer
        Private _Code_region_user As Integer
        ''' <summary>
        ''' Nom_produit is the only reference-type field among these classes. Its Column sets
        ''' CanBeNull:=False, yet the field starts as Nothing on a new object until it is assigned.
        ''' It is serialized as Nom.
        ''' </summary>
        Private _Nom_produit As String
        Private _Code_ingestibilite As Integer?
        ''' <summary>
        ''' Ingestibilite is a required Boolean next to the nullable Code_ingestibilite, so an
        ''' object can carry the flag with no code at all.
        ''' </summary>
        Private _Ingestibilite As Boolean
        ''' <summary>
        ''' Prix_kg and Prix_ms are both nullable, so a price may be absent. Prix_ms can be Nothing
        ''' as well as True or False, and a plain VB If test treats Nothing as False.
        ''' </summary>
        Private _Prix_kg As Single?
        Private _Prix_ms As Boolean?
        Private _Statut As Byte?

        <Column(Storage:="_Code_calcul", IsPrimaryKey:=True)> _
        Public Property Code_calcul() As Integer
            Get
                Return _Code_calcul
            End Get
            Set(ByVal value As Integer)
                _Code_calcul = value
            End Set
        End Property

        <Column(Storage:="_Code_produit", IsPrimaryKey:=True), XmlElement("CodeProduit", Namespace:="")> _
        Public Property Code_produit() As Integer
            Get
                Return _Code_produit
            End Get
            Set(ByVal value As Integer)
                _Code_produit = value
            End Set
        End Property

        <Column(Storage:="_Code_user", IsPrimaryKey:=True)> _
        Public Property Code_user() As Integer
            Get
                Return _Code_user
            End Get
            Set(ByVal value As Integer)
                _Code_user = Value
            End Set
        End Property

        <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)> _
        Public Property Code_region_user() As Integer
            Get
                Return _Code_region_user
            End Get
            Set(ByVal value As Integer)
                _Code_region_user = value
            End Set
        End Property

        <Column(Storage:="_Nom_produit", CanBeNull:=False), XmlElement("Nom", Namespace:="")> _
        Public Property Nom_produit() As String
            Get
                Return _Nom_produit
            End Get
            Set(value As String)
                _Nom_produit = value
            End Set
        End Property

        <Column(Storage:="_Code_ingestibilite"), XmlElement("CodeIngestibilite", Namespace:="")> _
        Public Property Code_ingestibilite() As Integer?
            Get
                Return _Code_ingestibilite
            End Get
            Set(value As Integer?)
                _Code_ingestibilite = value
            End Set
        End Property

        <Column(Storage:="_Ingestibilite", CanBeNull:=False), XmlElement("Ingestibilite", Namespace:="")> _
        Public Property Ingestibilite() As Boolean
            Get
                Return _Ingestibilite
            End Get
            Set(value As Boolean)
                _Ingestibilite = value
            End Set
        End Property

        <Column(Storage:="_Prix_kg"), XmlElement("PrixKg", Namespace:="")> _
        Public Property Prix_kg() As Single?
            Get
                Return _Prix_kg
            End Get
            Set(ByVal value As Single?)
                _Prix_kg = value
            End Set
        End Property

        <Column(Storage:="_Prix_ms"), XmlElement("PrixMs", Namespace:="")> _
        Public Property Prix_ms() As Boolean?
            Get
                Return _Prix_ms
            End Get
            Set(ByVal value As Boolean?)
                _Prix_ms = value
            End Set
        End Property

        ''' <summary>
        ''' Statut is nullable, outside every key and not renamed for XML, the same as in each of
        ''' the other five classes.
        ''' </summary>
        <Column(Storage:="_Statut")> _
        Public Property Statut() As Byte?
            Get
                Return _Statut
            End Get
            Set(ByVal value As Byte?)
                _Statut = value
            End Set
        End Property
    End Class

End Namespace
