' Maps the regional product table and its two link tables to LINQ to SQL entities that can also be
' written to and read from XML. ProduitRegional derives from ProduitCommun and overrides the
' shared members: name, dates, category, mineral range, obsolete flag, status, cloning, code,
' region, origin and table label. Code that holds a ProduitCommun can therefore copy, number,
' validate and trace a regional product the same way it handles the other levels. A regional row
' is keyed by the pair of product code and region code, and each link class repeats that pair and
' adds its own third key. GetPrixMB reads nutrient rows through the shared Declarations.db
' context, so it needs a live database at call time.
Imports System.Data.Linq.Mapping
Imports System.Xml.Serialization

Namespace Produits.Database

'-------------------------------------------------------------------
<Table(Name:="PRODUIT_REGIONAL")> _
Public Class ProduitRegional
    Inherits ProduitCommun

    ''' <summary>
    ''' This field and _Code_region are both marked IsPrimaryKey, so a product is identified by the
    ''' pair, not by its code alone. The two link classes below carry the same pair.
    ''' </summary>
    Private _Code_produit_regional As Integer
    Private _Code_region As Integer
    Private _Code_categorie As Integer
    ''' <summary>
    ''' The nullable value types follow columns that may hold NULL. Plain Integer fields such as
    ''' _Code_categorie start at 0, which Valider reads as "no category chosen".
    ''' </summary>
    Private _Code_marque As Integer?
    Private _Code_ingestibilite As Integer?
    Private _Nom As String
    Private _Date_creation As Date?
    Private _Date_modif As Date?
    Private _Prix_kg As Single?
    Private _Prix_ms As Boolean
    Private _Ingestibilite As Boolean?
    Private _Conseil_incorporation As String
    Private _Mini_incorporation As Single?
    Private _Origine As String
    Private _Code_produit_orig As Integer?
    Private _Code_entite_orig As Integer?
    Private _Code_gamme_mineral As Integer?
    Private _Mineral_carte As Boolean
    Private _Mineral_carte_mp As Boolean
    Private _Contraint As Boolean
    Private _Nb_decimales As Integer?
    Private _Code_evremex_formule As Integer?
    Private _Code_evremex_base As Integer?
    Private _Code_produit_empliement As String
    Private _Code_formulation As String
    Private _Code_gescom As String
    Private _Obsolete As Boolean
    Private _Statut As Byte?

    ''' <summary>
    ''' These lists carry no Column or Association attribute, so LINQ to SQL neither loads nor saves
    ''' them. They stay Nothing until a caller or the XML deserializer fills them.
    ''' </summary>
    Private _NutrimentProduitRegional As List(Of NutrimentProduitRegional)
    Private _ObjectifMineral As List(Of ProduitRegionalObjectifMineral)
    Private _TypeFourrage As List(Of ProduitRegionalTypeFourrage)


    ''' <summary>
    ''' The XML element names differ from the property names, so renaming a property leaves the XML
    ''' unchanged, while changing an element name breaks reading of existing files. Storage points
    ''' LINQ to SQL at the private field, so it reads and writes the field directly and never runs
    ''' the property setter.
    ''' </summary>
    <XmlElement("CodeProduitRegional", Namespace:="")> _
    <Column(Storage:="_Code_produit_regional", IsPrimaryKey:=True)> _
    Public Property Code_produit_regional() As Integer
        Get
            Return Me._Code_produit_regional
        End Get
        Set(value As Integer)
            Me._Code_produit_regional = value
        End Set
    End Property

    <XmlElement("CodeRegion", Namespace:="")> _
    <Column(Storage:="_Code_region", IsPrimaryKey:=True)> _
    Public Property Code_region() As Integer
        Get
            Return Me._Code_region
        End Get
        Set(value As Integer)
            Me._Code_region = value
        End Set
    End Property

    ''' <summary>
    ''' This overrides the ProduitCommun member, so base-typed code reaches this field. CanBeNull
    ''' False matches the non-nullable Integer; 0 is the unset value.
    ''' </summary>
    <XmlElement("CodeCategorie", Namespace:="")> _
    <Column(Storage:="_Code_categorie", CanBeNull:=False)> _
    Public Overrides Property Code_categorie() As Integer
        Get
            Return Me._Code_categorie
        End Get
        Set(value As Integer)
            Me._Code_categorie = value
        End Set
    End Property

    <XmlElement("CodeMarque", Namespace:="")> _
    <Column(Storage:="_Code_marque")> _
    Public Property Code_marque() As Integer?
        Get
            Return Me._Code_marque
        End Get
        Set(value As Integer?)
            Me._Code_marque = value
        End Set
    End Property

    <XmlElement("CodeIngestibilite", Namespace:="")> _
   <Column(Storage:="_Code_ingestibilite", CanBeNull:=True)> _
    Public Property Code_ingestibilite() As Integer?
        Get
            Return Me._Code_ingestibilite
        End Get
        Set(value As Integer?)
            Me._Code_ingestibilite = value
        End Set
    End Property

    ''' <summary>
    ''' Valider rewrites this value in place (accent-free, upper case, trimmed) before any check,
    ''' even when validation then fails.
    ''' </summary>
    <XmlElement("Nom", Namespace:="")> _
    <Column(Storage:="_Nom", CanBeNull:=False)> _
    Public Overrides Property Nom() As String
        Get
            Return Me._Nom
        End Get
        Set(value As String)
            Me._Nom = value
        End Set
    End Property

    <XmlElement("DateCreation", Namespace:="")> _
    <Column(Storage:="_Date_creation", CanBeNull:=True)> _
    Public Overrides Property Date_creation() As Date?
        Get
            Return Me._Date_creation
        End Get
        Set(value As Date?)
            Me._Date_creation = value
        End Set
    End Property

    <XmlElement("DateModif", Namespace:="")> _
    <Column(Storage:="_Date_modif", CanBeNull:=True)> _
    Public Overrides Property Date_modif() As Date?
        Get
            Return Me._Date_modif
        End Get
        Set(value As Date?)
            Me._Date_modif = value
        End Set
    End Property

    ''' <summary>
    ''' GetPrixMB reads this field through Val, so a missing price gives 0.
    ''' </summary>
    <XmlElement("Prix_kg", Namespace:="")> _
    <Column(Storage:="_Prix_kg")> _
    Public Property Prix_kg() As Single?
        Get
            Return Me._Prix_kg
        End Get
        Set(value As Single?)
            Me._Prix_kg = value
        End Set
    End Property

    <XmlElement("Prix_ms", Namespace:="")> _
    <Column(Storage:="_Prix_ms", CanBeNull:=False)> _
    Public Property Prix_ms() As Boolean
        Get
            Return Me._Prix_ms
        End Get
        Set(value As Boolean)
            Me._Prix_ms = value
        End Set
    End Property

    <XmlElement("Ingestibilite", Namespace:="")> _
   <Column(Storage:="_Ingestibilite", CanBeNull:=True)> _
    Public Property Ingestibilite() As Boolean?
        Get
            Return Me._Ingestibilite
        End Get
        Set(value As Boolean?)
            Me._Ingestibilite = value
        End Set
    End Property

    <XmlElement("ConseilIncorporation", Namespace:="")> _
    <Column(Storage:="_Conseil_incorporation")> _
    Public Property Conseil_incorporation() As String
        Get
            Return Me._Conseil_incorporation
        End Get
        Set(value As String)
            Me._Conseil_incorporation = value
        End Set
    End Property

    <XmlElement("MiniIncorporation", Namespace:="")> _
    <Column(Storage:="_Mini_incorporation")> _
    Public Property Mini_incorporation() As Single?
        Get
            Return Me._Mini_incorporation
        End Get
        Set(value As Single?)
            Me._Mini_incorporation = value
        End Set
    End Property

    <XmlElement("Origine", Namespace:="")> _
    <Column(Storage:="_Origine", CanBeNull:=True)> _
    Public Property Origine() As String
        Get
            Return Me._Origine
        End Get
        Set(value As String)
            Me._Origine = value
        End Set
    End Property

    <XmlElement("CodeProduitOrig", Namespace:="")> _
    <Column(Storage:="_Code_produit_orig", IsPrimaryKey:=False, CanBeNull:=True)> _
    Public Property Code_produit_orig() As Integer?
        Get
            Return Me._Code_produit_orig
        End Get
        Set(value As Integer?)
            Me._Code_produit_orig = value
        End Set
    End Property

    <XmlElement("CodeEntiteOrig", Namespace:="")> _
    <Column(Storage:="_Code_entite_orig", IsPrimaryKey:=False, CanBeNull:=True)> _
    Public Property Code_entite_orig() As Integer?
        Get
            Return Me._Code_entite_orig
        End Get
        Set(value As Integer?)
            Me._Code_entite_orig = value
        End Set
    End Property

    <XmlElement("CodeGammeMineral", Namespace:="")> _
    <Column(Storage:="_Code_gamme_mineral")> _
    Public Overrides Property Code_gamme_mineral() As Integer?
        Get
            Return Me._Code_gamme_mineral
        End Get
        Set(value As Integer?)
            Me._Code_gamme_mineral = value
        End Set
    End Property

    <XmlElement("MineralCarte", Namespace:="")> _
   <Column(Storage:="_Mineral_carte", CanBeNull:=False)> _
    Public Property Mineral_carte() As Boolean
        Get
            Return Me._Mineral_carte
        End Get
        Set(value As Boolean)
            Me._Mineral_carte = value
        End Set
    End Property

    <XmlElement("MineralCarteMP", Namespace:="")> _
    <Column(Storage:="_Mineral_carte_mp", CanBeNull:=False)> _
    Public Property Mineral_carte_mp() As Boolean
        Get
            Return Me._Mineral_carte_mp
        End Get
        Set(value As Boolean)
            Me._Mineral_carte_mp = value
        End Set
    End Property

    <XmlElement("Contraint", Namespace:="")> _
    <Column(Storage:="_Contraint", CanBeNull:=False)> _
    Public Property Contraint() As Boolean
        Get
            Return Me._Contraint
        End Get
        Set(value As Boolean)
            Me._Contraint = value
        End Set
    End Property

    <XmlElement("NbDecimales", Namespace:="")> _
    <Column(Storage:="_Nb_decimales", CanBeNull:=True)> _
    Public Property Nb_decimales() As Integer?
        Get
            Return Me._Nb_decimales
        End Get
        Set(value As Integer?)
            Me._Nb_decimales = value
        End Set
    End Property

    <XmlElement("CodeEvremexFormule", Namespace:="")> _
    <Column(Storage:="_Code_evremex_formule", IsPrimaryKey:=False, CanBeNull:=True)> _
    Public Property Code_evremex_formule() As Integer?
        Get
            Return Me._Code_evremex_formule
        End Get
        Set(value As Integer?)
            Me._Code_evremex_formule = value
        End Set
    End Property

    <XmlElement("CodeEvremexBase", Namespace:="")> _
    <Column(Storage:="_Code_evremex_base", IsPrimaryKey:=False, CanBeNull:=True)> _
    Public Property Code_evremex_base() As Integer?
        Get
            Return Me._Code_evremex_base
        End Get
        Set(value As Integer?)
            Me._Code_evremex_base = value
        End Set
    End Property

    <XmlElement("CodeProduitEmpilement", Namespace:="")> _
    <Column(Storage:="_Code_produit_empliement", IsPrimaryKey:=False)> _
    Public Property Code_produit_empliement() As String
        Get
            Return Me._Code_produit_empliement
        End Get
        Set(value As String)
            Me._Code_produit_empliement = value
        End Set
    End Property

    <XmlElement("CodeFormulation", Namespace:="")> _
    <Column(Storage:="_Code_formulation")> _
    Public Property Code_formulation() As String
        Get
            Return Me._Code_formulation
        End Get
        Set(value As String)
            Me._Code_formulation = value
        End Set
    End Property

    <XmlElement("CodeGescom", Namespace:="")> _
    <Column(Storage:="_Code_gescom")> _
    Public Property Code_gescom() As String
        Get
            Return Me._Code_gescom
        End Get
        Set(value As String)
            Me._Code_gescom = value
        End Set
    End Property

    <XmlElement("Obsolete", Namespace:="")> _
    <Column(Storage:="_Obsolete")> _
    Public Overrides Property Obsolete() As Boolean
        Get
            Return Me._Obsolete
        End Get
        Set(value As Boolean)
            Me._Obsolete = value
        End Set
    End Property

    ''' <summary>
    ''' With no XmlElement attribute the serializer still writes this public read/write property,
    ''' using its property name as the element name.
    ''' </summary>
    <Column(Storage:="_Statut")> _
    Public Overrides Property Statut() As Byte?
        Get
            Return Me._Statut
        End Get
        Set(value As Byte?)
            Me._Statut = value
        End Set
    End Property

    ''' <summary>
    ''' XmlArrayItem names each child element, and the wrapping element takes the property name.
    ''' IsNullable False means Nothing entries are not written as nil elements.
    ''' </summary>
    <XmlArrayItem("NutrimentProduitRegional", IsNullable:=False)> _
    Public Property NutrimentProduitRegional() As List(Of NutrimentProduitRegional)
        Get
            Return Me._NutrimentProduitRegional
        End Get
        Set(value As List(Of NutrimentProduitRegional))
            Me._NutrimentProduitRegional = value
        End Set
    End Property

    <XmlArrayItem("ObjectifMineral", IsNullable:=False)> _
    Public Property ObjectifMineral() As List(Of ProduitRegionalObjectifMineral)
        Get
            Return Me._ObjectifMineral
        End Get
        Set(value As List(Of ProduitRegionalObjectifMineral))
            Me._ObjectifMineral = value
        End Set
    End Property

    <XmlArrayItem("TypeFourrage", IsNullable:=False)> _
    Public Property TypeFourrage() As List(Of ProduitRegionalTypeFourrage)
        Get
            Return Me._TypeFourrage
        End Get
        Set(value As List(Of ProduitRegionalTypeFourrage))
            Me._TypeFourrage = value
        End Set
    End Property

    ''' <summary>
    ''' MemberwiseClone copies fields one by one. The child lists, ListeNutriments and the entities
    ''' behind the EntityRef fields are shared between the original and the copy, so adding a row to
    ''' one product's list changes the other's too.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Return Me.MemberwiseClone()
    End Function

    ''' <summary>
    ''' A typed wrapper over Clone, which returns Object because it overrides the base signature.
    ''' </summary>
    Public Function CloneProduit() As ProduitRegional
        Return DirectCast(Me.Clone(), ProduitRegional)
    End Function

    ''' <summary>
    ''' These four mapped columns have no XmlElement attribute, so XML uses their property names.
    ''' </summary>
    Private _Prix_affichage As Single?
    <Column(Storage:="_Prix_affichage")> _
    Public Property Prix_affichage() As Single?
        Get
            Return Me._Prix_affichage
        End Get
        Set(value As Single?)
            Me._Prix_affichage = value
        End Set
    End Property

    Private _Compose As Boolean?
    <Column(Storage:="_Compose")> _
    Public Property Compose() As Boolean?
        Get
            Return Me._Compose
        End Get
        Set(value As Boolean?)
            Me._Compose = value
        End Set
    End Property

    Private _Myriade As Boolean?
    <Column(Storage:="_Myriade")> _
    Public Property Myriade() As Boolean?
        Get
            Return Me._Myriade
        End Get
        Set(value As Boolean?)
            Me._Myriade = value
        End Set
    End Property

    Private _Indisponible As Boolean
    <Column(Storage:="_Indisponible")> _
    Public Property Indisponible() As Boolean
        Get
            Return Me._Indisponible
        End Get
        Set(value As Boolean)
            Me._Indisponible = value
        End Set
    End Property

    ''' <summary>
    ''' Each association property pairs an EntityRef with the key property named in ThisKey. The
    ''' other side's key defaults to that type's primary key. The setter stores the entity and
    ''' copies its code into the key field. Setting Categorie 7 makes Code_categorie 7, while
    ''' setting Nothing leaves the old code in place.
    ''' </summary>
    Private _CategorieX As EntityRef(Of Categorie)
    <Association(Storage:="_CategorieX", ThisKey:="Code_categorie")> _
    Public Property CategorieX() As Categorie
        Get
            Return Me._CategorieX.Entity
        End Get
        Set(value As Categorie)
            Me._CategorieX.Entity = value
            If Not IsNothing(value) Then Me._Code_categorie = value.Code_categorie
        End Set
    End Property

    ''' <summary>
    ''' Works like CategorieX: a non-Nothing Marque copies its Code_marque into the nullable key,
    ''' and Nothing leaves the key as it was.
    ''' </summary>
    Private _MarqueX As EntityRef(Of Marque)
    <Association(Storage:="_MarqueX", ThisKey:="Code_marque")> _
    Public Property MarqueX() As Marque
        Get
            Return Me._MarqueX.Entity
        End Get
        Set(value As Marque)
            Me._MarqueX.Entity = value
            If Not IsNothing(value) Then Me._Code_marque = value.Code_marque
        End Set
    End Property

    ''' <summary>
    ''' Works like CategorieX, for the nullable ingestibility code.
    ''' </summary>
    Private _IngestibiliteX As EntityRef(Of Ingestibilite)
    <Association(Storage:="_IngestibiliteX", ThisKey:="Code_ingestibilite")> _
    Public Property IngestibiliteX() As Ingestibilite
        Get
            Return Me._IngestibiliteX.Entity
        End Get
        Set(value As Ingestibilite)
            Me._IngestibiliteX.Entity = value
            If Not IsNothing(value) Then Me._Code_ingestibilite = value.Code_ingestibilite
        End Set
    End Property

    ''' <summary>
    ''' This overrides the base association, so mineral-range lookups made through ProduitCommun
    ''' resolve here and write _Code_gamme_mineral.
    ''' </summary>
    Private _GammeMineralX As EntityRef(Of GammeMineral)
    <Association(Storage:="_GammeMineralX", ThisKey:="Code_gamme_mineral")> _
    Public Overrides Property GammeMineralX() As GammeMineral
        Get
            Return Me._GammeMineralX.Entity
        End Get
        Set(value As GammeMineral)
            Me._GammeMineralX.Entity = value
            If Not IsNothing(value) Then Me._Code_gamme_mineral = value.Code_gamme_mineral
        End Set
    End Property

    ''' <summary>
    ''' Setting a Region rewrites half of the primary key, which moves the product to that region's
    ''' key.
    ''' </summary>
    Private _RegionX As EntityRef(Of Region)
    <Association(Storage:="_RegionX", ThisKey:="Code_region")> _
    Public Property RegionX() As Region
        Get
            Return Me._RegionX.Entity
        End Get
        Set(value As Region)
            Me._RegionX.Entity = value
            If Not IsNothing(value) Then Me._Code_region = value.Code_region
        End Set
    End Property

    ''' <summary>
    ''' Values the screens and the mineral calculation work with; not stored: the share of the raw
    ''' material in the formula (Coeff, CoeffMB), the display colour, the transfer mark and the
    ''' nutrient rows of the product and of a transfer.
    ''' </summary>
    Public Property Coeff As Single
    Public Property CoeffMB As Single
    Public Property Couleur As Integer
    Public Property EstTransfere As Boolean
    Public Property ListeNutriments As List(Of Global.LansaTro.NutrimentProduitRegional)
    Public Property ListeNutrimentsTransfert As List(Of Nutriment)

    ''' <summary>
    ''' A read-only alias of the product code with no Column attribute. LINQ to SQL does not map it,
    ''' and XmlSerializer skips read-only properties.
    ''' </summary>
    Public ReadOnly Property CodeProduit As Integer
        Get
            Return Me._Code_produit_regional
        End Get
    End Property

    ''' <summary>
    ''' Price on an as-fed basis from the product's dry matter (nutrient 1, in %); without a dry
    ''' matter the price is returned unchanged.
    ''' </summary>
    Public Function GetPrixMB() As Single
        ' Each call runs a query filtered on both key parts and the dry-matter nutrient code, and
        ' takes the first value. When no row matches, FirstOrDefault gives Nothing for the
        ' nullable Single.
        Dim ms As Single? = (From n In Declarations.db.NutrimentProduitRegional
                             Where n.Code_produit_regional = Me._Code_produit_regional And n.Code_region = Me._Code_region And n.Code_nutriment = Declarations.CodesNutriments.MS
                             Select n.Valeur).FirstOrDefault
        ' A missing or zero dry matter returns the per-kg price as is. This also avoids
        ' multiplying by an empty value.
        If Val(ms) = 0 Then Return Val(Me._Prix_kg)
        ' The dry matter is a percentage. For example, a price of 200 with a dry matter of 88
        ' gives 200 * 88 / 100 = 176.
        Return Val(Me._Prix_kg) * ms.Value / 100
    End Function

    ''' <summary>
    ''' Copies every writable public property of origin's runtime type onto this object through
    ''' reflection. A Nothing origin does nothing. Lists and entities are copied as references, not
    ''' duplicated.
    ''' </summary>
    Public Sub CopyFrom(ByRef origin As ProduitRegional)
        If Not IsNothing(origin) Then
            For Each prp As Reflection.PropertyInfo In origin.GetType.GetProperties
                ' A property whose get or set throws is skipped silently. The loop goes on, and
                ' that property keeps its previous value on this object.
                Try
                    ' The association setters run here too, so a copied entity also rewrites its
                    ' key field. GetProperties does not promise any order, so the code and entity
                    ' copies may run in either order.
                    If prp.CanWrite Then prp.SetValue(Me, prp.GetValue(origin, Nothing), Nothing)
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

    Public Sub SetCodeProduit()
        ' Only the product half of the key is assigned here. The region half comes from
        ' SetCodeEntite or from the caller.
        Code_produit_regional = NewCode("PRODUIT_REGIONAL")
    End Sub

    ''' <summary>
    ''' The name is normalised as for the other product levels before the checks; a new product may
    ''' not reuse an existing name, an edited one may keep its own. A category is required.
    ''' </summary>
    Public Function Valider(Optional ByVal modification As Boolean = False) As Boolean
        ' For example, " orge " becomes "ORGE". A name that is only spaces ends up empty and fails
        ' the next test.
        Nom = Trim(UCase(SansAccents(Nom)))
        If Len(Nom) = 0 Then
            AfficherMessageErreur(Declarations.TypeMessage.ERREUR_CHAMP_VIDE, "de produit correct")
            Return False
        End If
        ' RenvoieCode returns the code under which the name already exists, as a string. The empty
        ' string means the name is unused.
        Dim codeExistant As String = RenvoieCode(Nom, "PRODUIT_REGIONAL")
        ' A duplicate is accepted only when editing and the match is this product's own code.
        ' Editing product 12 with a match of "12" passes. A new product, or product 15 matching
        ' "12", fails. The match compares the product code alone, not the region.
        If codeExistant <> "" And Not (modification And codeExistant = Code_produit_regional.ToString) Then
            AfficherMessageErreur(Declarations.TypeMessage.ERREUR_DOUBLON, "")
            Return False
        End If
        ' 0 is the Integer default, so a category that was never set is caught here.
        If Code_categorie = 0 Then
            AfficherMessageErreur(Declarations.TypeMessage.ERREUR_SELECTION, "la catégorie")
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns only the product half of the composite key. The region is not part of the result.
    ''' </summary>
    Public Overrides Function GetCode() As Integer
        Return Me._Code_produit_regional
    End Function

    ''' <summary>
    ''' The base class asks each level for a new code through this method, and here that routes to
    ''' SetCodeProduit.
    ''' </summary>
    Public Overrides Sub SetNewCode()
        SetCodeProduit()
    End Sub

    ''' <summary>
    ''' A product created through the base class starts in the CODE_REGION_BASE region.
    ''' </summary>
    Public Overrides Sub SetCodeEntite()
        Code_region = CODE_REGION_BASE
    End Sub

    ''' <summary>
    ''' A national source gives "N" with its country, a worldwide one "M"; any other source clears
    ''' the origin.
    ''' </summary>
    Public Overrides Sub SetOrigine(ByVal source As ProduitCommun)
        ' Each TypeOf test guarantees that its DirectCast succeeds. A national source records both
        ' its product and its country.
        If TypeOf source Is ProduitNational Then
            Origine = "N"
            Code_produit_orig = DirectCast(source, ProduitNational).Code_produit_national
            Code_entite_orig = DirectCast(source, ProduitNational).Code_pays
        ElseIf TypeOf source Is ProduitMondial Then
            Origine = "M"
            Code_produit_orig = DirectCast(source, ProduitMondial).Code_produit_mondial
            Code_entite_orig = Nothing
        Else
            ' A Nothing source also lands here, because TypeOf on Nothing is False.
            SupprimerOrigine()
        End If
    End Sub

    ''' <summary>
    ''' The origin becomes "R" with both source codes emptied, so the product no longer points at
    ''' another level.
    ''' </summary>
    Public Overrides Sub SupprimerOrigine()
        Origine = "R"
        Code_produit_orig = Nothing
        Code_entite_orig = Nothing
    End Sub

    ''' <summary>
    ''' A lowercase label for this level, distinct from the SQL table name given in the Table
    ''' attribute.
    ''' </summary>
    Public Overrides Function GetTable() As String
        Return "regional"
    End Function

End Class

'-------------------------------------------------------------------
<Table(Name:="PRODUIT_REGIONAL_OBJECTIF_MINERAL")> _
Public Class ProduitRegionalObjectifMineral
    ''' <summary>
    ''' Each row links one regional product to one mineral objective. The three key columns together
    ''' form the primary key, so a product can hold one row per objective. There is no Association
    ''' attribute, so rows are matched to their product only by equal code values.
    ''' </summary>
    Private _Code_produit_regional As Integer
    Private _Code_region As Integer
    Private _Code_objectif_mineral As Integer
    Private _Statut As Byte?

    <XmlElement("CodeProduitRegional", Namespace:="")> _
    <Column(Storage:="_Code_produit_regional", IsPrimaryKey:=True)> _
    Public Property Code_produit_regional() As Integer
        Get
            Return Me._Code_produit_regional
        End Get
        Set(value As Integer)
            Me._Code_produit_regional = value
        End Set
    End Property

    <XmlElement("CodeRegion", Namespace:="")> _
    <Column(Storage:="_Code_region", IsPrimaryKey:=True)> _
    Public Property Code_region() As Integer
        Get
            Return Me._Code_region
        End Get
        Set(value As Integer)
            Me._Code_region = value
        End Set
    End Property

    ''' <summary>
    ''' No XmlElement attribute, so XML uses the property name for this key part.
    ''' </summary>
    <Column(Storage:="_Code_objectif_mineral", IsPrimaryKey:=True)> _
    Public Property Code_objectif_mineral() As Integer
        Get
            Return Me._Code_objectif_mineral
        End Get
        Set(value As Integer)
            Me._Code_objectif_mineral = value
        End Set
    End Property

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

'-------------------------------------------------------------------
<Table(Name:="PRODUIT_REGIONAL_TYPE_FOURRAGE")> _
Public Class ProduitRegionalTypeFourrage
    ''' <summary>
    ''' Each row links one regional product to one forage type, keyed on all three codes like
    ''' ProduitRegionalObjectifMineral. Rows reach their product only by matching the product code
    ''' and region code.
    ''' </summary>
    Private _Code_produit_regional As Integer
    Private _Code_region As Integer
    Private _Code_type_fourrage As Integer
    Private _Statut As Byte?

    <XmlElement("CodeProduitRegional", Namespace:="")> _
    <Column(Storage:="_Code_produit_regional", IsPrimaryKey:=True)> _
    Public Property Code_produit_regional() As Integer
        Get
            Return Me._Code_produit_regional
        End Get
        Set(value As Integer)
            Me._Code_produit_regional = value
        End Set
    End Property

    <XmlElement("CodeRegion", Namespace:="")> _
    <Column(Storage:="_Code_region", IsPrimaryKey:=True)> _
    Public Property Code_region() As Integer
        Get
            Return Me._Code_region
        End Get
        Set(value As Integer)
            Me._Code_region = value
        End Set
    End Property

    ''' <summary>
    ''' No XmlElement attribute, so XML uses the property name for this key part.
    ''' </summary>
    <Column(Storage:="_Code_type_fourrage", IsPrimaryKey:=True)> _
    Public Property Code_type_fourrage() As Integer
        Get
            Return Me._Code_type_fourrage
        End Get
        Set(value As Integer)
            Me._Code_type_fourrage = value
        End Set
    End Property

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
