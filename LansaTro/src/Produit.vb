' Defines the product entity that LINQ to SQL maps to the PRODUIT table, built on ProduitCommun
' and exposed to the compatibility code through ICompatibiliteProduit. Mapped values sit in
' private fields behind properties whose setters raise change notification on a real change, while
' association properties wrap EntityRef values and copy the related entity's key into the local
' field without notifying. SetOrigine and SupprimerOrigine record where a product was derived from
' in Origine and the two orig codes, and SetNewCode, SetCodeProduit and SetCodeEntite assign its
' keys. Id and ListeNutrimentsCompatible are built on first read and cached, so the codes and
' nutrient list they use must be set before they are first read. GetUnitePosologie, GetPrixMB and
' CopyFrom compute display state, a price and a full copy from these same fields.
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
<Table(Name:="PRODUIT")> Partial Public Class Produit
    Inherits ProduitCommun
    Implements LansaTro.Produits.Model.ICompatibiliteProduit

    ''' <summary>
    ''' Reads the same backing field that CodeProduit reads and writes.
    ''' </summary>
    Public Overrides Function GetCode() As Integer
        Return _Code_produit
    End Function

    ''' <summary>
    ''' Chooses the origin from the location that ProduitCommun.RenvoieLocation reports for the
    ''' source; a location that none of the cases match leaves Origine and both orig codes as they
    ''' were.
    ''' </summary>
    Public Overrides Sub SetOrigine(source As ProduitCommun)
        Select Case ProduitCommun.RenvoieLocation(source)
            ' A worldwide source and a breeder source record no origin: both reset the product
            ' through SupprimerOrigine.
            Case EnumsApplication.Location.MONDIAL
                SupprimerOrigine()
            Case EnumsApplication.Location.NATIONAL
                ' DirectCast requires the source to be a ProduitNational whenever it is reported
                ' as NATIONAL, or the cast throws; the origin entity is then the country code.
                Origine = "N"
                Code_produit_orig = (DirectCast(source, ProduitNational)).Code_produit_national
                Code_entite_orig = (DirectCast(source, ProduitNational)).Code_pays
            Case EnumsApplication.Location.REGIONAL
                ' Same pattern for a regional source: marker "R", its regional product code, and
                ' its region code as the origin entity.
                Origine = "R"
                Code_produit_orig = (DirectCast(source, ProduitRegional)).Code_produit_regional
                Code_entite_orig = (DirectCast(source, ProduitRegional)).Code_region
            ' A breeder-level source is handled like MONDIAL, so only NATIONAL and REGIONAL
            ' sources leave a product code and entity behind.
            Case EnumsApplication.Location.ELEVEUR
                SupprimerOrigine()
        End Select
    End Sub

    ''' <summary>
    ''' Nullable dose; GetUnitePosologie treats Nothing and any value of 0 or less alike.
    ''' </summary>
    Private _posologie As System.Nullable(Of Single)
    <Column(Storage:="_posologie", CanBeNull:=True)>
    Public Property Posologie() As System.Nullable(Of Single)
        Get
            Return _posologie
        End Get
        Set(value As System.Nullable(Of Single))
            ' The setter compares old and new values with IsEquals and raises OnPropertyChanged
            ' only when they differ, so assigning the current value notifies nobody; most mapped
            ' properties below use this pattern.
            If Not IsEquals(_posologie, value) Then
                _posologie = value
                OnPropertyChanged("Posologie")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Mapped as an ordinary column, explicitly outside the primary key.
    ''' </summary>
    Private _Code_produit_empliement As String
    <Column(Storage:="_Code_produit_empliement", IsPrimaryKey:=False)>
    Public Property Code_produit_empliement() As String
        Get
            Return _Code_produit_empliement
        End Get
        Set(value As String)
            If Not IsEquals(_Code_produit_empliement, value) Then
                _Code_produit_empliement = value
                OnPropertyChanged("Code_produit_empliement")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The returned label is the translated "g/animal/j" on both paths; the real work is
    ''' recomputing MineralVisibility. Example: Posologie 12.5 with Mineral_carte True gives
    ''' Visible, Posologie Nothing or 0 gives Collapsed whatever Mineral_carte holds.
    ''' </summary>
    Public Function GetUnitePosologie() As String
        ' Reset first so that a dose that went back to empty or zero hides the mineral indicator
        ' left visible by an earlier call.
        MineralVisibility = Windows.Visibility.Collapsed
        If Not IsNothing(Posologie) AndAlso Posologie > 0 Then
            If _mineral_carte Then
                MineralVisibility = Windows.Visibility.Visible
            End If
            Return traduire("g/animal/j")
        End If
        Return traduire("g/animal/j")
    End Function

    ''' <summary>
    ''' Screen state only: it has no Column attribute, starts Collapsed and changes through
    ''' GetUnitePosologie.
    ''' </summary>
    Private _mineralVisibility As Windows.Visibility = Windows.Visibility.Collapsed
    Public Overrides Property MineralVisibility() As Windows.Visibility
        Get
            Return _mineralVisibility
        End Get
        Set(value As Windows.Visibility)
            If Not IsEquals(_mineralVisibility, value) Then
                _mineralVisibility = value
                OnPropertyChanged("MineralVisibility")
            End If
        End Set
    End Property

    Private _affiche As Boolean = False
    <Column(Storage:="_affiche", CanBeNull:=False)>
    Public Property Affiche() As Boolean
        Get
            Return _affiche
        End Get
        Set(value As Boolean)
            If Not IsEquals(_affiche, value) Then
                _affiche = value
                OnPropertyChanged("Affiche")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read directly by GetUnitePosologie to decide whether a positive dose makes the mineral
    ''' indicator visible.
    ''' </summary>
    Private _mineral_carte As Boolean = False
    <Column(Storage:="_mineral_carte", CanBeNull:=False)>
    Public Property Mineral_carte() As Boolean
        Get
            Return _mineral_carte
        End Get
        Set(value As Boolean)
            If Not IsEquals(_mineral_carte, value) Then
                _mineral_carte = value
                OnPropertyChanged("Mineral_carte")
            End If
        End Set
    End Property

    Private _mineral_carte_mp As Boolean = False
    <Column(Storage:="_mineral_carte_mp", CanBeNull:=False)>
    Public Property Mineral_carte_mp() As Boolean
        Get
            Return _mineral_carte_mp
        End Get
        Set(value As Boolean)
            If Not IsEquals(_mineral_carte_mp, value) Then
                _mineral_carte_mp = value
                OnPropertyChanged("Mineral_carte_mp")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Not mapped, and its setter raises no change notification, so bound views do not see updates
    ''' to it.
    ''' </summary>
    Private _mineral_associe As Boolean = False
    Public Property Mineral_associe() As Boolean
        Get
            Return _mineral_associe
        End Get
        Set(value As Boolean)
            If Not IsEquals(_mineral_associe, value) Then
                _mineral_associe = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nullable column; Nothing stays distinct from zero decimals.
    ''' </summary>
    Private _Nb_decimales As System.Nullable(Of Integer)
    <Column(Storage:="_Nb_decimales", CanBeNull:=True)>
    Public Property Nb_decimales() As System.Nullable(Of Integer)
        Get
            Return _Nb_decimales
        End Get
        Set(value As System.Nullable(Of Integer))
            If Not IsEquals(_Nb_decimales, value) Then
                _Nb_decimales = value
                OnPropertyChanged("Nb_decimales")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Mapped flag that SetBaseCdc can also write directly, bypassing this setter and its
    ''' notification.
    ''' </summary>
    Private _base_cdc As Boolean = False
    <Column(Storage:="_base_cdc", CanBeNull:=False)>
    Public Property Base_cdc() As Boolean
        Get
            Return _base_cdc
        End Get
        Set(value As Boolean)
            If Not IsEquals(_base_cdc, value) Then
                _base_cdc = value
                OnPropertyChanged("Base_cdc")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Marks the product as having no origin: Origine becomes "T" and both origin codes become
    ''' Nothing, each through its notifying property.
    ''' </summary>
    Public Overrides Sub SupprimerOrigine()
        Origine = "T"
        Code_produit_orig = Nothing
        Code_entite_orig = Nothing
    End Sub

    ''' <summary>
    ''' Gives the product the code that GestionDonnees.NewCode returns for "PRODUIT", then attaches
    ''' the breeder returned by EleveurViewModel.GetEleveurCommun.
    ''' </summary>
    Public Overrides Sub SetNewCode()
        CodeProduit = GestionDonnees.NewCode("PRODUIT")
        ' Going through the EleveurX setter also copies that breeder's Code_eleveur into the key
        ' field when the breeder is not Nothing.
        EleveurX = EleveurViewModel.GetEleveurCommun()
    End Sub

     ''' <summary>
     ''' Sets the user and region parts of the key to the base constants; EleveurX and CalculX join
     ''' on these two values as well as their own codes.
     ''' </summary>
     Public Overrides Sub SetCodeEntite()
        CodeUser = CODE_TECHNICIEN_BASE
        CodeRegion = CODE_REGION_BASE
    End Sub

    ''' <summary>
    ''' Stores the inverse flag: majAutomatique True gives Transfert_manuel False, and False gives
    ''' True.
    ''' </summary>
    Public Overrides Sub SetTransfertManuel(majAutomatique As Boolean)
        Transfert_manuel = Not majAutomatique
    End Sub

    ''' <summary>
    ''' Fixed label returned for this type; it does not depend on the instance.
    ''' </summary>
    Public Overrides Function GetTable() As String
        Return "éleveur"
    End Function

    '--------------------------------------------------------------------------------------------
    '==> Pour stocker la couleur de l'Icon selon le type de produit
    '--------------------------------------------------------------------------------------------
    Public ReadOnly Property Color As String
        Get
            ' MSFI is tested before mineral, so a product that is both gets "Green".
            If Me.EstUnTypeMSFI Then
                Return "Green"
            ElseIf EstUnTypeMineral Then
                Return "Blue"
            Else
                Return "Red"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Not mapped; starts False on each new instance.
    ''' </summary>
    Public Property EstTransfere As Boolean = False

    '--------------------------------------------------------------------------------------------
    '==> Pour stocker la couleur de la ligne dans le listing
    '--------------------------------------------------------------------------------------------
    Private _Couleur As Integer

    ''' <summary>
    ''' Has no Column attribute, so LINQ to SQL does not store it; it exists for the listing
    ''' display.
    ''' </summary>
    Public Property Couleur As Integer
        Get
            Return _Couleur
        End Get
        Set(value As Integer)
            If Not IsEquals(_Couleur, value) Then
                _Couleur = value
                OnPropertyChanged("Couleur")
            End If
        End Set
    End Property

    '--------------------------------------------------------------------------------------------

    Public Property CodeProduit() As Integer Implements Produits.Model.ICompatibiliteProduit.CodeProduit
        Get
            ' Reads the same field as GetCode; the change notification is raised under the column
            ' name Code_produit rather than the property name.
            Return _Code_produit
        End Get
        Set(value As Integer)
            If Not IsEquals(_Code_produit, value) Then
                _Code_produit = value
                OnPropertyChanged("Code_produit")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Part of the composite key used by the EleveurX and CalculX associations; notifies under
    ''' "Code_user".
    ''' </summary>
    Public Property CodeUser() As Integer Implements Produits.Model.ICompatibiliteProduit.CodeUser
        Get
            Return _Code_user
        End Get
        Set(value As Integer)
            If Not IsEquals(_Code_user, value) Then
                _Code_user = value
                OnPropertyChanged("Code_user")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Backed by _Code_region_user, the user's region that joins EleveurX and CalculX; it is
    ''' distinct from the mapped Code_region column below.
    ''' </summary>
    Public Property CodeRegion() As Integer Implements Produits.Model.ICompatibiliteProduit.CodeRegion
        Get
            Return _Code_region_user
        End Get
        Set(value As Integer)
            If Not IsEquals(_Code_region_user, value) Then
                _Code_region_user = value
                OnPropertyChanged("Code_region_user")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts at 0 rather than Nothing, so a new product holds a breeder code before any breeder is
    ''' attached.
    ''' </summary>
    Private _Code_eleveur As System.Nullable(Of Integer) = 0
    <Column(Storage:="_Code_eleveur")>
    Public Property Code_eleveur As System.Nullable(Of Integer)
        Get
            Return _Code_eleveur
        End Get
        Set(value As System.Nullable(Of Integer))
            If Not IsEquals(_Code_eleveur, value) Then
                _Code_eleveur = value
                OnPropertyChanged("Code_eleveur")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Raises the Code_eleveur notification without changing the value, for cases where the field
    ''' was written directly, as the EleveurX setter does.
    ''' </summary>
    Public Sub MettreAJourEleveur()
        OnPropertyChanged("Code_eleveur")
    End Sub

    ''' <summary>
    ''' Joins on three columns at once: the breeder code plus the user and region codes of this
    ''' product.
    ''' </summary>
    Private _EleveurX As EntityRef(Of Eleveur)
    <Association(Storage:="_EleveurX", ThisKey:="Code_eleveur,Code_user,Code_region_user")>
    Public Property EleveurX As Eleveur
        Get
            Return _EleveurX.Entity
        End Get
        Set(value As Eleveur)
            ' The entity is stored first, then its code is copied into the field directly, so no
            ' Code_eleveur notification is raised here; MettreAJourEleveur can raise it
            ' afterwards.
            _EleveurX.Entity = value
            ' Assigning Nothing detaches the entity but keeps the previous breeder code in the
            ' field.
            If Not IsNothing(value) Then
                _Code_eleveur = _EleveurX.Entity.Code_eleveur
            End If
        End Set
    End Property

    Private _Code_technicien As Integer
    <Column(Storage:="_Code_technicien", CanBeNull:=False)>
    Public Property Code_technicien As Integer
        Get
            Return _Code_technicien
        End Get
        Set(value As Integer)
            If Not IsEquals(_Code_technicien, value) Then
                _Code_technicien = value
                OnPropertyChanged("Code_technicien")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as the other associations: a non-null technician overwrites Code_technicien
    ''' silently, and Nothing leaves the key as it was.
    ''' </summary>
    Private _TechnicienX As EntityRef(Of Technicien)
    <Association(Storage:="_TechnicienX", ThisKey:="Code_technicien")>
    Public Property TechnicienX As Technicien
        Get
            Return _TechnicienX.Entity
        End Get
        Set(value As Technicien)
            _TechnicienX.Entity = value
            If Not IsNothing(value) Then
                _Code_technicien = _TechnicienX.Entity.Code_technicien
            End If
        End Set
    End Property

    Private _Archivage_manuel As Boolean = False
    <Column(Storage:="_Archivage_manuel", CanBeNull:=False)>
    Public Property Archivage_manuel As Boolean
        Get
            Return _Archivage_manuel
        End Get
        Set(value As Boolean)
            If Not IsEquals(_Archivage_manuel, value) Then
                _Archivage_manuel = value
                OnPropertyChanged("Archivage_manuel")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Overrides the base property to put the column mapping on the base field _Code_categorie.
    ''' </summary>
    <Column(Storage:="_Code_categorie", CanBeNull:=False)>
    Public Overrides Property Code_categorie() As Integer
        Get
            Return _Code_categorie
        End Get
        Set(value As Integer)
            If Not IsEquals(_Code_categorie, value) Then
                _Code_categorie = value
                OnPropertyChanged("Code_categorie")
            End If
        End Set
    End Property

    ''' <summary>Set while a product is being copied, so CategorieX keeps the copied key and ingestibility.</summary>
    Public Property ModeCopie As Boolean

    ''' <summary>
    ''' Unlike the other associations, this one can also change ingestibility and always notifies.
    ''' </summary>
    Private _CategorieX As EntityRef(Of Categorie)
    <Association(Storage:="_CategorieX", ThisKey:="Code_categorie")>
    Public Property CategorieX As Categorie
        Get
            Return _CategorieX.Entity
        End Get
        Set(value As Categorie)
            _CategorieX.Entity = value
            ' The key and ingestibility are taken from the category only when it is not Nothing,
            ' ModeCopie is off and the category's code differs from the current key. Example: key
            ' 3, assigning category 5 sets key 5 and its ingestibility; assigning category 3 again
            ' changes neither.
            If Not IsNothing(value) AndAlso Not ModeCopie AndAlso _Code_categorie <> _CategorieX.Entity.Code_categorie Then
                _Code_categorie = _CategorieX.Entity.Code_categorie
                ' Overwrites any ingestibility chosen before, so set CategorieX before adjusting
                ' IngestibiliteX by hand.
                IngestibiliteX = value.IngestibiliteX
            End If
            ' Raised on every assignment, including Nothing and an unchanged category.
            OnPropertyChanged("CategorieX")
        End Set
    End Property

    Private _Code_marque As System.Nullable(Of Integer)
    <Column(Storage:="_Code_marque")>
    Public Property Code_marque As System.Nullable(Of Integer)
        Get
            Return _Code_marque
        End Get
        Set(value As System.Nullable(Of Integer))
            If Not IsEquals(_Code_marque, value) Then
                _Code_marque = value
                OnPropertyChanged("Code_marque")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A non-null brand copies its Code_marque into the field without notification; Nothing keeps
    ''' the old code.
    ''' </summary>
    Private _MarqueX As EntityRef(Of Marque)
    <Association(Storage:="_MarqueX", ThisKey:="Code_marque")>
    Public Property MarqueX As Marque
        Get
            Return _MarqueX.Entity
        End Get
        Set(value As Marque)
            _MarqueX.Entity = value
            If Not IsNothing(value) Then
                _Code_marque = _MarqueX.Entity.Code_marque
            End If
        End Set
    End Property

    Private _Code_calcul As System.Nullable(Of Integer)
    <Column(Storage:="_Code_calcul")>
    Public Property Code_calcul As System.Nullable(Of Integer)
        Get
            Return _Code_calcul
        End Get
        Set(value As System.Nullable(Of Integer))
            If Not IsEquals(_Code_calcul, value) Then
                _Code_calcul = value
                OnPropertyChanged("Code_calcul")
            End If
        End Set
    End Property

    Private _CalculX As EntityRef(Of Calcul)
    ''' <summary>
    ''' Keyed like EleveurX on the calculation code plus the user and region codes.
    ''' </summary>
    <Association(Storage:="_CalculX", ThisKey:="Code_calcul,Code_user,Code_region_user")>
    Public Property CalculX As Calcul
        Get
            Return _CalculX.Entity
        End Get
        Set(value As Calcul)
            _CalculX.Entity = value
            If Not IsNothing(value) Then
                _Code_calcul = _CalculX.Entity.Code_calcul
            End If
        End Set
    End Property

    ''' <summary>
    ''' Mapped product region column, separate from CodeRegion, which holds the user's region.
    ''' </summary>
    Private _Code_region As System.Nullable(Of Integer)
    <Column(Storage:="_Code_region")>
    Public Property Code_region As System.Nullable(Of Integer)
        Get
            Return _Code_region
        End Get
        Set(value As System.Nullable(Of Integer))
            If Not IsEquals(_Code_region, value) Then
                _Code_region = value
                OnPropertyChanged("Code_region")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Writes Code_region through its field, so assigning a region raises no Code_region
    ''' notification.
    ''' </summary>
    Private _RegionX As EntityRef(Of Region)
    <Association(Storage:="_RegionX", ThisKey:="Code_region")>
    Public Property RegionX As Region
        Get
            Return _RegionX.Entity
        End Get
        Set(value As Region)
            _RegionX.Entity = value
            If Not IsNothing(value) Then
                _Code_region = _RegionX.Entity.Code_region
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nullable key of the ingestibility; it is set by IngestibiliteX, by CategorieX through
    ''' IngestibiliteX and explicitly by CopyFrom.
    ''' </summary>
    Private _Code_ingestibilite As System.Nullable(Of Integer)
    <Column(Storage:="_Code_ingestibilite")>
    Public Property Code_ingestibilite As System.Nullable(Of Integer)
        Get
            Return _Code_ingestibilite
        End Get
        Set(value As System.Nullable(Of Integer))
            If Not IsEquals(_Code_ingestibilite, value) Then
                _Code_ingestibilite = value
                OnPropertyChanged("Code_ingestibilite")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A non-null value copies its code into Code_ingestibilite silently; Nothing clears the entity
    ''' and keeps the code.
    ''' </summary>
    Private _IngestibiliteX As EntityRef(Of Ingestibilite)
    <Association(Storage:="_IngestibiliteX", ThisKey:="Code_ingestibilite")>
    Public Property IngestibiliteX As Ingestibilite
        Get
            Return _IngestibiliteX.Entity
        End Get
        Set(value As Ingestibilite)
            _IngestibiliteX.Entity = value
            If Not IsNothing(value) Then
                _Code_ingestibilite = _IngestibiliteX.Entity.Code_ingestibilite
            End If
        End Set
    End Property

    ''' <summary>
    ''' Also satisfies ICompatibiliteProduit.Nom; ToString and NomFormulation both read it.
    ''' </summary>
    Public Overrides Property Nom() As String Implements Produits.Model.ICompatibiliteProduit.Nom
        Get
            Return _Nom
        End Get
        Set(value As String)
            If Not IsEquals(_Nom, value) Then
                _Nom = value
                OnPropertyChanged("Nom")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Not mapped; starts as an empty string rather than Nothing.
    ''' </summary>
    Private _Nom_ration As String = ""
    Public Property Nom_ration() As String
        Get
            Return _Nom_ration
        End Get
        Set(value As String)
            If Not IsEquals(_Nom_ration, value) Then
                _Nom_ration = value
                OnPropertyChanged("Nom_ration")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds the marker written by SetOrigine and SupprimerOrigine: "N", "R" or "T".
    ''' </summary>
    Private _Origine As String
    <Column(Storage:="_Origine", CanBeNull:=True)>
    Public Property Origine() As String
        Get
            Return _Origine
        End Get
        Set(value As String)
            If Not IsEquals(_Origine, value) Then
                _Origine = value
                OnPropertyChanged("Origine")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Code of the national or regional product this one came from; Nothing when Origine is "T".
    ''' </summary>
    Private _Code_produit_orig As System.Nullable(Of Integer)
    <Column(Storage:="_Code_produit_orig", IsPrimaryKey:=False, CanBeNull:=True)>
    Public Property Code_produit_orig() As System.Nullable(Of Integer)
        Get
            Return _Code_produit_orig
        End Get
        Set(value As System.Nullable(Of Integer))
            If Not IsEquals(_Code_produit_orig, value) Then
                _Code_produit_orig = value
                OnPropertyChanged("Code_produit_orig")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Country or region code of that origin product, depending on Origine.
    ''' </summary>
    Private _Code_entite_orig As System.Nullable(Of Integer)
    <Column(Storage:="_Code_entite_orig", IsPrimaryKey:=False, CanBeNull:=True)>
    Public Property Code_entite_orig() As System.Nullable(Of Integer)
        Get
            Return _Code_entite_orig
        End Get
        Set(value As System.Nullable(Of Integer))
            If Not IsEquals(_Code_entite_orig, value) Then
                _Code_entite_orig = value
                OnPropertyChanged("Code_entite_orig")
            End If
        End Set
    End Property

    Private _Date_creation As System.Nullable(Of Date)
    ''' <summary>
    ''' UpdateCheck.Never leaves this column out of LINQ to SQL's optimistic concurrency check on
    ''' update, as for the other date columns.
    ''' </summary>
    <Column(Storage:="_Date_creation", CanBeNull:=True, UpdateCheck:=UpdateCheck.Never)>
    Public Overrides Property Date_creation() As System.Nullable(Of Date)
        Get
            Return _Date_creation
        End Get
        Set(value As System.Nullable(Of Date))
            If Not IsEquals(_Date_creation, value) Then
                _Date_creation = value
                OnPropertyChanged("Date_creation")
            End If
        End Set
    End Property

    Private _Date_modif As System.Nullable(Of Date)
    <Column(Storage:="_Date_modif", CanBeNull:=True, UpdateCheck:=UpdateCheck.Never)>
    Public Overrides Property Date_modif() As System.Nullable(Of Date)
        Get
            Return _Date_modif
        End Get
        Set(value As System.Nullable(Of Date))
            If Not IsEquals(_Date_modif, value) Then
                _Date_modif = value
                OnPropertyChanged("Date_modif")
            End If
        End Set
    End Property

    Private _Date_derniere_utilisation As System.Nullable(Of Date)
    <Column(Storage:="_Date_derniere_utilisation", CanBeNull:=True, UpdateCheck:=UpdateCheck.Never)>
    Public Property Date_derniere_utilisation() As System.Nullable(Of Date)
        Get
            Return _Date_derniere_utilisation
        End Get
        Set(value As System.Nullable(Of Date))
            If Not IsEquals(_Date_derniere_utilisation, value) Then
                _Date_derniere_utilisation = value
                OnPropertyChanged("Date_derniere_utilisation")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Carries no Column attribute here; GetPrixMB reads its field directly.
    ''' </summary>
    Public Property Prix_kg() As System.Nullable(Of Single)
        Get
            Return _Prix_kg
        End Get
        Set(value As System.Nullable(Of Single))
            If Not IsEquals(_Prix_kg, value) Then
                _Prix_kg = value
                OnPropertyChanged("Prix_kg")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Not mapped; a price kept for display only.
    ''' </summary>
    Private _Prix_affichage As System.Nullable(Of Single)
    Public Property Prix_affichage() As System.Nullable(Of Single)
        Get
            Return _Prix_affichage
        End Get
        Set(value As System.Nullable(Of Single))
            If Not IsEquals(_Prix_affichage, value) Then
                _Prix_affichage = value
                OnPropertyChanged("Prix_affichage")
            End If
        End Set
    End Property

    Private _Prix_ms As Boolean = False
    ''' <summary>
    ''' Not mapped, and its notification uses the name "Prix_ms" rather than the property name.
    ''' </summary>
    Public Property PrixMs As Boolean
        Get
            Return _Prix_ms
        End Get
        Set(value As Boolean)
            If Not IsEquals(_Prix_ms, value) Then
                _Prix_ms = value
                OnPropertyChanged("Prix_ms")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Mapped boolean, unrelated to the Code_ingestibilite key and the IngestibiliteX entity
    ''' despite the shared name.
    ''' </summary>
    Private _Ingestibilite As Boolean = False
    <Column(Storage:="_Ingestibilite", CanBeNull:=False)>
    Public Property Ingestibilite As Boolean
        Get
            Return _Ingestibilite
        End Get
        Set(value As Boolean)
            If Not IsEquals(_Ingestibilite, value) Then
                _Ingestibilite = value
                OnPropertyChanged("Ingestibilite")
            End If
        End Set
    End Property

    Private _Conseil_incorporation As String
    <Column(Storage:="_Conseil_incorporation")>
    Public Property Conseil_incorporation() As String Implements Produits.Model.ICompatibiliteProduit.Conseil_incorporation
        Get
            Return _Conseil_incorporation
        End Get
        Set(value As String)
            If Not IsEquals(_Conseil_incorporation, value) Then
                _Conseil_incorporation = value
                OnPropertyChanged("Conseil_incorporation")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Three-state flag: Nothing is stored distinctly from False.
    ''' </summary>
    Private _Regional As System.Nullable(Of Boolean)
    <Column(Storage:="_Regional")>
    Public Property Regional() As System.Nullable(Of Boolean)
        Get
            Return _Regional
        End Get
        Set(value As System.Nullable(Of Boolean))
            If Not IsEquals(_Regional, value) Then
                _Regional = value
                OnPropertyChanged("Regional")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Defaults to True, that is manual transfer, until SetTransfertManuel or a load sets it.
    ''' </summary>
    Private _Transfert_manuel As System.Nullable(Of Boolean) = True
    <Column(Storage:="_Transfert_manuel")>
    Public Property Transfert_manuel() As System.Nullable(Of Boolean)
        Get
            Return _Transfert_manuel
        End Get
        Set(value As System.Nullable(Of Boolean))
            If Not IsEquals(_Transfert_manuel, value) Then
                _Transfert_manuel = value
                OnPropertyChanged("Transfert_manuel")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Overrides the base property to map the base field _Obsolete.
    ''' </summary>
    <Column(Storage:="_Obsolete")>
    Public Overrides Property Obsolete() As Boolean
        Get
            Return _Obsolete
        End Get
        Set(value As Boolean)
            If Not IsEquals(_Obsolete, value) Then
                _Obsolete = value
                OnPropertyChanged("Obsolete")
            End If
        End Set
    End Property

    Private _Date_archivage As System.Nullable(Of Date)
    <Column(Storage:="_Date_archivage", CanBeNull:=True, UpdateCheck:=UpdateCheck.Never)>
    Public Property Date_archivage() As System.Nullable(Of Date)
        Get
            Return _Date_archivage
        End Get
        Set(value As System.Nullable(Of Date))
            If Not IsEquals(_Date_archivage, value) Then
                _Date_archivage = value
                OnPropertyChanged("Date_archivage")
            End If
        End Set
    End Property

    ''' <summary>
    ''' When empty or Nothing, NomFormulation falls back to Nom.
    ''' </summary>
    Private _Code_formulation As String
    <Column(Storage:="_Code_formulation")>
    Public Property Code_formulation() As String Implements Produits.Model.ICompatibiliteProduit.Code_formulation
        Get
            Return _Code_formulation
        End Get
        Set(value As String)
            If Not IsEquals(_Code_formulation, value) Then
                _Code_formulation = value
                OnPropertyChanged("Code_formulation")
            End If
        End Set
    End Property

    Private _Mini_incorporation As System.Nullable(Of Single)
    <Column(Storage:="_Mini_incorporation")>
    Public Property Mini_incorporation() As System.Nullable(Of Single)
        Get
            Return _Mini_incorporation
        End Get
        Set(value As System.Nullable(Of Single))
            If Not IsEquals(_Mini_incorporation, value) Then
                _Mini_incorporation = value
                OnPropertyChanged("Mini_incorporation")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Overrides the base property to map the base field _Code_gamme_mineral.
    ''' </summary>
    <Column(Storage:="_Code_gamme_mineral")>
    Public Overrides Property Code_gamme_mineral() As System.Nullable(Of Integer)
        Get
            Return _Code_gamme_mineral
        End Get
        Set(value As System.Nullable(Of Integer))
            If Not IsEquals(_Code_gamme_mineral, value) Then
                _Code_gamme_mineral = value
                OnPropertyChanged("Code_gamme_mineral")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A non-null range copies its code into the base field without notification; Nothing keeps the
    ''' current code.
    ''' </summary>
    Private _GammeMineralX As EntityRef(Of GammeMineral)
    <Association(Storage:="_GammeMineralX", ThisKey:="Code_gamme_mineral")>
    Public Overrides Property GammeMineralX As GammeMineral
        Get
            Return _GammeMineralX.Entity
        End Get
        Set(value As GammeMineral)
            _GammeMineralX.Entity = value
            If Not IsNothing(value) Then
                _Code_gamme_mineral = value.Code_gamme_mineral
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nullable column kept outside the primary key, like Code_evremex_base below.
    ''' </summary>
    Private _Code_evremex_formule As System.Nullable(Of Integer)
    <Column(Storage:="_Code_evremex_formule", IsPrimaryKey:=False, CanBeNull:=True)>
    Public Property Code_evremex_formule() As System.Nullable(Of Integer)
        Get
            Return _Code_evremex_formule
        End Get
        Set(value As System.Nullable(Of Integer))
            If Not IsEquals(_Code_evremex_formule, value) Then
                _Code_evremex_formule = value
                OnPropertyChanged("Code_evremex_formule")
            End If
        End Set
    End Property

    Private _Code_evremex_base As System.Nullable(Of Integer)
    <Column(Storage:="_Code_evremex_base", IsPrimaryKey:=False, CanBeNull:=True)>
    Public Property Code_evremex_base() As System.Nullable(Of Integer)
        Get
            Return _Code_evremex_base
        End Get
        Set(value As System.Nullable(Of Integer))
            If Not IsEquals(_Code_evremex_base, value) Then
                _Code_evremex_base = value
                OnPropertyChanged("Code_evremex_base")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Mapped non-null flag that starts False.
    ''' </summary>
    Private _Contraint As Boolean = False
    <Column(Storage:="_Contraint", CanBeNull:=False)>
    Public Property Contraint() As Boolean
        Get
            Return _Contraint
        End Get
        Set(value As Boolean)
            If Not IsEquals(_Contraint, value) Then
                _Contraint = value
                OnPropertyChanged("Contraint")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nullable byte column overriding the base property.
    ''' </summary>
    Private _Statut As System.Nullable(Of Byte)
    <Column(Storage:="_Statut")>
    Public Overrides Property Statut() As System.Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(value As System.Nullable(Of Byte))
            ' Stored as given, with no comparison and no change notification.
            _Statut = value

        End Set
    End Property


    ''' <summary>
    ''' Not mapped; also the source that ListeNutrimentsCompatible copies on its first read.
    ''' </summary>
    Private _ListeNutriments As List(Of NutrimentProduit)
    Public Property ListeNutriments() As List(Of NutrimentProduit)
        Get
            Return _ListeNutriments
        End Get
        Set(value As List(Of NutrimentProduit))
            If Not IsEquals(_ListeNutriments, value) Then
                _ListeNutriments = value
                OnPropertyChanged("_ListeNutriments")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builds its list once, the first time it is read while the cache is empty and ListeNutriments
    ''' is set.
    ''' </summary>
    Private _listeNutrimentsCompatible As List(Of Produits.Model.ICompatibiliteNutriment)
    Public Property ListeNutrimentsCompatible() As List(Of Produits.Model.ICompatibiliteNutriment) Implements Produits.Model.ICompatibiliteProduit.ListeNutrimentsCompatible
        Get
            ' After the first build the cache is returned as is, so replacing or filling
            ' ListeNutriments later is not reflected here; assign Nothing through the setter to
            ' have it rebuilt.
            If IsNothing(_listeNutrimentsCompatible) AndAlso Not IsNothing(_ListeNutriments) Then
                _listeNutrimentsCompatible = New List(Of Produits.Model.ICompatibiliteNutriment)
                For Each nutrimentProduit As NutrimentProduit In _ListeNutriments
                    _listeNutrimentsCompatible.Add(nutrimentProduit)
                Next
            End If
            Return _listeNutrimentsCompatible
        End Get
        Set(value As List(Of Produits.Model.ICompatibiliteNutriment))
            ' Replaces the cache directly, without notification and without touching
            ' ListeNutriments.
            _listeNutrimentsCompatible = value
        End Set
    End Property

    ''' <summary>
    ''' Not mapped; holds Nutriment objects, not the NutrimentProduit items of ListeNutriments.
    ''' </summary>
    Private _ListeNutrimentsTransfert As List(Of Nutriment)
    Public Property ListeNutrimentsTransfert() As List(Of Nutriment)
        Get
            Return _ListeNutrimentsTransfert
        End Get
        Set(value As List(Of Nutriment))
            If Not IsEquals(_ListeNutrimentsTransfert, value) Then
                _ListeNutrimentsTransfert = value
                OnPropertyChanged("ListeNutrimentsTransfert")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Writes the field directly, so no Base_cdc notification is raised.
    ''' </summary>
    Public Sub SetBaseCdc(baseCdc As Boolean)
        _base_cdc = baseCdc
    End Sub

    ''' <summary>
    ''' Same code assignment as SetNewCode, but the attached breeder is left unchanged.
    ''' </summary>
    Public Sub SetCodeProduit()
        CodeProduit = GestionDonnees.NewCode("PRODUIT")
    End Sub

    ''' <summary>
    ''' Example: Nom "Orge" gives "PRODUIT:Orge"; a Nothing name gives "PRODUIT:".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "PRODUIT:" & _Nom
    End Function

    ''' <summary>
    ''' Copies every writable public property of the origin onto this instance; a Nothing origin
    ''' leaves this product unchanged.
    ''' </summary>
    Public Sub CopyFrom(origin As Produit)
        If Not IsNothing(origin) Then
            ' Uses the origin's runtime type, and reflection returns properties in no guaranteed
            ' order, so setters with side effects such as CategorieX may run before or after the
            ' values they change.
            For Each p As System.Reflection.PropertyInfo In origin.GetType().GetProperties()
                ' Each property is copied in its own Try, so a failing setter or getter skips only
                ' that property and the copy goes on.
                Try
                    If p.CanWrite Then
                        ' Values go through the public setters, so notifications and association
                        ' side effects run, and ModeCopie itself is copied from the origin.
                        p.SetValue(Me, p.GetValue(origin, Nothing), Nothing)
                    End If
                Catch ex As Exception

                End Try
            Next


            ' Set again after the loop so the ingestibility key and entity end as the origin's,
            ' whatever CategorieX or the loop order wrote before.
            _Code_ingestibilite = origin.Code_ingestibilite
            IngestibiliteX = origin.IngestibiliteX

        End If
    End Sub

    ''' <summary>
    ''' Price per kg scaled by the value RenvoieMSProduit returns for this product's three codes,
    ''' read as a percentage.
    ''' </summary>
    Public Function GetPrixMB() As Single
        Try
            Dim MS = NutrimentProduitRepository.RenvoieMSProduit(CodeProduit, CodeUser, CodeRegion)
            ' A zero result is treated as 100, so the price is returned unscaled.
            If MS = 0 Then
                MS = 100
            End If
            ' Example: Prix_kg 200 with 88 gives 200 × 88 / 100 = 176; with 0 it gives 200.
            Return Val(_Prix_kg) * MS / 100
        Catch
            ' Any exception from the lookup or the calculation falls back to the unscaled price.
            Return Val(_Prix_kg)
        End Try
    End Function

    ''' <summary>
    ''' Not mapped; CodeRecette reads its value.
    ''' </summary>
    Private _evremexEnCours As LansaTro.Evremex.DAO.EvremexRecetteParametres
    Public Property EvremexEnCours As LansaTro.Evremex.DAO.EvremexRecetteParametres Implements Produits.Model.ICompatibiliteProduit.EvremexEnCours
        Get
            Return _evremexEnCours
        End Get
        Set(value As LansaTro.Evremex.DAO.EvremexRecetteParametres)
            _evremexEnCours = value
        End Set
    End Property

    Private _codeRecette As System.Nullable(Of Integer)
    Public Property CodeRecette() As System.Nullable(Of Integer) Implements Produits.Model.ICompatibiliteProduit.CodeRecette
        Get
            ' Derived only from the current Evremex recipe parameters; the value given to the
            ' setter is not what this getter returns. Returns Nothing while no recipe is in
            ' progress.
            If Not IsNothing(_evremexEnCours) Then
                Return _evremexEnCours.Code_evremex_recette_parametres
            End If
            Return Nothing
        End Get
        Set(value As System.Nullable(Of Integer))
            ' Only stores the value; the getter above never reads this field.
            _codeRecette = value
        End Set
    End Property


    ''' <summary>
    ''' Not mapped, and the setter raises no notification, as with Maxi.
    ''' </summary>
    Private _mini As System.Nullable(Of Single)
    Public Property Mini() As System.Nullable(Of Single)
        Get
            Return _mini
        End Get
        Set(value As System.Nullable(Of Single))
            If Not IsEquals(_mini, value) Then
                _mini = value

            End If
        End Set
    End Property

    Private _maxi As System.Nullable(Of Single)
    Public Property Maxi() As System.Nullable(Of Single)
        Get
            Return _maxi
        End Get
        Set(value As System.Nullable(Of Single))
            If Not IsEquals(_maxi, value) Then
                _maxi = value

            End If
        End Set
    End Property

    ''' <summary>
    ''' Built on first read from the current product, user and region codes, the base country
    ''' constant and the ELEVEUR location, then cached.
    ''' </summary>
    Private _id As Id
    Public Property Id() As Id Implements Produits.Model.ICompatibiliteProduit.Id
        Get
            If IsNothing(_id) Then
                ' Later changes to the codes do not rebuild it: assign keys, for example through
                ' SetCodeProduit or SetCodeEntite, before the first read, or set Id to Nothing to
                ' have it rebuilt.
                _id = New Id(CodeProduit, CodeUser, CodeRegion, CODE_PAYS_BASE, EnumsApplication.Location.ELEVEUR)
            End If
            Return _id
        End Get
        Set(value As Id)
            _id = value
        End Set
    End Property

    ''' <summary>Share of the product in the mineral formula on fresh matter (0.5 is half); not stored.</summary>
    Public Property CoeffMB As Single
    ''' <summary>CoeffMB brought back to the whole mineral dose, options included; not stored.</summary>
    Public Property PourcentageMB As Single

    ''' <summary>Name of the product in the formulation: its formulation code, or its name without one.</summary>
    Public ReadOnly Property NomFormulation As String
        Get
            ' An empty code counts as missing, like Nothing.
            If String.IsNullOrEmpty(Code_formulation) Then Return Nom
            Return Code_formulation
        End Get
    End Property
End Class
