''' <summary>
''' Maps the PRODUIT_MONDIAL table.
''' </summary>
<Table(Name:="PRODUIT_MONDIAL")>
Public Class ProduitMondial
    Inherits ProduitCommun

    ''' <summary>
    ''' Primary key; GetCode returns it directly, and SetCodeProduit, reached also through
    ''' SetNewCode, fills it from NewCode.
    ''' </summary>
    Private _Code_produit_mondial As Integer

    <Column(Storage:="_Code_produit_mondial", IsPrimaryKey:=True)>
    Public Property Code_produit_mondial() As Integer
        Get
            Return _Code_produit_mondial
        End Get
        Set(ByVal value As Integer)
            ' PropertyChanged fires only when the value differs from the stored one; every
            ' notifying setter of this class follows this pattern.
            If Not IsEquals(_Code_produit_mondial, value) Then
                _Code_produit_mondial = value
                OnPropertyChanged("Code_produit_mondial")
            End If
        End Set
    End Property

    Private _Nom As String

    ''' <summary>
    ''' Nom overrides the ProduitCommun member, so calls made through the base class read and write
    ''' this column.
    ''' </summary>
    <Column(Storage:="_Nom")>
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

    Private _Ingestibilite As Boolean

    ''' <summary>
    ''' Ingestibilite is a Boolean column kept apart from the nullable Code_ingestibilite; neither
    ''' is set from the other in this class.
    ''' </summary>
    <Column(Storage:="_Ingestibilite")>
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

    Private _Obsolete As Boolean

    <Column(Storage:="_Obsolete")>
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

    Private _Cultivable As Boolean

    <Column(Storage:="_Cultivable")>
    Public Property Cultivable() As Boolean
        Get
            Return _Cultivable
        End Get
        Set(ByVal value As Boolean)
            If Not IsEquals(_Cultivable, value) Then
                _Cultivable = value
                OnPropertyChanged("Cultivable")
            End If
        End Set
    End Property

    Private _Date_creation As Nullable(Of Date)

    <Column(Storage:="_Date_creation", CanBeNull:=True)>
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

    Private _Date_modif As Nullable(Of Date)

    <Column(Storage:="_Date_modif", CanBeNull:=True)>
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

    Private _Mini_incorporation As Nullable(Of Single)

    ''' <summary>
    ''' Mini_incorporation may be Nothing; no range is checked on it here, not even in Valider.
    ''' </summary>
    <Column(Storage:="_Mini_incorporation", CanBeNull:=True)>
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

    Private _Code_categorie As Integer

    <Column(Storage:="_Code_categorie")>
    Public Overrides Property Code_categorie() As Integer
        Get
            Return _Code_categorie
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_categorie, value) Then
                _Code_categorie = value
                OnPropertyChanged("Code_categorie")
            End If
        End Set
    End Property

    Private _Code_ingestibilite As Nullable(Of Integer)

    <Column(Storage:="_Code_ingestibilite", CanBeNull:=True)>
    Public Property Code_ingestibilite() As Nullable(Of Integer)
        Get
            Return _Code_ingestibilite
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Code_ingestibilite, value) Then
                _Code_ingestibilite = value
                OnPropertyChanged("Code_ingestibilite")
            End If
        End Set
    End Property

    Private _Code_marque As Nullable(Of Integer)

    <Column(Storage:="_Code_marque", CanBeNull:=True)>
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

    Private _Code_gamme As Nullable(Of Integer)

    <Column(Storage:="_Code_gamme", CanBeNull:=True)>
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

    Private _Code_gamme_mineral As Nullable(Of Integer)

    ''' <summary>
    ''' Any value here, 0 included, makes EstUnTypeMineral true; Nothing makes it false.
    ''' </summary>
    <Column(Storage:="_Code_gamme_mineral", CanBeNull:=True)>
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

    Private _Statut As Nullable(Of Byte)

    <Column(Storage:="_Statut", CanBeNull:=True)>
    Public Overrides Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            ' Statut is the one column set with no equality check and no PropertyChanged.
            _Statut = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the Categorie row reached through Code_categorie.
    ''' </summary>
    Private _CategorieX As EntityRef(Of Categorie)

    <Association(Storage:="_CategorieX", ThisKey:="Code_categorie")>
    Public Property CategorieX() As Categorie
        Get
            Return _CategorieX.Entity
        End Get
        Set(ByVal value As Categorie)
            _CategorieX.Entity = value
            ' Setting the category copies its key into the backing field without notification;
            ' setting Nothing drops the link but keeps Code_categorie, so Valider still sees the
            ' former category.
            If Not IsNothing(value) Then _Code_categorie = value.Code_categorie
        End Set
    End Property

    Private _MarqueX As EntityRef(Of Marque)

    <Association(Storage:="_MarqueX", ThisKey:="Code_marque")>
    Public Property MarqueX() As Marque
        Get
            Return _MarqueX.Entity
        End Get
        Set(ByVal value As Marque)
            _MarqueX.Entity = value
            ' The brand's key is written straight into Code_marque's field; assigning Nothing
            ' leaves the code as it was.
            If Not IsNothing(value) Then _Code_marque = value.Code_marque
        End Set
    End Property

    Private _GammeMineralX As EntityRef(Of GammeMineral)

    <Association(Storage:="_GammeMineralX", ThisKey:="Code_gamme_mineral")>
    Public Overrides Property GammeMineralX() As GammeMineral
        Get
            Return _GammeMineralX.Entity
        End Get
        Set(ByVal value As GammeMineral)
            _GammeMineralX.Entity = value
            ' Assigning a range also sets Code_gamme_mineral, which turns EstUnTypeMineral true;
            ' clearing it with Nothing leaves both the code and the flag as they were.
            If Not IsNothing(value) Then _Code_gamme_mineral = value.Code_gamme_mineral
        End Set
    End Property

    ''' <summary>
    ''' Not stored with the row. The view model base's ChargerCouleurDestination sets it to 1, the
    ''' plain colour, on every destination product before a transfer.
    ''' </summary>
    Public Property Couleur As Integer

    ''' <summary>
    ''' EstTransfere and ListeNutrimentsTransfert carry no Column attribute, so they are neither
    ''' saved nor loaded with the row and keep their values only on this object.
    ''' </summary>
    Public Property EstTransfere As Boolean

    Public Property ListeNutrimentsTransfert As List(Of Nutriment)

    ''' <summary>
    ''' Copies every writable public property by reflection, those inherited from ProduitCommun
    ''' included, along with the key, the associations and the transfer fields; the copy therefore
    ''' keeps the origin's code until SetNewCode is called and shares its nutrient list. A property
    ''' whose read or write throws is skipped, and Nothing as origin changes nothing.
    ''' </summary>
    Public Sub CopyFrom(ByRef origin As ProduitMondial)
        If Not IsNothing(origin) Then
            For Each prp As Reflection.PropertyInfo In origin.GetType.GetProperties
                Try
                    If prp.CanWrite Then prp.SetValue(Me, prp.GetValue(origin, Nothing), Nothing)
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Takes a new key from NewCode for PRODUIT_MONDIAL, replacing any key copied in by CopyFrom.
    ''' </summary>
    Public Sub SetCodeProduit()
        Code_produit_mondial = NewCode("PRODUIT_MONDIAL")
    End Sub

    ''' <summary>
    ''' The name is normalised as for farmer products before the checks; a new product may not reuse
    ''' an existing name, an edited one may keep its own. A category is required.
    ''' </summary>
    Public Function Valider(Optional ByVal modification As Boolean = False) As Boolean
        ' The name is passed through SansAccents, upper-cased and trimmed, and written back before
        ' any check, so the stored name is the normalised one even if a later check fails.
        Nom = Trim(UCase(SansAccents(Nom)))
        If Len(Nom) = 0 Then
            AfficherMessageErreur(Declarations.TypeMessage.ERREUR_CHAMP_VIDE, "de produit correct")
            Return False
        End If
        Dim codeExistant As String = RenvoieCode(Nom, "PRODUIT_MONDIAL")
        ' A code returned for the name is a duplicate unless this is a modification of that same
        ' product. For example, editing product 12 whose name maps to "12" passes, while a new
        ' product with that name is refused.
        If codeExistant <> "" And Not (modification And codeExistant = Code_produit_mondial.ToString) Then
            AfficherMessageErreur(Declarations.TypeMessage.ERREUR_DOUBLON, "")
            Return False
        End If
        ' 0 counts as no category chosen: a name that passes both earlier checks still fails here
        ' until a category is selected.
        If Code_categorie = 0 Then
            AfficherMessageErreur(Declarations.TypeMessage.ERREUR_SELECTION, "la catégorie")
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' True for a mineral product, decided only by Code_gamme_mineral holding a value.
    ''' </summary>
    Public ReadOnly Property EstUnTypeMineral As Boolean
        Get
            Return Code_gamme_mineral.HasValue
        End Get
    End Property

    ''' <summary>
    ''' Reads the backing field rather than the property; both give the same key.
    ''' </summary>
    Public Overrides Function GetCode() As Integer
        Return _Code_produit_mondial
    End Function

    ''' <summary>
    ''' Lets code working through ProduitCommun give a new key without knowing the level.
    ''' </summary>
    Public Overrides Sub SetNewCode()
        SetCodeProduit()
    End Sub

    ''' <summary>
    ''' Worldwide products belong to no country or region, so there is no entity key to set.
    ''' </summary>
    Public Overrides Sub SetCodeEntite()
    End Sub

    ''' <summary>
    ''' SetOrigine and SupprimerOrigine do nothing at this level; the source argument is ignored.
    ''' </summary>
    Public Overrides Sub SetOrigine(ByVal source As ProduitCommun)
    End Sub

    Public Overrides Sub SupprimerOrigine()
    End Sub

    ''' <summary>
    ''' The label returned identifies the worldwide level to callers working through ProduitCommun.
    ''' </summary>
    Public Overrides Function GetTable() As String
        Return "mondial"
    End Function

End Class
