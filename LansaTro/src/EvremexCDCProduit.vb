' Maps one row of the EVREMEX_CDC_PRODUIT table to a selectable object for LINQ to SQL. Each
' mapped column is backed by a private field that the mapper fills through its Storage name. Most
' setters first compare old and new values with FunctionsApplication.IsEquals and call
' OnPropertyChanged only on a real change, so bound views are not refreshed for nothing. A product
' association, an editable-quantity flag and a nutrient list sit beside the columns, and the last
' two are not mapped to the table. Setting a non-zero quantity also marks the item as selected
' through Etat, and Clone keeps that selection state separate for each copy.
Imports System.Data.SqlClient
Imports System
Imports System.ComponentModel
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.Linq.Expressions

<Table(Name:="EVREMEX_CDC_PRODUIT")>  _
Partial Public Class EvremexCDCProduit
	Inherits SelectableItem
	
	Private _Code_evremex_CDC As Integer
	
	Private _Code_user As Integer
	
	Private _Code_region_user As Integer
	
	Private _Code_produit As Integer
	
	''' <summary>
	''' Holds the Produit row reached through the ProduitX association, which joins on the product,
	''' user and region codes. All three key fields must match a Produit row for the entity to load.
	''' </summary>
	Private _ProduitX As EntityRef(Of Produit)
	
	''' <summary>
	''' Has no Column attribute, so LINQ to SQL neither loads nor saves it; it is read and written
	''' only through ListeNutriments.
	''' </summary>
	Private _ListeNutriments As List(Of NutrimentProduit)
	
	Private _No_ligne As Integer
	
	Private _produit_cdc As Boolean
	
	Private _libelle As String
	
	Private _commentaire As String
	
	Private _QuantiteModifiable As Boolean = False
	
	Private _quantite As Nullable(Of Single)
	
	Private _mini As Nullable(Of Single)
	
	Private _maxi As Nullable(Of Single)
	
	Private _Statut As Nullable(Of Byte)

#Region "Gestionnaire"
#End Region

#Region "Colonnes"
	
	''' <summary>
	''' The primary key spans six columns: Code_evremex_CDC, Code_user, Code_region_user,
	''' Code_produit, No_ligne and Produit_CDC.
	''' </summary>
	<Column(Storage:="_Code_evremex_CDC", IsPrimaryKey:= true, Name:="Code_evremex_CDC")>  _
	Public Property Code_evremex_CDC() As Integer
        Get
            Return Me._Code_evremex_CDC
        End Get
        Set(ByVal value As Integer)
            If (Not FunctionsApplication.IsEquals(Me._Code_evremex_CDC, value)) Then
                Me._Code_evremex_CDC = value
                OnPropertyChanged("Code_evremex_CDC")
            End If
        End Set
    End Property
	
	<Column(Storage:="_Code_user", IsPrimaryKey:= true)>  _
	Public Property Code_user() As Integer
        Get
            Return Me._Code_user
        End Get
        Set(ByVal value As Integer)
            If (Not FunctionsApplication.IsEquals(Me._Code_user, value)) Then
                Me._Code_user = value
                OnPropertyChanged("Code_user")
            End If
        End Set
    End Property
	
	<Column(Storage:="_Code_region_user", IsPrimaryKey:= true)>  _
	Public Property Code_region_user() As Integer
        Get
            Return Me._Code_region_user
        End Get
        Set(ByVal value As Integer)
            If (Not FunctionsApplication.IsEquals(Me._Code_region_user, value)) Then
                Me._Code_region_user = value
                OnPropertyChanged("Code_region_user")
            End If
        End Set
    End Property
	
	<Column(Storage:="_Code_produit", IsPrimaryKey:= true)>  _
	Public Property Code_produit() As Integer
        Get
            Return Me._Code_produit
        End Get
        Set(ByVal value As Integer)
            If (Not FunctionsApplication.IsEquals(Me._Code_produit, value)) Then
                Me._Code_produit = value
                OnPropertyChanged("Code_produit")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Setting a Produit copies its CodeProduit straight into the backing field and skips the
    ''' Code_produit setter, so no Code_produit notification is raised. Assigning Nothing clears the
    ''' entity but keeps the previous product code.
    ''' </summary>
    <Association(Storage:="_ProduitX", ThisKey:="Code_produit, Code_user, Code_region_user", OtherKey:="Code_produit,Code_user, Code_region_user")> _
     Public Property ProduitX() As Produit
        Get
            Return Me._ProduitX.Entity
        End Get
        Set(ByVal value As Produit)
            Me._ProduitX.Entity = value
            If Not IsNothing(value) Then
                Me._Code_produit = Me._ProduitX.Entity.CodeProduit
            End If
        End Set
    End Property
	
	<Column(Storage:="_No_ligne", IsPrimaryKey:= true)>  _
	Public Property No_ligne() As Integer
        Get
            Return Me._No_ligne
        End Get
        Set(ByVal value As Integer)
            If (Not FunctionsApplication.IsEquals(Me._No_ligne, value)) Then
                Me._No_ligne = value
                OnPropertyChanged("No_ligne")
            End If
        End Set
    End Property
	
	''' <summary>
	''' Unlike the other key setters, this one has no equality check, so setting True twice raises
	''' Produit_CDC twice.
	''' </summary>
	<Column(Storage:="_produit_cdc", IsPrimaryKey:= true, CanBeNull:= false)>  _
    Public Property Produit_CDC() As Boolean
        Get
            Return Me._produit_cdc
        End Get
        Set(ByVal value As Boolean)
            Me._produit_cdc = value
            OnPropertyChanged("Produit_CDC")
        End Set
    End Property
	
	''' <summary>
	''' UpdateCheck.Never leaves the label out of LINQ to SQL's optimistic concurrency comparison on
	''' update, as for the other non-key columns below. CanBeNull false marks the column as not
	''' accepting Nothing.
	''' </summary>
	<Column(Storage:="_libelle", CanBeNull:= false, UpdateCheck:= UpdateCheck.Never)>  _
	Public Property Libelle() As String
        Get
            Return Me._libelle
        End Get
        Set(ByVal value As String)
            If (Not FunctionsApplication.IsEquals(Me._libelle, value)) Then
                Me._libelle = value
                OnPropertyChanged("Libelle")
            End If
        End Set
    End Property
	
	<Column(Storage:="_commentaire", CanBeNull:= false, UpdateCheck:= UpdateCheck.Never)>  _
	Public Property Commentaire() As String
        Get
            Return Me._commentaire
        End Get
        Set(ByVal value As String)
            If (Not FunctionsApplication.IsEquals(Me._commentaire, value)) Then
                Me._commentaire = value
                OnPropertyChanged("Commentaire")
            End If
        End Set
    End Property
	
    ''' <summary>
    ''' Has no Column attribute, so the flag lives only in memory; it raises its notification on
    ''' every assignment, with no equality check.
    ''' </summary>
    Public Property QuantiteModifiable() As Boolean
        Get
            Return Me._QuantiteModifiable
        End Get
        Set(ByVal value As Boolean)
            Me._QuantiteModifiable = value
            OnPropertyChanged("QuantiteModifiable")
        End Set
    End Property

	
	<Column(Storage:="_quantite", CanBeNull:= true, UpdateCheck:= UpdateCheck.Never)>  _
	Public Property Quantite() As Nullable(Of Single)
        Get
            Return Me._quantite
        End Get
        Set(ByVal value As Nullable(Of Single))
            If (Not FunctionsApplication.IsEquals(Me._quantite, value)) Then
                Me._quantite = value
                OnPropertyChanged("Quantite")

                ' The nullable Single is converted to Boolean here. A non-zero value such as 2.5
                ' selects the item, while 0 or Nothing leaves Etat.EstSelectionne as it was, so
                ' clearing a quantity never deselects.
                If _quantite Then
                    Etat.EstSelectionne = True ' une modif de quantité sélectionne l'élément
                End If
            End If
        End Set
    End Property
	
	<Column(Storage:="_mini", CanBeNull:= true, UpdateCheck:= UpdateCheck.Never)>  _
	Public Property Mini() As Nullable(Of Single)
        Get
            Return Me._mini
        End Get
        Set(ByVal value As Nullable(Of Single))
            If (Not FunctionsApplication.IsEquals(Me._mini, value)) Then
                Me._mini = value
                OnPropertyChanged("Mini")
            End If
        End Set
    End Property
	
	<Column(Storage:="_maxi", CanBeNull:= true, UpdateCheck:= UpdateCheck.Never)>  _
	Public Property Maxi() As Nullable(Of Single)
        Get
            Return Me._maxi
        End Get
        Set(ByVal value As Nullable(Of Single))
            If (Not FunctionsApplication.IsEquals(Me._maxi, value)) Then
                Me._maxi = value
                OnPropertyChanged("Maxi")
            End If
        End Set
    End Property

	''' <summary>
	''' Assignments raise no notification, so views bound to Statut are not told when code changes
	''' it.
	''' </summary>
	<Column(Storage:="_Statut", UpdateCheck:= UpdateCheck.Never)>  _
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return Me._Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            Me._Statut = value
        End Set
    End Property
#End Region

#Region "Association"

    ''' <summary>
    ''' Always returns the fixed unit "%", whatever the product.
    ''' </summary>
    Public ReadOnly Property NomUnite() As String
        
        Get
            Return "%"
        End Get
    End Property
#End Region

#Region "IItemSelectionnable"

    ''' <summary>
    ''' The selectable item's code is the product code, so two lines for the same product that
    ''' differ only in No_ligne or Produit_CDC report the same Code.
    ''' </summary>
    Public Overrides ReadOnly Property Code As Integer
        Get
            Return Code_produit
        End Get
    End Property

#End Region

#Region "ICloneable"

    ''' <summary>
    ''' MemberwiseClone copies fields shallowly, so the copy shares the ListeNutriments list and the
    ''' associated Produit with the original. Only Etat is cloned separately, so selecting the copy
    ''' does not select the original.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Dim retour As EvremexCDCProduit = MemberwiseClone()
        retour.Etat = CType(Me.Etat.Clone(), Etat)
        Return retour
    End Function

#End Region

#Region "Nutriments"

    Public Property ListeNutriments As List(Of NutrimentProduit)
        Get
            Return _ListeNutriments
        End Get
        Set(value As List(Of NutrimentProduit))
            If Not FunctionsApplication.IsEquals(_ListeNutriments, value) Then
                _ListeNutriments = value
                OnPropertyChanged("ListeNutriments")
            End If
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Re-raises the Quantite notification without changing the stored value or touching Etat, so
    ''' code in the same assembly can make bound views re-read the quantity.
    ''' </summary>
    Friend Sub MettreAJourQuantite()
        OnPropertyChanged("Quantite")
    End Sub

#Region "Gestion des événements"
#End Region

End Class
