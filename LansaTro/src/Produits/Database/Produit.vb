' Maps the PRODUIT table and its two child tables, PRODUIT_OBJECTIF_MINERAL and
' PRODUIT_TYPE_FOURRAGE, to objects for LINQ to SQL, and the same properties also drive XML
' serialization under their own element names. Each column property names its private field in
' Storage, so LINQ to SQL reads and writes that field directly and any logic added to a setter is
' skipped when rows are loaded. All three classes share the key columns Code_produit, Code_user
' and Code_region_user, and each child class adds one more key column. Produit also holds lists of
' the child types that are not mapped to the database, and its Clone makes a shallow copy.
Imports System.Data.Linq.Mapping
Imports LansaTro.Produits.Database
Namespace Produits.Database

''' <summary>
''' LINQ to SQL maps only members that carry a Column attribute, so the three lists and CodeRecette
''' are never read from or written to PRODUIT. No Column attribute gives a Name, so each column name
''' is taken from its property name, for example Code_produit.
''' </summary>
<Table(Name:="PRODUIT")> _
Public Class Produit
    Implements ICloneable
    '*******************
    '' CLES PRIMAIRES
    '******************

    Private _Code_produit As System.Int32

    Private _Code_user As System.Int32

    Private _Code_region_user As System.Int32

    '*************

    Private _Code_region As System.Nullable(Of Integer)

    ''' <summary>
    ''' Nullable(Of Integer) fields hold a database NULL as Nothing. Plain Integer fields such as
    ''' _Code_technicien cannot hold NULL; on a new Produit they start at 0, and 0 is what an insert
    ''' writes if nothing sets them.
    ''' </summary>
    Private _Code_eleveur As System.Nullable(Of Integer)

    Private _Code_technicien As Integer

    Private _Code_categorie As Integer

    Private _Code_marque As System.Nullable(Of Integer)

    Private _Code_ingestibilite As System.Nullable(Of Integer)

    ''' <summary>
    ''' A new Produit starts with Nothing here, while the mapping on the Nom property declares the
    ''' column CanBeNull:=False.
    ''' </summary>
    Private _Nom As String

    Private _Date_creation As System.Nullable(Of DateTime)

    Private _Date_modif As System.Nullable(Of DateTime)

    Private _Date_derniere_utilisation As System.Nullable(Of DateTime)

    ''' <summary>
    ''' Single keeps about seven significant digits, so 1234.5678 is held as roughly 1234.568;
    ''' Nothing stands for a NULL column.
    ''' </summary>
    Private _Prix_kg As System.Nullable(Of Single)

    Private _Prix_ms As Boolean

    Private _Ingestibilite As Boolean

    Private _Conseil_incorporation As String

    ''' <summary>
    ''' This field has three states: True, False, or Nothing for NULL. In a VB If test, Nothing
    ''' behaves as False, so such a test cannot tell a NULL apart from False.
    ''' </summary>
    Private _Regional As System.Nullable(Of Boolean)

    Private _Obsolete As Boolean

    Private _Mini_incorporation As System.Nullable(Of Single)

    Private _Origine As String

    Private _Code_produit_orig As System.Nullable(Of Int32)

    Private _Code_entite_orig As System.Nullable(Of Int32)

    Private _Transfert_manuel As System.Nullable(Of Boolean)

    ''' <summary>
    ''' _Archivage_manuel and _Date_archivage are independent fields, and nothing in this class sets
    ''' one when the other changes.
    ''' </summary>
    Private _Archivage_manuel As Boolean

    Private _Code_gamme_mineral As System.Nullable(Of Integer)

    Private _Mineral_carte As Boolean

    Private _Mineral_carte_mp As Boolean

    Private _Contraint As Boolean

    Private _Nb_decimales As System.Nullable(Of Integer)

    Private _Base_cdc As Boolean

    Private _Posologie As System.Nullable(Of Single)

    Private _Code_evremex_formule As System.Nullable(Of Int32)

    Private _Code_evremex_base As System.Nullable(Of Int32)

    Private _Code_produit_empliement As String

    Private _Affiche As Boolean

    Private _Code_calcul As System.Nullable(Of Integer)

    Private _Date_archivage As System.Nullable(Of DateTime)

    Private _Code_formulation As String

    ''' <summary>
    ''' Holds 0 to 255, or Nothing for NULL. Both child classes carry the same kind of nullable Byte
    ''' status column.
    ''' </summary>
    Private _Statut As System.Nullable(Of Byte)

    ''' <summary>
    ''' The three list fields start as Nothing because no constructor creates them. They have no
    ''' Column or Association attribute, so LINQ to SQL does not fill them when it loads a Produit.
    ''' </summary>
    Private _NutrimentProduit As List(Of NutrimentProduit)

    Private _ObjectifMineral As List(Of ProduitObjectifMineral)

    Private _TypeFourrage As List(Of ProduitTypeFourrage)

    ''' <summary>
    ''' This field is not mapped to any column, but its public read/write property is still written
    ''' out by XmlSerializer.
    ''' </summary>
    Private _CodeRecette As System.Nullable(Of Int32)

    ''' <summary>
    ''' Code_produit, Code_user and Code_region_user together form the composite primary key, so
    ''' LINQ to SQL tells rows apart only by all three; two objects with Code_produit 5 but
    ''' Code_user 1 and 2 are different rows. The XML element names drop the underscores. Renaming a
    ''' property therefore changes its column name but not its element name.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
        ElementName:="CodeProduit")> _
    <Column(Storage:="_Code_produit", IsPrimaryKey:=True)> _
    Public Property Code_produit() As System.Int32
        Get
            Return Me._Code_produit
        End Get
        Set(ByVal value As System.Int32)
            Me._Code_produit = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
        ElementName:="CodeUser")> _
    <Column(Storage:="_Code_user", IsPrimaryKey:=True)> _
    Public Property Code_user() As System.Int32
        Get
            Return Me._Code_user
        End Get
        Set(ByVal value As System.Int32)
            Me._Code_user = value
        End Set
    End Property

    ''' <summary>
    ''' This is the third key part, and it is a separate column from the nullable Code_region below.
    ''' Integer and System.Int32 name the same type, so the mixed spellings in these declarations
    ''' make no difference.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
        ElementName:="CodeRegionUser")> _
    <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)> _
    Public Property Code_region_user() As Integer
        Get
            Return Me._Code_region_user
        End Get
        Set(ByVal value As Integer)
            Me._Code_region_user = value
        End Set
    End Property

    ''' <summary>
    ''' This column is nullable and is not part of the key. Nothing here keeps it equal to
    ''' Code_region_user.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
        ElementName:="CodeRegion")> _
    <Column(Storage:="_Code_region")> _
    Public Property Code_region() As System.Nullable(Of Integer)
        Get
            Return Me._Code_region
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            Me._Code_region = value
        End Set
    End Property


    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
        ElementName:="CodeEleveur")> _
    <Column(Storage:="_Code_eleveur")> _
    Public Property Code_eleveur() As System.Nullable(Of Integer)
        Get
            Return Me._Code_eleveur
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            Me._Code_eleveur = value
        End Set
    End Property

    ''' <summary>
    ''' CanBeNull:=False matches the plain Integer type, which has no way to carry NULL.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
        ElementName:="CodeTechnicien")> _
    <Column(Storage:="_Code_technicien", [CanBeNull]:=False)> _
    Public Property Code_technicien() As Integer
        Get
            Return Me._Code_technicien
        End Get
        Set(ByVal value As Integer)
            Me._Code_technicien = value
        End Set
    End Property


    ''' <summary>
    ''' Like Code_technicien, this is a plain Integer mapped as non-null, so a new Produit carries 0
    ''' here.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
       ElementName:="CodeCategorie")> _
    <Column(Storage:="_Code_categorie", [CanBeNull]:=False)> _
    Public Property Code_categorie() As Integer
        Get
            Return Me._Code_categorie
        End Get
        Set(ByVal value As Integer)
            Me._Code_categorie = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
        ElementName:="CodeMarque")> _
    <Column(Storage:="_Code_marque")> _
    Public Property Code_marque() As System.Nullable(Of Integer)
        Get
            Return Me._Code_marque
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            Me._Code_marque = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
        ElementName:="CodeIngestibilite")> _
    <Column(Storage:="_Code_ingestibilite")> _
    Public Property Code_ingestibilite() As System.Nullable(Of Integer)
        Get
            Return Me._Code_ingestibilite
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            Me._Code_ingestibilite = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
     ElementName:="Nom")> _
    <Column(Storage:="_Nom", [CanBeNull]:=False)> _
    Public Property Nom() As String
        Get
            Return Me._Nom
        End Get
        Set(ByVal value As String)
            Me._Nom = value
        End Set
    End Property

    ''' <summary>
    ''' The date setters store whatever they are given. Nothing in this class fills Date_creation or
    ''' Date_modif on its own, and Nothing maps to a NULL column.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
        ElementName:="DateCreation")> _
    <Column(Storage:="_Date_creation", [CanBeNull]:=True)> _
    Public Property Date_creation() As System.Nullable(Of DateTime)
        Get
            Return Me._Date_creation
        End Get
        Set(ByVal value As System.Nullable(Of DateTime))
            Me._Date_creation = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
        ElementName:="DateModif")> _
    <Column(Storage:="_Date_modif", [CanBeNull]:=True)> _
    Public Property Date_modif() As System.Nullable(Of DateTime)
        Get
            Return Me._Date_modif
        End Get
        Set(ByVal value As System.Nullable(Of DateTime))
            Me._Date_modif = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
        ElementName:="DateDerniereUtilisation")> _
    <Column(Storage:="_Date_derniere_utilisation", [CanBeNull]:=True)> _
    Public Property Date_derniere_utilisation() As System.Nullable(Of DateTime)
        Get
            Return Me._Date_derniere_utilisation
        End Get
        Set(ByVal value As System.Nullable(Of DateTime))
            Me._Date_derniere_utilisation = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike most elements in this class, Prix_kg and Prix_ms keep their underscores in the XML
    ''' element name.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
        ElementName:="Prix_kg")> _
    <Column(Storage:="_Prix_kg")> _
    Public Property Prix_kg() As System.Nullable(Of Single)
        Get
            Return Me._Prix_kg
        End Get
        Set(ByVal value As System.Nullable(Of Single))
            Me._Prix_kg = value
        End Set
    End Property


    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
        ElementName:="Prix_ms")> _
    <Column(Storage:="_Prix_ms", [CanBeNull]:=False)> _
    Public Property Prix_ms() As Boolean
        Get
            Return Me._Prix_ms
        End Get
        Set(ByVal value As Boolean)
            Me._Prix_ms = value
        End Set
    End Property


    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
        ElementName:="Ingestibilite")> _
    <Column(Storage:="_Ingestibilite", [CanBeNull]:=False)> _
    Public Property Ingestibilite() As Boolean
        Get
            Return Me._Ingestibilite
        End Get
        Set(ByVal value As Boolean)
            Me._Ingestibilite = value
        End Set
    End Property

    ''' <summary>
    ''' Conseil_incorporation and Origine are strings with no length given in the mapping, and
    ''' Nothing maps to NULL.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
         ElementName:="ConseilIncorporation")> _
    <Column(Storage:="_Conseil_incorporation")> _
    Public Property Conseil_incorporation() As String
        Get
            Return Me._Conseil_incorporation
        End Get
        Set(ByVal value As String)
            Me._Conseil_incorporation = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
        ElementName:="Regional")> _
    <Column(Storage:="_Regional")> _
    Public Property Regional() As System.Nullable(Of Boolean)
        Get
            Return Me._Regional
        End Get
        Set(ByVal value As System.Nullable(Of Boolean))
            Me._Regional = value
        End Set
    End Property

    ''' <summary>
    ''' No CanBeNull is given here, but as a plain Boolean the property still has no NULL state,
    ''' unlike Regional above.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
       ElementName:="Obsolete")> _
    <Column(Storage:="_Obsolete")> _
    Public Property Obsolete() As Boolean
        Get
            Return Me._Obsolete
        End Get
        Set(ByVal value As Boolean)
            Me._Obsolete = value
        End Set
    End Property

    ''' <summary>
    ''' This is a nullable Single like Prix_kg, with the same precision of about seven significant
    ''' digits.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
      ElementName:="MiniIncorporation")> _
    <Column(Storage:="_Mini_incorporation")> _
    Public Property Mini_incorporation() As System.Nullable(Of Single)
        Get
            Return Me._Mini_incorporation
        End Get
        Set(ByVal value As System.Nullable(Of Single))
            Me._Mini_incorporation = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
    ElementName:="Origine")> _
    <Column(Storage:="_Origine", [CanBeNull]:=True)> _
    Public Property Origine() As String
        Get
            Return Me._Origine
        End Get
        Set(ByVal value As String)
            Me._Origine = value
        End Set
    End Property

    ''' <summary>
    ''' IsPrimaryKey:=False is the default, so this column, like Code_entite_orig, plays no part in
    ''' row identity.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
        ElementName:="CodeProduitOrig")> _
    <Column(Storage:="_Code_produit_orig", IsPrimaryKey:=False, [CanBeNull]:=True)> _
    Public Property Code_produit_orig() As System.Nullable(Of Int32)
        Get
            Return Me._Code_produit_orig
        End Get
        Set(ByVal value As System.Nullable(Of Int32))
            Me._Code_produit_orig = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
        ElementName:="CodeEntiteOrig")> _
    <Column(Storage:="_Code_entite_orig", IsPrimaryKey:=False, [CanBeNull]:=True)> _
    Public Property Code_entite_orig() As System.Nullable(Of Int32)
        Get
            Return Me._Code_entite_orig
        End Get
        Set(ByVal value As System.Nullable(Of Int32))
            Me._Code_entite_orig = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
     ElementName:="TransfertManuel")> _
    <Column(Storage:="_Transfert_manuel")> _
    Public Property Transfert_manuel() As System.Nullable(Of Boolean)
        Get
            Return Me._Transfert_manuel
        End Get
        Set(ByVal value As System.Nullable(Of Boolean))
            Me._Transfert_manuel = value
        End Set
    End Property


    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
        ElementName:="ArchivageManuel")> _
    <Column(Storage:="_Archivage_manuel", [CanBeNull]:=False)> _
    Public Property Archivage_manuel() As Boolean
        Get
            Return Me._Archivage_manuel
        End Get
        Set(ByVal value As Boolean)
            Me._Archivage_manuel = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
        ElementName:="CodeGammeMineral")> _
    <Column(Storage:="_Code_gamme_mineral")> _
    Public Property Code_gamme_mineral() As System.Nullable(Of Integer)
        Get
            Return Me._Code_gamme_mineral
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            Me._Code_gamme_mineral = value
        End Set
    End Property


    ''' <summary>
    ''' Mineral_carte and Mineral_carte_mp are independent non-null flags, written to XML as
    ''' MineralCarte and MineralCarteMP.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
        ElementName:="MineralCarte")> _
    <Column(Storage:="_Mineral_carte", [CanBeNull]:=False)> _
    Public Property Mineral_carte() As Boolean
        Get
            Return Me._Mineral_carte
        End Get
        Set(ByVal value As Boolean)
            Me._Mineral_carte = value
        End Set
    End Property


    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
     ElementName:="MineralCarteMP")> _
    <Column(Storage:="_Mineral_carte_mp", [CanBeNull]:=False)> _
    Public Property Mineral_carte_mp() As Boolean
        Get
            Return Me._Mineral_carte_mp
        End Get
        Set(ByVal value As Boolean)
            Me._Mineral_carte_mp = value
        End Set
    End Property


    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
        ElementName:="Contraint")> _
    <Column(Storage:="_Contraint", [CanBeNull]:=False)> _
    Public Property Contraint() As Boolean
        Get
            Return Me._Contraint
        End Get
        Set(ByVal value As Boolean)
            Me._Contraint = value
        End Set
    End Property

    ''' <summary>
    ''' This is a nullable Integer, so Nothing and 0 are distinct values here.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
        ElementName:="NbDecimales")> _
    <Column(Storage:="_Nb_decimales", [CanBeNull]:=True)> _
    Public Property Nb_decimales() As System.Nullable(Of Integer)
        Get
            Return Me._Nb_decimales
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            Me._Nb_decimales = value
        End Set
    End Property


    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
        ElementName:="BaseCdc")> _
    <Column(Storage:="_Base_cdc", [CanBeNull]:=False)> _
    Public Property Base_cdc() As Boolean
        Get
            Return Me._Base_cdc
        End Get
        Set(ByVal value As Boolean)
            Me._Base_cdc = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
  ElementName:="Posologie")> _
    <Column(Storage:="_Posologie", [CanBeNull]:=True)> _
    Public Property Posologie() As System.Nullable(Of Single)
        Get
            Return Me._Posologie
        End Get
        Set(ByVal value As System.Nullable(Of Single))
            Me._Posologie = value
        End Set
    End Property


    ''' <summary>
    ''' Both Evremex codes are nullable and are not keys, and no relationship to another table is
    ''' mapped for them.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
   ElementName:="CodeEvremexFormule")> _
    <Column(Storage:="_Code_evremex_formule", IsPrimaryKey:=False, [CanBeNull]:=True)> _
    Public Property Code_evremex_formule() As System.Nullable(Of Int32)
        Get
            Return Me._Code_evremex_formule
        End Get
        Set(ByVal value As System.Nullable(Of Int32))
            Me._Code_evremex_formule = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
  ElementName:="CodeEvremexBase")> _
    <Column(Storage:="_Code_evremex_base", IsPrimaryKey:=False, [CanBeNull]:=True)> _
    Public Property Code_evremex_base() As System.Nullable(Of Int32)
        Get
            Return Me._Code_evremex_base
        End Get
        Set(ByVal value As System.Nullable(Of Int32))
            Me._Code_evremex_base = value
        End Set
    End Property

    ''' <summary>
    ''' The column name comes from the property spelling Code_produit_empliement, while the XML
    ''' element is spelled CodeProduitEmpilement. Renaming either side changes only its own mapping.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
ElementName:="CodeProduitEmpilement")> _
    <Column(Storage:="_Code_produit_empliement", IsPrimaryKey:=False)> _
    Public Property Code_produit_empliement() As String
        Get
            Return Me._Code_produit_empliement
        End Get
        Set(ByVal value As String)
            Me._Code_produit_empliement = value
        End Set
    End Property

    ''' <summary>
    ''' No CanBeNull is given here; as a Boolean, Affiche is False on a new Produit until it is set.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
        ElementName:="Affiche")> _
    <Column(Storage:="_Affiche")> _
    Public Property Affiche() As Boolean
        Get
            Return Me._Affiche
        End Get
        Set(ByVal value As Boolean)
            Me._Affiche = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
        ElementName:="CodeCalcul")> _
    <Column(Storage:="_Code_calcul")> _
    Public Property Code_calcul() As System.Nullable(Of Integer)
        Get
            Return Me._Code_calcul
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            Me._Code_calcul = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
       ElementName:="DateArchivage")> _
    <Column(Storage:="_Date_archivage", [CanBeNull]:=True)> _
    Public Property Date_archivage() As System.Nullable(Of DateTime)
        Get
            Return Me._Date_archivage
        End Get
        Set(ByVal value As System.Nullable(Of DateTime))
            Me._Date_archivage = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(Namespace:="", _
      ElementName:="CodeFormulation")> _
    <Column(Storage:="_Code_formulation")> _
    Public Property Code_formulation() As String
        Get
            Return Me._Code_formulation
        End Get
        Set(ByVal value As String)
            Me._Code_formulation = value
        End Set
    End Property

    ''' <summary>
    ''' Statut has no XmlElement attribute, so XmlSerializer writes it under its property name,
    ''' Statut. It is still a mapped column.
    ''' </summary>
    <Column(Storage:="_Statut")> _
    Public Property Statut() As System.Nullable(Of Byte)
        Get
            Return Me._Statut
        End Get
        Set(ByVal value As System.Nullable(Of Byte))
            Me._Statut = value
        End Set
    End Property

    ''' <summary>
    ''' XmlSerializer writes this list as a wrapper element named after the property, with one
    ''' NutrimentProduit element per item. IsNullable:=False means a Nothing item is not written as
    ''' a nil element.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayItem("NutrimentProduit", IsNullable:=False)> _
   Public Property NutrimentProduit() As List(Of NutrimentProduit)
        Get
            Return Me._NutrimentProduit
        End Get
        Set(ByVal value As List(Of NutrimentProduit))
            Me._NutrimentProduit = value
        End Set
    End Property

    ''' <summary>
    ''' This follows the same pattern: an ObjectifMineral wrapper holds ObjectifMineral items, each
    ''' a ProduitObjectifMineral with its own key columns.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayItem("ObjectifMineral", IsNullable:=False)> _
    Public Property ObjectifMineral() As List(Of ProduitObjectifMineral)
        Get
            Return Me._ObjectifMineral
        End Get
        Set(ByVal value As List(Of ProduitObjectifMineral))
            Me._ObjectifMineral = value
        End Set
    End Property

    ''' <summary>
    ''' This follows the same pattern for ProduitTypeFourrage items, and like the other lists it is
    ''' never touched by the database mapping.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayItem("TypeFourrage", IsNullable:=False)> _
   Public Property TypeFourrage() As List(Of ProduitTypeFourrage)
        Get
            Return Me._TypeFourrage
        End Get
        Set(ByVal value As List(Of ProduitTypeFourrage))
            Me._TypeFourrage = value
        End Set
    End Property

    ''' <summary>
    ''' This property has neither a Column nor an XmlElement attribute. LINQ to SQL ignores it, and
    ''' XmlSerializer writes it under the name CodeRecette.
    ''' </summary>
    Public Property CodeRecette() As System.Nullable(Of Int32)
        Get
            Return Me._CodeRecette
        End Get
        Set(ByVal value As System.Nullable(Of Int32))
            Me._CodeRecette = value
        End Set
    End Property

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy. Value fields and string references are copied, but the
    ''' three lists are the same objects, so clone.NutrimentProduit.Add(x) also shows up in the
    ''' original. Assigning a new list to the copy's property separates them.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function
    ''' <summary>
    ''' Clone returns Object, which is converted here to Produit implicitly; that compiles only with
    ''' Option Strict Off. The conversion holds because MemberwiseClone keeps the runtime type of
    ''' the object.
    ''' </summary>
    Public Function CloneProduit() As Produit
        Return Me.Clone
    End Function
End Class

''' <summary>
''' The key is Code_produit, Code_user and Code_region_user plus Code_objectif_mineral. One Produit
''' key can therefore appear in several rows that differ only in Code_objectif_mineral. No
''' Association attribute ties this class to Produit.
''' </summary>
<Table(Name:="PRODUIT_OBJECTIF_MINERAL")> _
Public Class ProduitObjectifMineral
    Private _Code_produit As Int32

    Private _Code_user As Int32

    Private _Code_region_user As Int32

    Private _Code_objectif_mineral As Int32

    ''' <summary>
    ''' Byte? is shorthand for Nullable(Of Byte), the same type as Produit.Statut.
    ''' </summary>
    Private _Statut As Byte?

    <Column(Storage:="_Code_produit", IsPrimaryKey:=True)> _
    Public Property Code_produit() As Int32
        Get
            Return Me._Code_produit
        End Get
        Set(ByVal value As Int32)
            Me._Code_produit = value
        End Set
    End Property

    <Column(Storage:="_Code_user", IsPrimaryKey:=True)> _
    Public Property Code_user() As Int32
        Get
            Return Me._Code_user
        End Get
        Set(ByVal value As Int32)
            Me._Code_user = value
        End Set
    End Property

    <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)> _
    Public Property Code_region_user() As Int32
        Get
            Return Me._Code_region_user
        End Get
        Set(ByVal value As Int32)
            Me._Code_region_user = value
        End Set
    End Property

    ''' <summary>
    ''' This is the fourth key part. Two objects with the same three leading key values and the same
    ''' Code_objectif_mineral are the same row.
    ''' </summary>
    <Column(Storage:="_Code_objectif_mineral", IsPrimaryKey:=True)> _
    Public Property Code_objectif_mineral() As Int32
        Get
            Return Me._Code_objectif_mineral
        End Get
        Set(ByVal value As Int32)
            Me._Code_objectif_mineral = value
        End Set
    End Property

    ''' <summary>
    ''' This is the only non-key column of this table. No Xml attributes appear in this class, so
    ''' any XML element names come from the property names.
    ''' </summary>
    <Column(Storage:="_Statut")> _
	Public Property Statut() As Byte?
		Get
			Return Me._Statut
		End Get
		Set(value As Byte?)
			Me._Statut = value
		End Set
	End Property

End Class

''' <summary>
''' This class has the same shape as ProduitObjectifMineral, with Code_type_fourrage as the fourth
''' key column instead.
''' </summary>
<Table(Name:="PRODUIT_TYPE_FOURRAGE")> _
Public Class ProduitTypeFourrage
    Private _Code_produit As Int32

    Private _Code_user As Int32

    Private _Code_region_user As Int32

    Private _Code_type_fourrage As Int32

    Private _Statut As Byte?

    ''' <summary>
    ''' These are the same three leading key columns as Produit.
    ''' </summary>
    <Column(Storage:="_Code_produit", IsPrimaryKey:=True)> _
    Public Property Code_produit() As Int32
        Get
            Return Me._Code_produit
        End Get
        Set(ByVal value As Int32)
            Me._Code_produit = value
        End Set
    End Property

    <Column(Storage:="_Code_user", IsPrimaryKey:=True)> _
    Public Property Code_user() As Int32
        Get
            Return Me._Code_user
        End Get
        Set(ByVal value As Int32)
            Me._Code_user = value
        End Set
    End Property

    <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)> _
    Public Property Code_region_user() As Int32
        Get
            Return Me._Code_region_user
        End Get
        Set(ByVal value As Int32)
            Me._Code_region_user = value
        End Set
    End Property

    <Column(Storage:="_Code_type_fourrage", IsPrimaryKey:=True)> _
    Public Property Code_type_fourrage() As Int32
        Get
            Return Me._Code_type_fourrage
        End Get
        Set(ByVal value As Int32)
            Me._Code_type_fourrage = value
        End Set
    End Property

	''' <summary>
	''' As in ProduitObjectifMineral, Statut is the only column outside the four-part key.
	''' </summary>
	<Column(Storage:="_Statut")> _
	Public Property Statut() As Byte?
		Get
			Return Me._Statut
		End Get
		Set(value As Byte?)
			Me._Statut = value
		End Set
	End Property

End Class

End Namespace
