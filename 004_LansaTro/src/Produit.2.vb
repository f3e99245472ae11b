Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.Windows

<Table(Name:="PRODUIT")> _
Public Class Produit
    Inherits ProduitCommun

#Region "Attributes"
    Private _posologie As Nullable(Of Single)
    Private _mineral_carte As Boolean = False
    Private _Color As String
    Private _EstTransfere As Boolean = False
    Private _Couleur As Integer
    Private _Code_produit As Integer
    Private _Code_user As Integer
    Private _Code_region_user As Integer
    ''' <summary>
    ''' The farmer code starts at 0 rather than Nothing.
    ''' </summary>
    Private _Code_eleveur As Nullable(Of Integer) = 0
    Private _EleveurX As EntityRef(Of Eleveur)
    Private _Code_technicien As Integer
    Private _TechnicienX As EntityRef(Of Technicien)
    Private _Code_lettre_carte As Nullable(Of Integer)
    Private _LettreCarteX As EntityRef(Of LettreCarte)
    Private _Archivage_manuel As Boolean = False
    Private _Code_categorie As Integer
    Private _CategorieX As EntityRef(Of Categorie)
    Private _Code_marque As Nullable(Of Integer)
    Private _MarqueX As EntityRef(Of Marque)
    Private _Code_calcul As Nullable(Of Integer)
    Private _CalculX As EntityRef(Of Calcul)
    Private _Code_region As Nullable(Of Integer)
    Private _RegionX As EntityRef(Of Region)
    Private _Code_ingestibilite As Nullable(Of Integer)
    Private _IngestibiliteX As EntityRef(Of Ingestibilite)
    Private _Nom As String
    ''' <summary>
    ''' Nom_ration starts as an empty string, not Nothing, and has no Column mapping, so it is never
    ''' stored.
    ''' </summary>
    Private _Nom_ration As String = ""
    Private _Origine As String
    Private _Code_produit_orig As Nullable(Of Integer)
    Private _Code_entite_orig As Nullable(Of Integer)
    Private _Date_creation As Nullable(Of Date)
    Private _Date_modif As Nullable(Of Date)
    Private _Date_derniere_utilisation As Nullable(Of Date)
    Private _Prix_kg As Nullable(Of Single)
    Private _Prix_affichage As Nullable(Of Single)
    Private _Prix_ms As Boolean
    Private _Ingestibilite As Boolean
    Private _Conseil_incorporation As String
    Private _Compose As Nullable(Of Boolean)
    Private _Regional As Nullable(Of Boolean)
    ''' <summary>
    ''' New products start with manual transfer enabled until SetTransfertManuel says otherwise.
    ''' </summary>
    Private _Transfert_manuel As Nullable(Of Boolean) = True
    Private _Myriade As Nullable(Of Boolean)
    Private _Surtaxe As Nullable(Of Single)
    Private _Obsolete As Boolean
    Private _Date_archivage As Nullable(Of Date)
    Private _Code_formulation As String
    Private _Mini_incorporation As Nullable(Of Single)
    Private _Cultivable As Nullable(Of Boolean)
    Private _Code_gamme As Nullable(Of Integer)
    Private _GammeX As EntityRef(Of Gamme)
    Private _Code_gamme_mineral As Nullable(Of Integer)
    Private _GammeMineralX As EntityRef(Of GammeMineral)
    Private _Statut As Nullable(Of Byte)
    Private _ListeNutriments As List(Of NutrimentProduit)
    Private _ListeNutrimentsTransfert As List(Of Nutriment)
    Private _etat As New Etat
#End Region

#Region "Functions/Subs"
    Overrides Function GetCode() As Integer
        Return _Code_produit
    End Function

    ''' <summary>
    ''' Records where the product came from. National and regional sources store "N" or "R", with
    ''' the source product code and its country or region code. World and farmer sources reset the
    ''' origin to "T". The casts require RenvoieLocation to agree with the actual source type. A
    ''' location not listed here leaves the origin unchanged.
    ''' </summary>
    Overrides Sub SetOrigine(source As ProduitCommun)
        Select Case RenvoieLocation(source)
            Case Location.MONDIAL
                SupprimerOrigine()
            Case Location.NATIONAL
                Origine = "N"
                Code_produit_orig = CType(source, ProduitNational).Code_produit_national
                Code_entite_orig = CType(source, ProduitNational).Code_pays
            Case Location.REGIONAL
                Origine = "R"
                Code_produit_orig = CType(source, ProduitRegional).Code_produit_regional
                Code_entite_orig = CType(source, ProduitRegional).Code_region
            Case Location.ELEVEUR
                SupprimerOrigine()
        End Select
    End Sub

#End Region

#Region "Propriétés"
    <Column(Storage:="_posologie", CanBeNull:=True)> _
    Public Property Posologie() As Nullable(Of Single)
        Get
            Return _posologie
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(_posologie, value) Then
                _posologie = value
                OnPropertyChanged("Posologie")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Visible only when Mineral_carte is True.
    ''' </summary>
    Overrides ReadOnly Property MineralVisibility() As Visibility
        Get
            If _mineral_carte Then Return Visibility.Visible Else Return Visibility.Collapsed
        End Get
    End Property

    <Column(Storage:="_mineral_carte", CanBeNull:=False)> _
    Public Property Mineral_carte() As Boolean
        Get
            Return _mineral_carte
        End Get
        Set(ByVal value As Boolean)
            If Not IsEquals(_mineral_carte, value) Then
                _mineral_carte = value
                OnPropertyChanged("Mineral_carte")
            End If
        End Set
    End Property

    ''' <summary>
    ''' "T" with both origin codes cleared is the state also applied by Valider when Origine is
    ''' empty.
    ''' </summary>
    Overrides Sub SupprimerOrigine()
        Origine = "T"
        Code_produit_orig = Nothing
        Code_entite_orig = Nothing
    End Sub

    ''' <summary>
    ''' Assigns a new product code and attaches the common farmer. SetCodeProduit assigns only the
    ''' code.
    ''' </summary>
    Overrides Sub SetNewCode()
        Code_produit = NewCode("PRODUIT")
        EleveurX = EleveurViewModel.GetEleveurCommun
    End Sub

    Overrides Sub SetCodeEntite()
        Code_user = CODE_TECHNICIEN_BASE
        Code_region_user = CODE_REGION_BASE
    End Sub

    ''' <summary>
    ''' Stores the inverse: an automatic update gives Transfert_manuel = False.
    ''' </summary>
    Overrides Sub SetTransfertManuel(majAutomatique As Boolean)
        Transfert_manuel = Not majAutomatique
    End Sub

    Overrides Function GetTable() As String
        Return "éleveur"
    End Function

    ''' <summary>
    ''' The MSFI test takes precedence over the mineral test, and Red is the fallback. This is
    ''' computed on each read and never stored.
    ''' </summary>
    Public ReadOnly Property Color() As String
        Get
            If EstUnTypeMSFI() Then
                Return "Green"
            ElseIf EstUnTypeMineral() Then
                Return "Blue"
            Else
                Return "Red"
            End If
        End Get
    End Property

    ''' <summary>
    ''' No change notification, so bindings are not refreshed when this is set.
    ''' </summary>
    Public Property EstTransfere As Boolean
        Get
            Return _EstTransfere
        End Get
        Set(value As Boolean)
            _EstTransfere = value
        End Set
    End Property
    Public Property Couleur() As Integer
        Get
            Return _Couleur
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Couleur, value) Then
                _Couleur = value
                OnPropertyChanged("Couleur")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Code_produit, Code_user and Code_region_user together form the primary key. The same product
    ''' code may therefore exist under another user or region.
    ''' </summary>
    <Column(Storage:="_Code_produit", IsPrimaryKey:=True)> _
    Public Property Code_produit() As Integer
        Get
            Return _Code_produit
        End Get
        Set(ByVal value As Integer)
            ' Setters raise OnPropertyChanged only when IsEquals reports a real change. Assigning
            ' the same value notifies nothing.
            If Not IsEquals(_Code_produit, value) Then
                _Code_produit = value
                OnPropertyChanged("Code_produit")
            End If
        End Set
    End Property

    <Column(Storage:="_Code_user", IsPrimaryKey:=True)> _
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

    <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)> _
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

    <Column(Storage:="_Code_eleveur")> _
    Public Property Code_eleveur() As Nullable(Of Integer)
        Get
            Return _Code_eleveur
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Code_eleveur, value) Then
                _Code_eleveur = value
                OnPropertyChanged("Code_eleveur")
                ' The farmer is resolved with the current Code_user and Code_region_user, so those
                ' keys must be set before Code_eleveur for the lookup to use the right owner.
                EleveurX = EleveurViewModel.GetElementByCode(value.Value, Code_user, Code_region_user)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The association uses the same three-part key as the product. Assigning an entity copies its
    ''' code into the backing field without raising a change notification. Assigning Nothing clears
    ''' the entity but leaves the code unchanged.
    ''' </summary>
    <Association(Storage:="_EleveurX", ThisKey:="Code_eleveur,Code_user,Code_region_user")> _
    Public Property EleveurX() As Eleveur
        Get
            Return Me._EleveurX.Entity
        End Get
        Set(ByVal value As Eleveur)
            Me._EleveurX.Entity = value
            If (Not IsNothing(value)) Then
                _Code_eleveur = Me._EleveurX.Entity.Code_eleveur
            End If
        End Set
    End Property

    <Column(Storage:="_Code_technicien", CanBeNull:=False)> _
    Public Property Code_technicien() As Integer
        Get
            Return _Code_technicien
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_technicien, value) Then
                _Code_technicien = value
                OnPropertyChanged("Code_technicien")
            End If
        End Set
    End Property

    <Association(Storage:="_TechnicienX", ThisKey:="Code_technicien")> _
    Public Property TechnicienX() As Technicien
        Get
            Return Me._TechnicienX.Entity
        End Get
        Set(ByVal value As Technicien)
            Me._TechnicienX.Entity = value
            If (Not IsNothing(value)) Then
                _Code_technicien = Me._TechnicienX.Entity.Code_technicien
            End If
        End Set
    End Property

    <Column(Storage:="_Code_lettre_carte")> _
    Public Property Code_lettre_carte() As Nullable(Of Integer)
        Get
            Return _Code_lettre_carte
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Code_lettre_carte, value) Then
                _Code_lettre_carte = value
                OnPropertyChanged("Code_lettre_carte")
            End If
        End Set
    End Property

    <Association(Storage:="_LettreCarteX", ThisKey:="Code_lettre_carte")> _
    Public Property LettreCarteX() As LettreCarte
        Get
            Return Me._LettreCarteX.Entity
        End Get
        Set(ByVal value As LettreCarte)
            Me._LettreCarteX.Entity = value
            If (Not IsNothing(value)) Then
                _Code_lettre_carte = Me._LettreCarteX.Entity.Code_lettre_carte
            End If
        End Set
    End Property

    <Column(Storage:="_Archivage_manuel", CanBeNull:=False)> _
    Public Property Archivage_manuel() As Boolean
        Get
            Return _Archivage_manuel
        End Get
        Set(ByVal value As Boolean)
            If Not IsEquals(_Archivage_manuel, value) Then
                _Archivage_manuel = value
                OnPropertyChanged("Archivage_manuel")
            End If
        End Set
    End Property

    <Column(Storage:="_Code_categorie", CanBeNull:=False)> _
    Public Overrides Property Code_categorie() As Integer
        Get
            Return _Code_categorie
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_categorie, value) Then
                _Code_categorie = value
                OnPropertyChanged("Code_categorie")
                ' An unknown code makes the CategorieX setter keep _Code_categorie as just
                ' assigned, with no entity.
                CategorieX = CategorieViewModel.GetElementByCode(value)
            End If
        End Set
    End Property

    <Association(Storage:="_CategorieX", ThisKey:="Code_categorie")> _
Public Property CategorieX() As Categorie
        Get
            Return Me._CategorieX.Entity
        End Get
        Set(ByVal value As Categorie)
            Me._CategorieX.Entity = value
            If (Not IsNothing(value)) Then
                _Code_categorie = Me._CategorieX.Entity.Code_categorie
            End If
        End Set
    End Property

    <Column(Storage:="_Code_marque")> _
    Public Property Code_marque() As Nullable(Of Integer)
        Get
            Return _Code_marque
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Code_marque, value) Then
                _Code_marque = value
                OnPropertyChanged("Code_marque")
            End If
        End Set
    End Property

    <Association(Storage:="_MarqueX", ThisKey:="Code_marque")> _
Public Property MarqueX() As Marque
        Get
            Return Me._MarqueX.Entity
        End Get
        Set(ByVal value As Marque)
            Me._MarqueX.Entity = value
            If (Not IsNothing(value)) Then
                _Code_marque = Me._MarqueX.Entity.Code_marque
            End If
        End Set
    End Property

    <Column(Storage:="_Code_calcul")> _
    Public Property Code_calcul() As Nullable(Of Integer)
        Get
            Return _Code_calcul
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Code_calcul, value) Then
                _Code_calcul = value
                OnPropertyChanged("Code_calcul")
            End If
        End Set
    End Property

    <Association(Storage:="_CalculX", ThisKey:="Code_calcul,Code_user,Code_region_user")> _
Public Property CalculX() As Calcul
        Get
            Return Me._CalculX.Entity
        End Get
        Set(ByVal value As Calcul)
            Me._CalculX.Entity = value
            If (Not IsNothing(value)) Then
                _Code_calcul = Me._CalculX.Entity.Code_calcul
            End If
        End Set
    End Property

    <Column(Storage:="_Code_region")> _
    Public Property Code_region() As Nullable(Of Integer)
        Get
            Return _Code_region
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Code_region, value) Then
                _Code_region = value
                OnPropertyChanged("Code_region")
            End If
        End Set
    End Property

    <Association(Storage:="_RegionX", ThisKey:="Code_region")> _
Public Property RegionX() As Region
        Get
            Return Me._RegionX.Entity
        End Get
        Set(ByVal value As Region)
            Me._RegionX.Entity = value
            If (Not IsNothing(value)) Then
                _Code_region = Me._RegionX.Entity.Code_region
            End If
        End Set
    End Property

    <Column(Storage:="_Code_ingestibilite")> _
    Public Property Code_ingestibilite() As Nullable(Of Integer)
        Get
            Return _Code_ingestibilite
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Code_ingestibilite, value) Then
                _Code_ingestibilite = value
                OnPropertyChanged("Code_ingestibilite")
                ' SingleOrDefault returns Nothing when no row matches and throws when several rows
                ' share the code.
                IngestibiliteX = db.Ingestibilite.Where(Function(cat) cat.Code_ingestibilite = value).SingleOrDefault
            End If
        End Set
    End Property

    <Association(Storage:="_IngestibiliteX", ThisKey:="Code_ingestibilite")> _
Public Property IngestibiliteX() As Ingestibilite
        Get
            Return Me._IngestibiliteX.Entity
        End Get
        Set(ByVal value As Ingestibilite)
            Me._IngestibiliteX.Entity = value
            If (Not IsNothing(value)) Then
                _Code_ingestibilite = Me._IngestibiliteX.Entity.Code_ingestibilite
            End If
        End Set
    End Property

    <Column(Storage:="_Nom", CanBeNull:=False)> _
    Public Overrides Property Nom() As String
        Get
            Return _Nom
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Nom, value) Then
                _Nom = value
                OnPropertyChanged("Nom")
            End If
        End Set
    End Property

    Public Property Nom_ration() As String
        Get
            Return _Nom_ration
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Nom_ration, value) Then
                _Nom_ration = value
                OnPropertyChanged("Nom_ration")
            End If
        End Set
    End Property

    <Column(Storage:="_Origine", CanBeNull:=True)> _
    Public Property Origine() As String
        Get
            Return _Origine
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Origine, value) Then
                _Origine = value
                OnPropertyChanged("Origine")
            End If
        End Set
    End Property

    <Column(Storage:="_Code_produit_orig", IsPrimaryKey:=False, CanBeNull:=True)> _
    Public Property Code_produit_orig() As Nullable(Of Integer)
        Get
            Return _Code_produit_orig
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Code_produit_orig, value) Then
                _Code_produit_orig = value
                OnPropertyChanged("Code_produit_orig")
            End If
        End Set
    End Property

    <Column(Storage:="_Code_entite_orig", IsPrimaryKey:=False, CanBeNull:=True)> _
    Public Property Code_entite_orig() As Nullable(Of Integer)
        Get
            Return _Code_entite_orig
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Code_entite_orig, value) Then
                _Code_entite_orig = value
                OnPropertyChanged("Code_entite_orig")
            End If
        End Set
    End Property

    <Column(Storage:="_Date_creation", CanBeNull:=True)> _
    Public Overrides Property Date_creation() As Nullable(Of Date)
        Get
            Return _Date_creation
        End Get
        Set(ByVal value As Nullable(Of Date))
            If Not IsEquals(_Date_creation, value) Then
                _Date_creation = value
                OnPropertyChanged("Date_creation")
            End If
        End Set
    End Property

    <Column(Storage:="_Date_modif", CanBeNull:=True)> _
    Public Overrides Property Date_modif() As Nullable(Of Date)
        Get
            Return _Date_modif
        End Get
        Set(ByVal value As Nullable(Of Date))
            If Not IsEquals(_Date_modif, value) Then
                _Date_modif = value
                OnPropertyChanged("Date_modif")
            End If
        End Set
    End Property

    <Column(Storage:="_Date_derniere_utilisation", CanBeNull:=True)> _
    Public Property Date_derniere_utilisation() As Nullable(Of Date)
        Get
            Return _Date_derniere_utilisation
        End Get
        Set(ByVal value As Nullable(Of Date))
            If Not IsEquals(_Date_derniere_utilisation, value) Then
                _Date_derniere_utilisation = value
                OnPropertyChanged("Date_derniere_utilisation")
            End If
        End Set
    End Property

    <Column(Storage:="_Prix_kg")> _
    Public Property Prix_kg() As Nullable(Of Single)
        Get
            Return _Prix_kg
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(_Prix_kg, value) Then
                _Prix_kg = value
                OnPropertyChanged("Prix_kg")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Not mapped to a column, so the displayed price is not saved with the record.
    ''' </summary>
    Public Property Prix_affichage() As Nullable(Of Single)
        Get
            Return _Prix_affichage
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(_Prix_affichage, value) Then
                _Prix_affichage = value
                OnPropertyChanged("Prix_affichage")
            End If
        End Set
    End Property

    <Column(Storage:="_Prix_ms", CanBeNull:=False)> _
    Public Property Prix_ms() As Boolean
        Get
            Return _Prix_ms
        End Get
        Set(ByVal value As Boolean)
            If Not IsEquals(_Prix_ms, value) Then
                _Prix_ms = value
                OnPropertyChanged("Prix_ms")
            End If
        End Set
    End Property

    <Column(Storage:="_Ingestibilite", CanBeNull:=False)> _
    Public Property Ingestibilite() As Boolean
        Get
            Return _Ingestibilite
        End Get
        Set(ByVal value As Boolean)
            If Not IsEquals(_Ingestibilite, value) Then
                _Ingestibilite = value
                OnPropertyChanged("Ingestibilite")
            End If
        End Set
    End Property

    <Column(Storage:="_Conseil_incorporation")> _
    Public Property Conseil_incorporation() As String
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

    <Column(Storage:="_Compose")> _
    Public Property Compose() As Nullable(Of Boolean)
        Get
            Return _Compose
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            If Not IsEquals(_Compose, value) Then
                _Compose = value
                OnPropertyChanged("Compose")
            End If
        End Set
    End Property

    <Column(Storage:="_Regional")> _
    Public Property Regional() As Nullable(Of Boolean)
        Get
            Return _Regional
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            If Not IsEquals(_Regional, value) Then
                _Regional = value
                OnPropertyChanged("Regional")
            End If
        End Set
    End Property

    <Column(Storage:="_Transfert_manuel")> _
    Public Property Transfert_manuel() As Nullable(Of Boolean)
        Get
            Return _Transfert_manuel
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            If Not IsEquals(_Transfert_manuel, value) Then
                _Transfert_manuel = value
                OnPropertyChanged("Transfert_manuel")
            End If
        End Set
    End Property

    <Column(Storage:="_Myriade")> _
    Public Property Myriade() As Nullable(Of Boolean)
        Get
            Return _Myriade
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            If Not IsEquals(_Myriade, value) Then
                _Myriade = value
                OnPropertyChanged("Myriade")
            End If
        End Set
    End Property

    <Column(Storage:="_Surtaxe")> _
    Public Property Surtaxe() As Nullable(Of Single)
        Get
            Return _Surtaxe
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(_Surtaxe, value) Then
                _Surtaxe = value
                OnPropertyChanged("Surtaxe")
            End If
        End Set
    End Property

    <Column(Storage:="_Obsolete")> _
    Public Overrides Property Obsolete() As Boolean
        Get
            Return _Obsolete
        End Get
        Set(ByVal value As Boolean)
            If Not IsEquals(_Obsolete, value) Then
                _Obsolete = value
                OnPropertyChanged("Obsolete")
            End If
        End Set
    End Property

    <Column(Storage:="_Date_archivage", CanBeNull:=True)> _
    Public Property Date_archivage() As Nullable(Of Date)
        Get
            Return _Date_archivage
        End Get
        Set(ByVal value As Nullable(Of Date))
            If Not IsEquals(_Date_archivage, value) Then
                _Date_archivage = value
                OnPropertyChanged("Date_archivage")
            End If
        End Set
    End Property

    <Column(Storage:="_Code_formulation")> _
    Public Property Code_formulation() As String
        Get
            Return _Code_formulation
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Code_formulation, value) Then
                _Code_formulation = value
                OnPropertyChanged("Code_formulation")
            End If
        End Set
    End Property

    <Column(Storage:="_Mini_incorporation")> _
    Public Property Mini_incorporation() As Nullable(Of Single)
        Get
            Return _Mini_incorporation
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(_Mini_incorporation, value) Then
                _Mini_incorporation = value
                OnPropertyChanged("Mini_incorporation")
            End If
        End Set
    End Property

    <Column(Storage:="_Cultivable")> _
    Public Property Cultivable() As Nullable(Of Boolean)
        Get
            Return _Cultivable
        End Get
        Set(value As Nullable(Of Boolean))
            If Not IsEquals(_Cultivable, value) Then
                _Cultivable = value
                OnPropertyChanged("Cultivable")
            End If
        End Set
    End Property

    <Column(Storage:="_Code_gamme")> _
    Public Property Code_gamme() As Nullable(Of Integer)
        Get
            Return _Code_gamme
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Code_gamme, value) Then
                _Code_gamme = value
                OnPropertyChanged("Code_gamme")
            End If
        End Set
    End Property

    <Association(Storage:="_GammeX", ThisKey:="Code_gamme")> _
Public Property GammeX() As Gamme
        Get
            Return Me._GammeX.Entity
        End Get
        Set(ByVal value As Gamme)
            ' Unlike the other associations, setting GammeX does not update Code_gamme.
            Me._GammeX.Entity = value
        End Set
    End Property

    <Column(Storage:="_Code_gamme_mineral")> _
    Public Overrides Property Code_gamme_mineral() As Nullable(Of Integer)
        Get
            Return _Code_gamme_mineral
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Code_gamme_mineral, value) Then
                _Code_gamme_mineral = value
                OnPropertyChanged("Code_gamme_mineral")
            End If
        End Set
    End Property

    <Association(Storage:="_GammeMineralX", ThisKey:="Code_gamme_mineral")> _
Public Overrides Property GammeMineralX() As GammeMineral
        Get
            Return Me._GammeMineralX.Entity
        End Get
        Set(ByVal value As GammeMineral)
            Me._GammeMineralX.Entity = value
            If (Not IsNothing(value)) Then
                ' Assigning Nothing leaves Code_gamme_mineral unchanged.
                _Code_gamme_mineral = value.Code_gamme_mineral
            End If
        End Set
    End Property

    <Column(Storage:="_Statut")> _
    Public Overrides Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            ' Set without comparison or notification, unlike the mapped columns around it.
            _Statut = value
        End Set
    End Property

    ''' <summary>
    ''' Set without notification. Callers replacing the list must refresh bindings themselves.
    ''' </summary>
    Public Property ListeNutriments() As List(Of NutrimentProduit)
        Get
            Return _ListeNutriments
        End Get
        Set(ByVal value As List(Of NutrimentProduit))
            _ListeNutriments = value
        End Set
    End Property

    Public Property ListeNutrimentsTransfert() As List(Of Nutriment)
        Get
            Return _ListeNutrimentsTransfert
        End Get
        Set(ByVal value As List(Of Nutriment))
            If Not IsEquals(_ListeNutrimentsTransfert, value) Then
                _ListeNutrimentsTransfert = value
                OnPropertyChanged("ListeNutrimentsTransfert")
            End If
        End Set
    End Property

    Public Property Etat() As Etat
        Get
            Return _etat
        End Get
        Set(value As Etat)
            _etat = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Checks and normalises the product before saving. It returns False after showing one error
    ''' message, at the first failed rule. On success it also sets owner keys and default values, so
    ''' a True result leaves the record changed. modification means an existing product is being
    ''' edited. estCopie skips only the regional-duplicate check.
    ''' </summary>
    Public Function Valider(Optional ByVal modification As Boolean = False, Optional ByVal estCopie As Boolean = False) As Boolean
        ' The name is normalised before any check: accents handled by SansAccents, then upper
        ' case, then trimmed. With no accents, " mais grain " becomes "MAIS GRAIN". Duplicate
        ' checks compare against this form.
        Nom = Trim(UCase(TraitementChaines.SansAccents(Nom)))
        ' A name made only of spaces is empty after Trim and is rejected here.
        If Len(Nom) = 0 Then
            StandardMessages.AfficherMessageErreur(TypeMessage.ERREUR_CHAMP_VIDE, "de produit correct")
            Return False
        Else
            If modification Then
                Dim nomExistant, codeExistant As String
                nomExistant = GestionDonnees.RenvoieNom(CStr(Code_produit), "PRODUIT", "", "", "", False, True, False, "")
                codeExistant = GestionDonnees.RenvoieCode(Nom, "PRODUIT", "", "", False, True)
                ' A non-empty codeExistant that differs from this product's code means the name
                ' matches another product. An empty result means no match, and the edit proceeds.
                If codeExistant <> "" And codeExistant <> Code_produit.ToString Then
                    ' This product's stored name normalises to the same text, so Nom takes back
                    ' the stored spelling instead of raising a duplicate error.
                    If Trim(UCase(TraitementChaines.SansAccents(nomExistant))) = Nom Then
                        Nom = nomExistant
                    Else
                        StandardMessages.AfficherMessageErreur(TypeMessage.ERREUR_DOUBLON, "")
                        Return False
                    End If
                End If
            Else
                ' A new product is rejected as soon as any product code is found for the
                ' normalised name.
                If GestionDonnees.RenvoieCode(Nom, "PRODUIT", "", "", False, True) <> "" Then
                    StandardMessages.AfficherMessageErreur(TypeMessage.ERREUR_DOUBLON, "")
                    Return False
                End If
            End If
            ' VB string equality treats Nothing as "", so a missing origin also becomes "T".
            If Origine = "" Then Origine = "T"
            ' Only new, non-copied products are also checked against the regional product table.
            ' Edits and copies bypass this check.
            If Not modification AndAlso Not estCopie AndAlso GestionDonnees.RenvoieCode(Nom, "PRODUIT_REGIONAL", "", "", False, True) <> "" Then
                StandardMessages.AfficherMessageErreur(TypeMessage.ERREUR_PRODUIT_DOUBLON, "clients")
                Return False
            Else
                ' Code_categorie's setter resolves CategorieX. A code that resolves to nothing
                ' leaves CategorieX Nothing, and the product is rejected here.
                If IsNothing(CategorieX) Then
                    StandardMessages.AfficherMessageErreur(TypeMessage.ERREUR_SELECTION, "la catégorie")
                    Return False
                Else
                    ' SetNewCode attaches the common farmer, so records created through it pass
                    ' this check unless EleveurX is cleared later.
                    If IsNothing(EleveurX) Then
                        StandardMessages.AfficherMessageErreur(TypeMessage.ERREUR_SELECTION, "l'éleveur")
                        Return False
                    Else
                        ' Surtaxe is kept only when both Compose and Myriade are True. Nullable
                        ' And gives Nothing or False otherwise, and in every other case Surtaxe is
                        ' reset to 0.
                        If Compose And Myriade Then
                            StandardMessages.AfficherMessageErreur(TypeMessage.ERREUR_PRODUIT_COMPOSE_MYRIADE, "")
                        Else
                            Surtaxe = 0
                        End If
                        ' Only the code is set here. The Code_technicien setter does not resolve
                        ' TechnicienX, so TechnicienX remains Nothing afterwards. A failure is
                        ' logged, and validation continues.
                        If IsNothing(TechnicienX) Then
                            Try
                                Code_technicien = CODE_TECHNICIEN_BASE
                            Catch ex As Exception
                                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                            End Try
                        End If
                        ' The owner keys are always overwritten with the base values, for edits as
                        ' well as new records, matching SetCodeEntite.
                        Code_user = CODE_TECHNICIEN_BASE
                        Code_region_user = CODE_REGION_BASE
                        ' The Code_region setter does not resolve RegionX, so RegionX is looked up
                        ' explicitly right after.
                        Code_region = CODE_REGION_BASE
                        RegionX = RegionModel.GetElementByCode(Code_region.Value)
                        If IsNothing(Regional) Then Regional = False
                        ' This goes through the Code_ingestibilite setter, which queries
                        ' db.Ingestibilite for code 0. If no row has code 0, IngestibiliteX stays
                        ' Nothing and the code stays 0.
                        If IsNothing(Code_ingestibilite) Then Code_ingestibilite = 0
                        Return True
                    End If
                End If
            End If
        End If
    End Function

    Public Sub SetCodeProduit()
        Code_produit = NewCode("PRODUIT")
    End Sub

    ''' <summary>
    ''' For example "PRODUIT:MAIS GRAIN". The backing field is read directly, so no property logic
    ''' runs.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "PRODUIT:" & _Nom
    End Function

    ''' <summary>
    ''' Copies every writable public property of origin through reflection, including the key fields
    ''' Code_produit, Code_user and Code_region_user. A copy meant as a new row therefore needs a
    ''' fresh code afterwards, for example via SetCodeProduit. Setters run with their side effects,
    ''' such as entity lookups on code properties.
    ''' </summary>
    Public Sub CopyFrom(origin As Produit)
        If Not IsNothing(origin) Then
            Dim proprietes As System.Reflection.PropertyInfo() = origin.GetType().GetProperties()
            For Each propriete As System.Reflection.PropertyInfo In proprietes
                Try
                    ' A property whose getter or setter throws is skipped, and the remaining
                    ' properties are still copied. The order of GetProperties is not guaranteed,
                    ' so setters that depend on other properties may see either the old or the
                    ' copied value.
                    If propriete.CanWrite Then propriete.SetValue(Me, propriete.GetValue(origin, Nothing), Nothing)
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

End Class
