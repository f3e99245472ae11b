''' <summary>
''' Maps the QUANTITE_PRODUIT_EPUISETTE table.
''' </summary>
<Table(Name:="QUANTITE_PRODUIT_EPUISETTE")>
Public Class QuantiteProduitEpuisette
    Inherits SelectableItem

    ''' <summary>
    ''' Nullable because the column allows NULL. Like most setters here, it raises PropertyChanged
    ''' only when IsEquals reports that the old and new values differ.
    ''' </summary>
    Private _Code_categorie As Nullable(Of Integer)

    <Column(Storage:="_Code_categorie", CanBeNull:=True)>
    Public Property Code_categorie() As Nullable(Of Integer)
        Get
            Return _Code_categorie
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Code_categorie, value) Then
                _Code_categorie = value
                OnPropertyChanged("Code_categorie")
            End If
        End Set
    End Property

    Private _Code_epuisette As Integer

    ''' <summary>
    ''' Code_epuisette, Code_produit, Code_region_user and Code_user each carry IsPrimaryKey, so the
    ''' four together form the composite key, and none of them identifies a row alone.
    ''' </summary>
    <Column(Storage:="_Code_epuisette", IsPrimaryKey:=True)>
    Public Property Code_epuisette() As Integer
        Get
            Return _Code_epuisette
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_epuisette, value) Then
                _Code_epuisette = value
                OnPropertyChanged("Code_epuisette")
            End If
        End Set
    End Property

    Private _Code_produit As Integer

    <Column(Storage:="_Code_produit", IsPrimaryKey:=True)>
    Public Property Code_produit() As Integer
        Get
            Return _Code_produit
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_produit, value) Then
                _Code_produit = value
                OnPropertyChanged("Code_produit")
            End If
        End Set
    End Property

    Private _Code_region_user As Integer

    <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)>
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

    Private _Code_user As Integer

    <Column(Storage:="_Code_user", IsPrimaryKey:=True)>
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

    ''' <summary>
    ''' Holds the linked Categorie row, joined through Code_categorie.
    ''' </summary>
    Private _CategorieX As EntityRef(Of Categorie)

    <Association(Storage:="_CategorieX", ThisKey:="Code_categorie")>
    Public Property CategorieX() As Categorie
        Get
            Return _CategorieX.Entity
        End Get
        Set(ByVal value As Categorie)
            ' The setter writes _Code_categorie directly, so Code_categorie changes without a
            ' PropertyChanged notice. Setting Nothing clears the link but leaves the previous code
            ' in the field.
            _CategorieX.Entity = value
            If Not IsNothing(value) Then _Code_categorie = value.Code_categorie
        End Set
    End Property

    Private _Nom_produit As String

    <Column(Storage:="_Nom_produit")>
    Public Property Nom_produit() As String
        Get
            Return _Nom_produit
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Nom_produit, value) Then
                _Nom_produit = value
                OnPropertyChanged("Nom_produit")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Quantite_mb, Quantite_ms and Quantite_ci_mb are nullable Single columns, so Nothing means no
    ''' value is stored rather than zero.
    ''' </summary>
    Private _Quantite_mb As Nullable(Of Single)

    <Column(Storage:="_Quantite_mb", CanBeNull:=True)>
    Public Property Quantite_mb() As Nullable(Of Single)
        Get
            Return _Quantite_mb
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(_Quantite_mb, value) Then
                _Quantite_mb = value
                OnPropertyChanged("Quantite_mb")
            End If
        End Set
    End Property

    Private _Quantite_ms As Nullable(Of Single)

    <Column(Storage:="_Quantite_ms", CanBeNull:=True)>
    Public Property Quantite_ms() As Nullable(Of Single)
        Get
            Return _Quantite_ms
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(_Quantite_ms, value) Then
                _Quantite_ms = value
                OnPropertyChanged("Quantite_ms")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other columns, Statut's setter assigns with no comparison and raises no
    ''' PropertyChanged, so bound controls are not told when it changes.
    ''' </summary>
    Private _Statut As Nullable(Of Byte)

    <Column(Storage:="_Statut", CanBeNull:=True)>
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            _Statut = value
        End Set
    End Property

    Private _EpuisetteX As EntityRef(Of Epuisette)

    ''' <summary>
    ''' The association matches three of the four key columns (Code_epuisette, Code_user,
    ''' Code_region_user); Code_produit is not part of it, so one Epuisette can be linked from many
    ''' product rows.
    ''' </summary>
    <Association(Storage:="_EpuisetteX", ThisKey:="Code_epuisette, Code_user, Code_region_user")>
    Public Property EpuisetteX() As Epuisette
        Get
            Return _EpuisetteX.Entity
        End Get
        Set(ByVal value As Epuisette)
            ' Copies the three key parts from the Epuisette straight into the backing fields, so
            ' no PropertyChanged is raised for them. Nothing leaves all three unchanged.
            _EpuisetteX.Entity = value
            If Not IsNothing(value) Then
                _Code_epuisette = value.Code_epuisette
                _Code_user = value.Code_user
                _Code_region_user = value.Code_region_user
            End If
        End Set
    End Property

    Private _Quantite_ci_mb As Nullable(Of Single)

    <Column(Storage:="_Quantite_ci_mb", CanBeNull:=True)>
    Public Property Quantite_ci_mb() As Nullable(Of Single)
        Get
            Return _Quantite_ci_mb
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(_Quantite_ci_mb, value) Then
                _Quantite_ci_mb = value
                OnPropertyChanged("Quantite_ci_mb")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Code overrides SelectableItem's and returns only Code_produit. For example, two rows for
    ''' product 7 that differ in Code_epuisette or Code_user both report Code 7.
    ''' </summary>
    Public Overrides ReadOnly Property Code As Integer
        Get
            Return Code_produit
        End Get
    End Property

End Class
