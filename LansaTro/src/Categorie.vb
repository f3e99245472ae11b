' Maps a row of the CATEGORIE table onto a LINQ to SQL entity derived from SelectableItem. Most
' column setters raise a change notification only when the value really changes. Associations link
' the row to its ingestibility and category type rows, and to the products and regional products
' that point back through Code_categorie. Beyond storage, the class offers a reflection-based
' copy, a field-by-field equality test and assignment of a new key. A validation step normalises
' the name and rejects an empty or duplicate name, or a missing type or ingestibility code.
Imports System.Xml.Serialization.XmlSerializer
Imports System.Data.SqlServerCe
Imports System.ComponentModel
Imports System.Reflection
Imports System.Drawing.Color
Imports System.Data.Linq.Mapping
Imports System.Data.Linq


<Table(Name:="CATEGORIE")> Public Class Categorie
    Inherits SelectableItem


#Region "Propriétés et paramètres liés à la base de données"

#Region "Colonnes de la table"

    Private _Code_categorie As Integer
    Private _Code_type_categorie As Nullable(Of Integer)
    Private _Nom As String
    Private _NomTraduction As String = ""
    Private _Ordre_affichage As Nullable(Of Integer)
    Private _MS As Boolean
    Private _Ingestibilite As Boolean
    Private _Forcable As Boolean
    Private _Code_ingestibilite As Nullable(Of Integer)
    Private _IngestibiliteX As EntityRef(Of Ingestibilite)
    Private _Nb_decimales As Integer
    Private _Statut As Nullable(Of Byte)

    <Column(Storage:="_Code_categorie", IsPrimaryKey:=True)> Public Property Code_categorie() As Integer
        Get
            Return Me._Code_categorie
        End Get

        Set(ByVal value As Integer)
            ' IsEquals guards the assignment, so setting the value it already holds raises no
            ' PropertyChanged notification; the other guarded setters follow the same pattern.
            If Not IsEquals(Me._Code_categorie, value) Then
                Me._Code_categorie = value
                Me.OnPropertyChanged("Code_categorie")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The mapping declares the column non-null while the property type still accepts Nothing;
    ''' Valider refuses Nothing here before accepting the entity.
    ''' </summary>
    <Column(Storage:="_Code_type_categorie", CanBeNull:=False)> Public Property Code_type_categorie() As Nullable(Of Integer)
        Get
            Return Me._Code_type_categorie
        End Get

        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(Me._Code_type_categorie, value) Then
                Me._Code_type_categorie = value
                Me.OnPropertyChanged("Code_type_categorie")
            End If
        End Set
    End Property

    <Column(Storage:="_Nom", CanBeNull:=False)> Public Property Nom() As String
        Get
            Return Me._Nom
        End Get

        Set(ByVal value As String)
            If Not IsEquals(Me._Nom, value) Then
                Me._Nom = value
                Me.OnPropertyChanged("Nom")
            End If
        End Set
    End Property

    Public ReadOnly Property NomTraduction() As String
        Get
            ' The empty string marks "not yet looked up", so the lookup repeats on every read for
            ' as long as RenvoieNom returns an empty name. The cache is not cleared when
            ' Code_categorie or Nom changes later.
            If Me._NomTraduction = "" Then
                ' The upper-cased runtime type name is passed as the table name, so for this class
                ' it is "CATEGORIE".
                _NomTraduction = RenvoieNom(Me.Code_categorie, UCase(Me.GetType.Name), "", "", "", False, True, False, "")
            End If
            Return _NomTraduction
        End Get
    End Property

    <Column(Storage:="_Ordre_affichage", CanBeNull:=True)> Public Property Ordre_affichage() As Nullable(Of Integer)
        Get
            Return Me._Ordre_affichage
        End Get

        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(Me._Ordre_affichage, value) Then
                Me._Ordre_affichage = value
                Me.OnPropertyChanged("Ordre_affichage")
            End If
        End Set
    End Property

    <Column(Storage:="_MS")> Public Property MS() As Boolean
        Get
            Return Me._MS
        End Get

        Set(ByVal value As Boolean)
            If Not IsEquals(Me._MS, value) Then
                Me._MS = value
                Me.OnPropertyChanged("MS")
            End If
        End Set
    End Property
    <Column(Storage:="_Ingestibilite")> Public Property Ingestibilite() As Boolean
        Get
            Return Me._Ingestibilite
        End Get

        Set(ByVal value As Boolean)
            If Not IsEquals(Me._Ingestibilite, value) Then
                Me._Ingestibilite = value
                Me.OnPropertyChanged("Ingestibilite")
            End If
        End Set
    End Property

    <Column(Storage:="_Forcable")> Public Property Forcable() As Boolean
        Get
            Return Me._Forcable
        End Get

        Set(ByVal value As Boolean)
            If Not IsEquals(Me._Forcable, value) Then
                Me._Forcable = value
                Me.OnPropertyChanged("Forcable")
            End If
        End Set
    End Property

    <Column(Storage:="_Code_ingestibilite", CanBeNull:=True)> Public Property Code_ingestibilite() As Nullable(Of Integer)
        Get
            Return Me._Code_ingestibilite
        End Get

        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(Me._Code_ingestibilite, value) Then
                Me._Code_ingestibilite = value
                Me.OnPropertyChanged("Code_ingestibilite")
            End If
        End Set
    End Property

    <Association(Storage:="_IngestibiliteX", ThisKey:="Code_ingestibilite")> Public Property IngestibiliteX() As Ingestibilite
        Get
            Return Me._IngestibiliteX.Entity
        End Get

        Set(ByVal value As Ingestibilite)
            ' Setting Nothing clears the related entity but leaves Code_ingestibilite unchanged. A
            ' non-null value also copies its key through the property setter, which raises a
            ' notification.
            Me._IngestibiliteX.Entity = value
            If Not IsNothing(value) Then Me.Code_ingestibilite = value.Code_ingestibilite
        End Set
    End Property

    <Column(Storage:="_Nb_decimales")> Public Property Nb_decimales() As Integer
        Get
            Return Me._Nb_decimales
        End Get

        Set(ByVal value As Integer)
            If Not IsEquals(Me._Nb_decimales, value) Then
                Me._Nb_decimales = value
                Me.OnPropertyChanged("Nb_decimales")
            End If
        End Set
    End Property

    <Column(Storage:="_Statut")> Public Property Statut() As Nullable(Of Byte)
        Get
            Return Me._Statut
        End Get

        Set(ByVal value As Nullable(Of Byte))
            ' Unlike the other column setters, Statut is written without an IsEquals check and
            ' without a change notification.
            Me._Statut = value
        End Set
    End Property

#End Region

#Region "Tables liées"


    Private _Produits As EntitySet(Of Produit)
    <Association(Storage:="_Produits", OtherKey:="Code_categorie")> Public Property Produits() As EntitySet(Of Produit)
        Get
            Return Me._Produits
        End Get
        Set(ByVal value As EntitySet(Of Produit))
            ' Assign replaces the contents of the existing set instead of swapping the instance,
            ' so the EntitySet built in New stays the storage that LINQ to SQL tracks.
            Me._Produits.Assign(value)
        End Set
    End Property
    Private _ProdRegionaux As EntitySet(Of ProduitRegional)
    <Association(Storage:="_ProdRegionaux", OtherKey:="Code_categorie")> Public Property ProdRegionaux() As EntitySet(Of ProduitRegional)
        Get
            Return Me._ProdRegionaux
        End Get
        Set(ByVal value As EntitySet(Of ProduitRegional))
            Me._ProdRegionaux.Assign(value)
        End Set
    End Property
    ''' <summary>
    ''' Both EntitySet fields must exist before any setter calls Assign on them. The EntityRef
    ''' fields are structures and need no construction.
    ''' </summary>
    Public Sub New()
        Me._Produits = New EntitySet(Of Produit)
        Me._ProdRegionaux = New EntitySet(Of ProduitRegional)
    End Sub
    Private _Type_categorieX As EntityRef(Of TypeCategorie)
    <Association(Storage:="_Type_categorieX", ThisKey:="Code_type_categorie")> Public Property Type_categorieX() As TypeCategorie
        Get
            Return Me._Type_categorieX.Entity
        End Get

        Set(ByVal value As TypeCategorie)
            Me._Type_categorieX.Entity = value
            If Not IsNothing(value) Then
                ' The key goes into the backing field directly, so no notification is raised for
                ' Code_type_categorie. IngestibiliteX instead goes through the property, which
                ' does notify.
                Me._Code_type_categorie = Me._Type_categorieX.Entity.Code_type_categorie
            End If
        End Set
    End Property


#End Region

#End Region


    ''' <summary>
    ''' Walks the public properties of origin's runtime type and copies each writable one, so
    ''' read-only members such as NomTraduction and Code are skipped. A property that throws on get
    ''' or set is silently left as it was. Copying Produits or ProdRegionaux goes through Assign,
    ''' and copying IngestibiliteX also resets Code_ingestibilite. Nothing happens when origin is
    ''' Nothing.
    ''' </summary>
    Public Sub CopyFrom(ByRef origin As Categorie)
        If Not IsNothing(origin) Then
            Dim lst As PropertyInfo() = origin.GetType.GetProperties
            For Each info In lst
                Try
                    If info.CanWrite Then info.SetValue(Me, info.GetValue(origin, Nothing), Nothing)
                Catch
                    'Propriété non accessible ou copiable, on ne fait rien
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Renvoie True si 2 objets sont identiques.
    ''' </summary>
    ''' <param name="obj">Objet à comparer à l'objet courant</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EstEgal(ByRef obj As Categorie)
        ' obj must not be Nothing, since its members are read straight away. Only mapped columns
        ' and the two related entities are compared; the product sets, nbMax, the nutrient list
        ' and NomTraduction play no part. For example, two categories that differ only by Statut 1
        ' versus Nothing fail the Nullable.Equals test below and return False.
        If Not obj.Code_categorie = Me.Code_categorie Then : Return False
        ElseIf Not obj.Nom = Me.Nom Then : Return False
        End If
        ' Related entities are compared through their own Equals when obj has one. When obj has
        ' none, the current object must have none either.
        If Not IsNothing(obj.Type_categorieX) Then
            If Not obj.Type_categorieX.Equals(Me.Type_categorieX) Then : Return False
            End If
        Else
            If Not IsNothing(Me.Type_categorieX) Then : Return False
            End If
        End If
        If Not Nullable.Equals(obj.Code_type_categorie, Me.Code_type_categorie) Then : Return False
        ElseIf Not obj.MS = Me.MS Then : Return False
        ElseIf Not obj.Ingestibilite = Me.Ingestibilite Then : Return False
        ElseIf Not Nullable.Equals(obj.Code_ingestibilite, Me.Code_ingestibilite) Then : Return False
        ElseIf Not obj.Forcable = Me.Forcable Then : Return False
        End If
        If Not IsNothing(obj.IngestibiliteX) Then
            If Not obj.IngestibiliteX.Equals(Me.IngestibiliteX) Then : Return False
            End If
        Else
            If Not IsNothing(Me.IngestibiliteX) Then : Return False
            End If
        End If
        If Not Nullable.Equals(obj.Ordre_affichage, Me.Ordre_affichage) Then : Return False
        ElseIf Not obj.Nb_decimales = Me.Nb_decimales Then : Return False
        ElseIf Not Nullable.Equals(obj.Statut, Me.Statut) Then : Return False
        End If
        Return True
    End Function

    Public Sub SetCodeCategorie()
        ' The new key comes from GestionDonnees for the CATEGORIE table and replaces any existing
        ' key, raising a change notification.
        Me.Code_categorie = GestionDonnees.NewCode("CATEGORIE")
    End Sub

    Public Function Valider(Optional modification As Boolean = False) As Boolean
        ' Nom is rewritten in place through SansAccents, UCase and Trim before any check, so it
        ' stays normalised even when validation then fails. For example, " fruits " is stored as
        ' "FRUITS" before the duplicate lookup.
        Me.Nom = Trim(UCase(SansAccents(Me.Nom)))
        If Len(Me.Nom) = 0 Then
            AfficherMessageErreur(TypeMessage.ERREUR_CHAMP_VIDE, "de categorie correct")
            Return False
        Else
            'Vérifie que le nom saisi n'existe pas déjà pour la table correspondante et pour une autre entrée 
            'que l'enregistrement en cours de modification
            If modification Then
                ' When editing, the name may already exist under this record's own code, so the
                ' codes are compared as strings. Editing category 12 is accepted if the lookup
                ' returns "12" or "", and rejected as a duplicate if it returns "7".
                Dim codeExistant As String = GestionDonnees.RenvoieCode(Me.Nom, "CATEGORIE", "", "", False, True)
                If Not codeExistant = "" And Not codeExistant = Me.Code_categorie.ToString Then
                    AfficherMessageErreur(TypeMessage.ERREUR_DOUBLON, "")
                    Return False
                End If
            Else
                ' When creating, any code found for the name counts as a duplicate.
                If Not GestionDonnees.RenvoieCode(Me.Nom, "CATEGORIE", "", "", False, True) = "" Then
                    AfficherMessageErreur(TypeMessage.ERREUR_DOUBLON, "")
                    Return False
                End If
            End If
            ' The checks run in a fixed order and stop at the first failure, so the user sees one
            ' message at a time: type first, then ingestibility.
            If IsNothing(Me.Code_type_categorie) Then
                FunctionsApplication.MsgBox(Traduire("Vous devez sélectionner le type de la categorie !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                Return False
            ElseIf IsNothing(Me.Code_ingestibilite) Then
                FunctionsApplication.MsgBox(Traduire("Vous devez sélectionner l'ingestibilité !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                Return False
            End If
            Return True
        End If
    End Function

    'Propriétés spécifiques
    Private _nbMax As Nullable(Of Integer)
    ''' <summary>
    ''' Having no Column attribute, nbMax is not mapped to the table and is neither loaded nor saved
    ''' by LINQ to SQL.
    ''' </summary>
    Public Property nbMax As Nullable(Of Integer)
        Get
            Return _nbMax
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(Me._nbMax, value) Then
                Me._nbMax = value
                Me.OnPropertyChanged("nbMax")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The list is handed out and replaced by reference, so callers that modify the returned list
    ''' change this object's list directly.
    ''' </summary>
    Private _listeNutriementsCategorie As New List(Of Integer)
    Public Property ListeNutriementsCategorie As List(Of Integer)
        Get
            Return Me._listeNutriementsCategorie
        End Get
        Set(ByVal value As List(Of Integer))
            Me._listeNutriementsCategorie = value
        End Set
    End Property

    ''' <summary>
    ''' Exposes the primary key as the generic code that SelectableItem consumers read.
    ''' </summary>
    Public Overrides ReadOnly Property Code As Integer
        Get
            Return Me.Code_categorie
        End Get
    End Property

    Public Overrides Function Clone() As Object
        ' MemberwiseClone is shallow: the copy shares the nutrient list, the EntitySets and the
        ' related entities with the original. Etat is the only member replaced, with the result of
        ' its own Clone.
        Dim cat As Categorie = MemberwiseClone()
        cat.Etat = Me.Etat.Clone
        Return cat
    End Function

End Class
