' Holds one ration calculation as a plain data object that serves two mappings at once. LINQ to
' SQL maps the scalar properties to columns of the CALCUL table, and XmlSerializer writes and
' reads the whole object as XML, including its child lists and two nested calculations. The scalar
' properties carry both Column and XmlElement attributes. The list and nested-object properties
' carry only XML attributes, so a database load fills the scalar part and leaves the child
' collections untouched. No getter or setter holds logic; each passes straight through to its
' private field, and Clone and CloneCalcul give a shallow copy of the whole object.
Imports System.Data.Linq.Mapping
Imports System.Xml.Serialization


Namespace Rations.Database
<Table(Name:="CALCUL")>
Partial Public Class Calcul
    Implements ICloneable

    ''' <summary>
    ''' Backing fields named in each Column's Storage argument. LINQ to SQL reads and writes these
    ''' fields directly when it materializes or saves a row, so any check later added to a property
    ''' setter would not run for rows loaded from the database.
    ''' </summary>
    Private _Code_calcul As Integer
    Private _Code_user As Integer
    Private _Code_region_user As Integer
    Private _Nom As String
    Private _Description As String
    Private _Date_creation As DateTime
    ''' <summary>
    ''' Nullable(Of ...) fields correspond to values that may be absent, and Nothing is distinct
    ''' from 0 or False. The non-nullable Integer, Boolean and DateTime fields instead hold their
    ''' type's default (0, False, Date.MinValue) until assigned.
    ''' </summary>
    Private _Date_derniere_utilisation As Nullable(Of DateTime)
    Private _Code_option_calcul As Integer
    Private _Code_option_calcul_mineral As Integer
    Private _Code_methode_calcul As Integer
    Private _Code_eleveur As Integer
    Private _Code_production As Nullable(Of Integer)
    Private _Code_niveau As Nullable(Of Integer)
    Private _Code_race As Nullable(Of Integer)
    Private _Besoin_msti As Nullable(Of Single)
    Private _Besoin_msfi As Nullable(Of Single)
    Private _GMQ_bande As Nullable(Of Integer)
    Private _Code_modele As Nullable(Of Integer)
    Private _Cumul_ci As Nullable(Of Boolean)
    Private _Dispersion_elevee As Nullable(Of Boolean)
    Private _Valide As Nullable(Of Boolean)
    Private _Date_debut_application As Nullable(Of DateTime)
    Private _Date_fin_application As Nullable(Of DateTime)
    Private _Prix_vente_litre As Nullable(Of Single)
    Private _Type_couverture As Nullable(Of Integer)
    Private _Quel_besoin As Nullable(Of Integer)
    Private _Niveau_maximum_complementation As Nullable(Of Integer)
    Private _Apport_oligo_elements As Nullable(Of Boolean)
    ''' <summary>
    ''' A plain Boolean with no unset state, unlike the nullable flags around it; an object never
    ''' given a value reads False.
    ''' </summary>
    Private _Plan_rationnement As Boolean
    Private _Code_calcul_fin As Nullable(Of Integer)
    Private _Code_calcul_prec As Nullable(Of Integer)
    Private _Date_archivage As Nullable(Of DateTime)
    Private _Projet_data As Boolean
    Private _Commentaire_optiphibre As String
    Private _Poids_reference As Nullable(Of Integer)
    Private _Quantite_melange As Nullable(Of Integer)
    Private _Statut As Nullable(Of Byte)
    Private _Archive As Nullable(Of Boolean)
    Private _Code_periode As Nullable(Of Integer)
    Private _Code_type_ration As Nullable(Of Integer)
    Private _Code_phase As Integer
    Private _Code_evremex_CDC As Nullable(Of Integer)
    Private _Code_evremex_recette_parametres As Nullable(Of Integer)
    Private _Date_calcul_prix_evremex As Nullable(Of DateTime)
    ''' <summary>
    ''' These child collections have no Column attribute, so LINQ to SQL never fills them. They
    ''' start as Nothing and stay Nothing until a caller or the XmlSerializer assigns a list, so
    ''' code reading them must handle Nothing.
    ''' </summary>
    Private _Criteres As Generic.List(Of CalculCritere)
    Private _CriteresEconomiques As Generic.List(Of CalculCritereEconomique)
    Private _CriteresElevage As Generic.List(Of CalculCritereElevage)
    Private _ActionsCalcul As Generic.List(Of CalculActionCalcul)
    Private _ApportBesoin As Generic.List(Of CalculApportBesoin)
    Private _Indicateur As Generic.List(Of IndicateurCalcul)
    Private _IndicateurEconomique As Generic.List(Of CalculLigneIndicateurEconomique)
    ''' <summary>
    ''' A single child object rather than a list. It is also outside the column mapping and is
    ''' Nothing until assigned.
    ''' </summary>
    Private _EffetEnvironnement As EffetEnvironnementCalcul
    Private _NiveauCI As Generic.List(Of NiveauCIRobotCalcul)
    Private _ProduitCalcul As Generic.List(Of ProduitCalcul)
    Private _ProduitInfo As Generic.List(Of ProduitCalculInfo)
    Private _PeriodeEngraissement As Generic.List(Of CalculPeriodeEngraissement)
    Private _Commentaire As Generic.List(Of CommentaireCalcul)
    Private _NutrimentCalcul As Generic.List(Of NutrimentCalcul)
    Private _NutrimentProduitCalcul As Generic.List(Of NutrimentProduitCalcul)
    Private _QuantiteCalcul As Generic.List(Of QuantiteCalcul)
    ''' <summary>
    ''' Nested calculations of this same type, so one Calcul can lead to others in a chain or tree.
    ''' XmlSerializer follows these references recursively, and a Calcul that reaches itself through
    ''' them makes serialization fail with an exception instead of looping.
    ''' </summary>
    Private _RationAlternative As Calcul
    Private _RationFinEngraissement As Calcul

#Region "Donnee persistante"
    ''' <summary>
    ''' First part of the three-column composite key, together with Code_user and Code_region_user.
    ''' LINQ to SQL identifies and tracks a row by all three, so two objects with equal Code_calcul
    ''' but a different user or region are different rows.
    ''' </summary>
    <XmlElement("CodeCalcul", Namespace:="")> <Column(Storage:="_Code_calcul", IsPrimaryKey:=True)> Public Property Code_calcul() As Integer
        Get
            Return _Code_calcul
        End Get
        Set(ByVal value As Integer)
            _Code_calcul = value
        End Set
    End Property

    ''' <summary>
    ''' Second key column. LINQ to SQL does not allow a key member of a tracked object to change, so
    ''' assign the key before inserting or attaching.
    ''' </summary>
    <XmlElement("CodeUser", Namespace:="")> <Column(Storage:="_Code_user", IsPrimaryKey:=True)> Public Property Code_user() As Integer
        Get
            Return _Code_user
        End Get
        Set(ByVal value As Integer)
            _Code_user = value
        End Set
    End Property

    ''' <summary>
    ''' Third key column. All three key properties also travel in the XML, so a deserialized object
    ''' carries its full key.
    ''' </summary>
    <XmlElement("CodeRegionUser", Namespace:="")> <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)> Public Property Code_region_user() As Integer
        Get
            Return _Code_region_user
        End Get
        Set(ByVal value As Integer)
            _Code_region_user = value
        End Set
    End Property

    ''' <summary>
    ''' Declared non-null for the column, unlike Description. Namespace:="" on this and every other
    ''' XmlElement puts the element in no namespace, whatever default namespace the serializer is
    ''' given.
    ''' </summary>
    <XmlElement("Nom", Namespace:="")> <Column(Storage:="_Nom", CanBeNull:=False)> Public Property Nom() As String
        Get
            Return _Nom
        End Get
        Set(ByVal value As String)
            _Nom = value
        End Set
    End Property

    ''' <summary>
    ''' A Nothing string is left out of the XML entirely rather than written as an empty element, so
    ''' reading it back gives Nothing, not an empty string.
    ''' </summary>
    <XmlElement("Description", Namespace:="")> <Column(Storage:="_Description")> Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            _Description = value
        End Set
    End Property

    ''' <summary>
    ''' A plain DateTime, so an object never given a creation date holds Date.MinValue instead of
    ''' Nothing, and that value is what both the column mapping and the XML carry.
    ''' </summary>
    <XmlElement("DateCreation", Namespace:="")> <Column(Storage:="_Date_creation", CanBeNull:=False)> Public Property Date_creation() As Date
        Get
            Return _Date_creation
        End Get
        Set(ByVal value As Date)
            _Date_creation = value
        End Set
    End Property

    <XmlElement("DateDerniereUtilisation", Namespace:="")> <Column(Storage:="_Date_derniere_utilisation")> Public Property Date_derniere_utilisation() As Date?
        Get
            Return _Date_derniere_utilisation
        End Get
        Set(ByVal value As Date?)
            _Date_derniere_utilisation = value
        End Set
    End Property

    ''' <summary>
    ''' This and the next three non-nullable Integer codes read 0 until assigned, and that cannot be
    ''' told apart from a stored 0.
    ''' </summary>
    <XmlElement("CodeOptionCalcul", Namespace:="")> <Column(Storage:="_Code_option_calcul", CanBeNull:=False)> Public Property Code_option_calcul() As Integer
        Get
            Return _Code_option_calcul
        End Get
        Set(ByVal value As Integer)
            _Code_option_calcul = value
        End Set
    End Property

    <XmlElement("CodeOptionCalculMineral", Namespace:="")> <Column(Storage:="_Code_option_calcul_mineral", CanBeNull:=False)> Public Property Code_option_calcul_mineral() As Integer
        Get
            Return _Code_option_calcul_mineral
        End Get
        Set(ByVal value As Integer)
            _Code_option_calcul_mineral = value
        End Set
    End Property

    <XmlElement("CodeMethodeCalcul", Namespace:="")> <Column(Storage:="_Code_methode_calcul", CanBeNull:=False)> Public Property Code_methode_calcul() As Integer
        Get
            Return _Code_methode_calcul
        End Get
        Set(ByVal value As Integer)
            _Code_methode_calcul = value
        End Set
    End Property

    <XmlElement("CodeEleveur", Namespace:="")> <Column(Storage:="_Code_eleveur", CanBeNull:=False)> Public Property Code_eleveur() As Integer
        Get
            Return _Code_eleveur
        End Get
        Set(ByVal value As Integer)
            _Code_eleveur = value
        End Set
    End Property

    ''' <summary>
    ''' From here on the codes are Integer?, so Nothing means no value was set. The XML and the
    ''' column keep that apart from 0.
    ''' </summary>
    <XmlElement("CodeProduction", Namespace:="")> <Column(Storage:="_Code_production")> Public Property Code_production() As Integer?
        Get
            Return _Code_production
        End Get
        Set(ByVal value As Integer?)
            _Code_production = value
        End Set
    End Property

    <XmlElement("CodeNiveau", Namespace:="")> <Column(Storage:="_Code_niveau")> Public Property Code_niveau() As Integer?
        Get
            Return _Code_niveau
        End Get
        Set(ByVal value As Integer?)
            _Code_niveau = value
        End Set
    End Property

    <XmlElement("CodeRace", Namespace:="")> <Column(Storage:="_Code_race")> Public Property Code_race() As Integer?
        Get
            Return _Code_race
        End Get
        Set(ByVal value As Integer?)
            _Code_race = value
        End Set
    End Property

    ''' <summary>
    ''' Single? gives single-precision values; for example 12.3 is held as the nearest float, not
    ''' exactly, both in memory and in the XML output.
    ''' </summary>
    <XmlElement("BesoinMSTI", Namespace:="")> <Column(Storage:="_Besoin_msti")> Public Property Besoin_msti() As Single?
        Get
            Return _Besoin_msti
        End Get
        Set(ByVal value As Single?)
            _Besoin_msti = value
        End Set
    End Property

    <XmlElement("BesoinMSFI", Namespace:="")> <Column(Storage:="_Besoin_msfi")> Public Property Besoin_msfi() As Single?
        Get
            Return _Besoin_msfi
        End Get
        Set(ByVal value As Single?)
            _Besoin_msfi = value
        End Set
    End Property

    <XmlElement("GMQBande", Namespace:="")> <Column(Storage:="_GMQ_bande")> Public Property GMQ_bande() As Integer?
        Get
            Return _GMQ_bande
        End Get
        Set(ByVal value As Integer?)
            _GMQ_bande = value
        End Set
    End Property

    <XmlElement("CodeModele", Namespace:="")> <Column(Storage:="_Code_modele")> Public Property Code_modele() As Integer?
        Get
            Return _Code_modele
        End Get
        Set(ByVal value As Integer?)
            _Code_modele = value
        End Set
    End Property

    ''' <summary>
    ''' A three-state flag in which Nothing, False and True are distinct. In a VB If test, Nothing
    ''' behaves like False, so code that must treat unset differently has to check HasValue first.
    ''' </summary>
    <XmlElement("CumulCi", Namespace:="")> <Column(Storage:="_Cumul_ci")> Public Property Cumul_ci() As Boolean?
        Get
            Return _Cumul_ci
        End Get
        Set(ByVal value As Boolean?)
            _Cumul_ci = value
        End Set
    End Property

    <XmlElement("DispersionElevee", Namespace:="")> <Column(Storage:="_Dispersion_elevee")> Public Property Dispersion_elevee() As Boolean?
        Get
            Return _Dispersion_elevee
        End Get
        Set(ByVal value As Boolean?)
            _Dispersion_elevee = value
        End Set
    End Property

    <XmlElement("Valide", Namespace:="")> <Column(Storage:="_Valide")> Public Property Valide() As Boolean?
        Get
            Return _Valide
        End Get
        Set(ByVal value As Boolean?)
            _Valide = value
        End Set
    End Property

    <XmlElement("DateDebutApplication", Namespace:="")> <Column(Storage:="_Date_debut_application")> Public Property Date_debut_application() As Date?
        Get
            Return _Date_debut_application
        End Get
        Set(ByVal value As Date?)
            _Date_debut_application = value
        End Set
    End Property

    <XmlElement("DateFinApplication", Namespace:="")> <Column(Storage:="_Date_fin_application")> Public Property Date_fin_application() As Date?
        Get
            Return _Date_fin_application
        End Get
        Set(ByVal value As Date?)
            _Date_fin_application = value
        End Set
    End Property

    <XmlElement("PrixVenteLitre", Namespace:="")> <Column(Storage:="_Prix_vente_litre")> Public Property Prix_vente_litre() As Single?
        Get
            Return _Prix_vente_litre
        End Get
        Set(ByVal value As Single?)
            _Prix_vente_litre = value
        End Set
    End Property

    <XmlElement("TypeCouverture", Namespace:="")> <Column(Storage:="_Type_couverture")> Public Property Type_couverture() As Integer?
        Get
            Return _Type_couverture
        End Get
        Set(ByVal value As Integer?)
            _Type_couverture = value
        End Set
    End Property

    <XmlElement("QuelBesoin", Namespace:="")> <Column(Storage:="_Quel_besoin")> Public Property Quel_besoin() As Integer?
        Get
            Return _Quel_besoin
        End Get
        Set(ByVal value As Integer?)
            _Quel_besoin = value
        End Set
    End Property

    <XmlElement("NiveauMaximumComplementation", Namespace:="")> <Column(Storage:="_Niveau_maximum_complementation")> Public Property Niveau_maximum_complementation() As Integer?
        Get
            Return _Niveau_maximum_complementation
        End Get
        Set(ByVal value As Integer?)
            _Niveau_maximum_complementation = value
        End Set
    End Property

    <XmlElement("ApportOligoElements", Namespace:="")> <Column(Storage:="_Apport_oligo_elements")> Public Property Apport_oligo_elements() As Boolean?
        Get
            Return _Apport_oligo_elements
        End Get
        Set(ByVal value As Boolean?)
            _Apport_oligo_elements = value
        End Set
    End Property

    ''' <summary>
    ''' A plain Boolean and marked non-null for the column, so saving always stores True or False.
    ''' </summary>
    <XmlElement("PlanRationnement", Namespace:="")> <Column(Storage:="_Plan_rationnement", CanBeNull:=False)> Public Property Plan_rationnement() As Boolean
        Get
            Return _Plan_rationnement
        End Get
        Set(ByVal value As Boolean)
            _Plan_rationnement = value
        End Set
    End Property

    ''' <summary>
    ''' Has no XmlElement attribute, but XmlSerializer still writes every public read/write
    ''' property, so this one appears under the element name Code_calcul_fin taken from the
    ''' property.
    ''' </summary>
    <Column(Storage:="_Code_calcul_fin")> Public Property Code_calcul_fin() As Integer?
        Get
            Return _Code_calcul_fin
        End Get
        Set(ByVal value As Integer?)
            _Code_calcul_fin = value
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as Code_calcul_fin: mapped as a column and written to XML under its own
    ''' property name, Code_calcul_prec.
    ''' </summary>
    <Column(Storage:="_Code_calcul_prec")> Public Property Code_calcul_prec() As Integer?
        Get
            Return _Code_calcul_prec
        End Get
        Set(ByVal value As Integer?)
            _Code_calcul_prec = value
        End Set
    End Property

    ''' <summary>
    ''' CanBeNull:=True restates what the Date? type already allows.
    ''' </summary>
    <XmlElement("DateArchivage", Namespace:="")> <Column(Storage:="_Date_archivage", CanBeNull:=True)> Public Property Date_archivage() As Date?
        Get
            Return _Date_archivage
        End Get
        Set(ByVal value As Date?)
            _Date_archivage = value
        End Set
    End Property

    ''' <summary>
    ''' A plain Boolean, so a Calcul built in code or read from XML without this element reads
    ''' False.
    ''' </summary>
    <XmlElement("ProjetData", Namespace:="")> <Column(Storage:="_Projet_data")> Public Property Projet_data() As Boolean
        Get
            Return _Projet_data
        End Get
        Set(ByVal value As Boolean)
            _Projet_data = value
        End Set
    End Property

    <XmlElement("CommentaireOptiphibre", Namespace:="")> <Column(Storage:="_Commentaire_optiphibre")> Public Property Commentaire_optiphibre() As String
        Get
            Return _Commentaire_optiphibre
        End Get
        Set(ByVal value As String)
            _Commentaire_optiphibre = value
        End Set
    End Property

    <XmlElement("PoidsReference", Namespace:="")> <Column(Storage:="_Poids_reference", CanBeNull:=True)> Public Property Poids_reference() As Integer?
        Get
            Return _Poids_reference
        End Get
        Set(ByVal value As Integer?)
            _Poids_reference = value
        End Set
    End Property

    <XmlElement("QuantiteMelange", Namespace:="")> <Column(Storage:="_Quantite_melange", CanBeNull:=True)> Public Property Quantite_melange() As Integer?
        Get
            Return _Quantite_melange
        End Get
        Set(ByVal value As Integer?)
            _Quantite_melange = value
        End Set
    End Property

    ''' <summary>
    ''' A Byte? holds 0 to 255 or Nothing. Like the other properties without XmlElement, it is
    ''' written as an element named Statut.
    ''' </summary>
    <Column(Storage:="_Statut")> Public Property Statut() As Byte?
        Get
            Return _Statut
        End Get
        Set(ByVal value As Byte?)
            _Statut = value
        End Set
    End Property

    ''' <summary>
    ''' Another three-state flag; Nothing, False and True are each kept apart in both mappings.
    ''' </summary>
    <XmlElement("Archive", Namespace:="")> <Column(Storage:="_Archive", CanBeNull:=True)> Public Property Archive() As Boolean?
        Get
            Return _Archive
        End Get
        Set(ByVal value As Boolean?)
            _Archive = value
        End Set
    End Property

    <XmlElement("CodePeriode", Namespace:="")> <Column(Storage:="_Code_periode")> Public Property Code_periode() As Integer?
        Get
            Return _Code_periode
        End Get
        Set(ByVal value As Integer?)
            _Code_periode = value
        End Set
    End Property

    <XmlElement("CodeTypeRation", Namespace:="")> <Column(Storage:="_Code_type_ration")> Public Property Code_type_ration() As Integer?
        Get
            Return _Code_type_ration
        End Get
        Set(ByVal value As Integer?)
            _Code_type_ration = value
        End Set
    End Property

    ''' <summary>
    ''' A plain Integer under the XML name CodePhase, so an object that never set it reads 0.
    ''' </summary>
    <XmlElement("CodePhase", Namespace:="")> <Column(Storage:="_Code_phase", CanBeNull:=True)> Public Property Code_phase() As Integer
        Get
            Return _Code_phase
        End Get
        Set(ByVal value As Integer)
            _Code_phase = value
        End Set
    End Property

    ''' <summary>
    ''' Name:= gives the column name explicitly. It equals the property name, which is what LINQ to
    ''' SQL uses when Name is left out, as it is for the other columns.
    ''' </summary>
    <XmlElement("CodeEvremexCdc", Namespace:="")> <Column(Storage:="_Code_evremex_CDC", IsPrimaryKey:=False, Name:="Code_evremex_CDC", CanBeNull:=True)> Public Property Code_evremex_CDC() As Integer?
        Get
            Return _Code_evremex_CDC
        End Get
        Set(ByVal value As Integer?)
            _Code_evremex_CDC = value
        End Set
    End Property

    <XmlElement("CodeEvremexRecetteParametres", Namespace:="")> <Column(Storage:="_Code_evremex_recette_parametres", IsPrimaryKey:=False, CanBeNull:=True)> Public Property Code_evremex_recette_parametres() As Integer?
        Get
            Return _Code_evremex_recette_parametres
        End Get
        Set(ByVal value As Integer?)
            _Code_evremex_recette_parametres = value
        End Set
    End Property

    ''' <summary>
    ''' DateTime? is the same type as the Date? used by the other nullable dates; only the spelling
    ''' differs.
    ''' </summary>
    <XmlElement("DateCalculPrixEvremex", Namespace:="")> <Column(Storage:="_Date_calcul_prix_evremex", CanBeNull:=True)> Public Property Date_calcul_prix_evremex() As DateTime?
        Get
            Return _Date_calcul_prix_evremex
        End Get
        Set(ByVal value As DateTime?)
            _Date_calcul_prix_evremex = value
        End Set
    End Property

#End Region

#Region "Autres données"

    ''' <summary>
    ''' MemberwiseClone copies each field's value. Value and nullable fields become independent, but
    ''' the child lists, EffetEnvironnement and both nested Calcul objects are shared references, so
    ''' adding to a list on the copy also adds to the original. Overridable lets a subclass deepen
    ''' the copy.
    ''' </summary>
    Public Overridable Function Clone() As Object Implements System.ICloneable.Clone
        Return MemberwiseClone()
    End Function

    ''' <summary>
    ''' A typed wrapper that goes through the overridable Clone, so a subclass override is honoured.
    ''' CType throws InvalidCastException if an override returns something that is not a Calcul.
    ''' </summary>
    Public Function CloneCalcul() As Calcul

        Return CType(Me.Clone(), Calcul)

    End Function
#End Region

    ''' <summary>
    ''' An XML-only child list. XmlArrayItem names each item element, and the wrapper takes the
    ''' property name, so two entries serialize as a Criteres wrapper holding two Criteres elements.
    ''' IsNullable:=False means no element is written for a Nothing entry.
    ''' </summary>
    <XmlArrayItem("Criteres", IsNullable:=False)>
    Public Property Criteres() As Generic.List(Of CalculCritere)
        Get
            Return _Criteres
        End Get
        Set(ByVal value As Generic.List(Of CalculCritere))
            _Criteres = value
        End Set
    End Property

    <XmlArrayItem("CriteresEconomiques", IsNullable:=False)>
    Public Property CriteresEconomiques() As Generic.List(Of CalculCritereEconomique)
        Get
            Return _CriteresEconomiques
        End Get
        Set(ByVal value As Generic.List(Of CalculCritereEconomique))
            _CriteresEconomiques = value
        End Set
    End Property

    <XmlArrayItem("CriteresElevage", IsNullable:=False)>
    Public Property CriteresElevage() As Generic.List(Of CalculCritereElevage)
        Get
            Return _CriteresElevage
        End Get
        Set(ByVal value As Generic.List(Of CalculCritereElevage))
            _CriteresElevage = value
        End Set
    End Property

    ''' <summary>
    ''' The wrapper element takes the plural property name ActionsCalcul, while each item is named
    ''' ActionCalcul. Renaming either one changes the XML shape and stops documents written with the
    ''' current names from reading back.
    ''' </summary>
    <XmlArrayItem("ActionCalcul", IsNullable:=False)>
    Public Property ActionsCalcul() As Generic.List(Of CalculActionCalcul)
        Get
            Return _ActionsCalcul
        End Get
        Set(ByVal value As Generic.List(Of CalculActionCalcul))
            _ActionsCalcul = value
        End Set
    End Property

    <XmlArrayItem("ApportBesoin", IsNullable:=False)>
    Public Property ApportBesoin() As Generic.List(Of CalculApportBesoin)
        Get
            Return _ApportBesoin
        End Get
        Set(ByVal value As Generic.List(Of CalculApportBesoin))
            _ApportBesoin = value
        End Set
    End Property

    ''' <summary>
    ''' The item name Indicateur replaces the item type name IndicateurCalcul in the XML, so
    ''' renaming that class does not change the document format.
    ''' </summary>
    <XmlArrayItem("Indicateur", IsNullable:=False)>
    Public Property Indicateur() As Generic.List(Of IndicateurCalcul)
        Get
            Return _Indicateur
        End Get
        Set(ByVal value As Generic.List(Of IndicateurCalcul))
            _Indicateur = value
        End Set
    End Property

    <XmlArrayItem("IndicateurEconomique", IsNullable:=False)>
    Public Property IndicateurEconomique() As Generic.List(Of CalculLigneIndicateurEconomique)
        Get
            Return _IndicateurEconomique
        End Get
        Set(ByVal value As Generic.List(Of CalculLigneIndicateurEconomique))
            _IndicateurEconomique = value
        End Set
    End Property

    ''' <summary>
    ''' A single child object, written as one EffetEnvironnement element. Like a Nothing string, it
    ''' is omitted when Nothing.
    ''' </summary>
    <XmlElement("EffetEnvironnement")>
    Public Property EffetEnvironnement() As EffetEnvironnementCalcul
        Get
            Return _EffetEnvironnement
        End Get
        Set(ByVal value As EffetEnvironnementCalcul)
            _EffetEnvironnement = value
        End Set
    End Property

    ''' <summary>
    ''' The wrapper and the item elements share the name NiveauCI; the item type NiveauCIRobotCalcul
    ''' never appears in the XML.
    ''' </summary>
    <XmlArrayItem("NiveauCI")>
    Public Property NiveauCI() As Generic.List(Of NiveauCIRobotCalcul)
        Get
            Return _NiveauCI
        End Get
        Set(ByVal value As Generic.List(Of NiveauCIRobotCalcul))
            _NiveauCI = value
        End Set
    End Property

    ''' <summary>
    ''' For each child list, an empty list still writes an empty wrapper element while Nothing
    ''' writes none. After reading back, the first case gives an empty list and the second gives
    ''' Nothing.
    ''' </summary>
    <XmlArrayItem("ProduitCalcul")>
    Public Property ProduitCalcul() As Generic.List(Of ProduitCalcul)
        Get
            Return _ProduitCalcul
        End Get
        Set(ByVal value As Generic.List(Of ProduitCalcul))
            _ProduitCalcul = value
        End Set
    End Property

    <XmlArrayItem("ProduitInfo")>
    Public Property ProduitInfo() As Generic.List(Of ProduitCalculInfo)
        Get
            Return _ProduitInfo
        End Get
        Set(ByVal value As Generic.List(Of ProduitCalculInfo))
            _ProduitInfo = value
        End Set
    End Property

    ''' <summary>
    ''' Another XML-only list. Its item name PeriodeEngraissement differs from the item type name
    ''' CalculPeriodeEngraissement, so the attribute fixes the element name.
    ''' </summary>
    <XmlArrayItem("PeriodeEngraissement")>
    Public Property PeriodeEngraissement() As Generic.List(Of CalculPeriodeEngraissement)
        Get
            Return _PeriodeEngraissement
        End Get
        Set(ByVal value As Generic.List(Of CalculPeriodeEngraissement))
            _PeriodeEngraissement = value
        End Set
    End Property

    <XmlArrayItem("Commentaire")>
    Public Property Commentaire() As Generic.List(Of CommentaireCalcul)
        Get
            Return _Commentaire
        End Get
        Set(ByVal value As Generic.List(Of CommentaireCalcul))
            _Commentaire = value
        End Set
    End Property

    ''' <summary>
    ''' The item names here and in the next two lists match their item type names. The attribute
    ''' still pins the XML name if those types are renamed.
    ''' </summary>
    <XmlArrayItem("NutrimentCalcul")>
    Public Property NutrimentCalcul() As Generic.List(Of NutrimentCalcul)
        Get
            Return _NutrimentCalcul
        End Get
        Set(ByVal value As Generic.List(Of NutrimentCalcul))
            _NutrimentCalcul = value
        End Set
    End Property

    <XmlArrayItem("NutrimentProduitCalcul")>
    Public Property NutrimentProduitCalcul() As Generic.List(Of NutrimentProduitCalcul)
        Get
            Return _NutrimentProduitCalcul
        End Get
        Set(ByVal value As Generic.List(Of NutrimentProduitCalcul))
            _NutrimentProduitCalcul = value
        End Set
    End Property

    ''' <summary>
    ''' Last of the XML-only child lists. A list added without XmlArrayItem would still serialize,
    ''' but each item would be named after its item type.
    ''' </summary>
    <XmlArrayItem("QuantiteCalcul")>
    Public Property QuantiteCalcul() As Generic.List(Of QuantiteCalcul)
        Get
            Return _QuantiteCalcul
        End Get
        Set(ByVal value As Generic.List(Of QuantiteCalcul))
            _QuantiteCalcul = value
        End Set
    End Property

    ''' <summary>
    ''' A nested Calcul written as a full RationAlternative element containing every property of
    ''' that calculation, including its own nested rations. The XML therefore grows as deep as the
    ''' chain of references.
    ''' </summary>
    <XmlElement("RationAlternative")>
    Public Property RationAlternative() As Calcul
        Get
            Return _RationAlternative
        End Get
        Set(ByVal value As Calcul)
            _RationAlternative = value
        End Set
    End Property

    ''' <summary>
    ''' Same nesting as RationAlternative. With both set, the document holds two complete embedded
    ''' calculations, each able to nest further.
    ''' </summary>
    <XmlElement("RationFinEngraissement")>
    Public Property RationFinEngraissement() As Calcul
        Get
            Return _RationFinEngraissement
        End Get
        Set(ByVal value As Calcul)
            _RationFinEngraissement = value
        End Set
    End Property
End Class
End Namespace
