' Maps one row of NUTRIMENT_PRODUIT_REGIONAL for LINQ to SQL. The key has three parts: nutrient
' code, regional product code and region code, and the region code is linked to a Region through
' an association. Mapped setters write the backing field and raise OnPropertyChanged only when
' IsEquals reports a change. SetCodeProduit and SetCodeEntite fill in the product and region parts
' of the key for callers working through NutrimentProduitCommun. CopyFrom clones another instance
' by reflection, EstEgal compares keys, links and values, and Etat determines EstReadOnly.
Imports System.Data.Linq
Imports System.Data.Linq.Mapping

<Table(Name:="NUTRIMENT_PRODUIT_REGIONAL")> _
Public Class NutrimentProduitRegional
    Inherits NutrimentProduitCommun
    ''' <summary>
    ''' Backing field used as Storage by the Column attribute. LINQ to SQL sets it directly when
    ''' materializing a row, without the setter's notification.
    ''' </summary>
    Private _Code_nutriment As Integer

    Public Overrides Sub SetCodeProduit(codeProduit As Integer)
        ' Assigning through the property, not the field, means a changed code raises
        ' OnPropertyChanged("Code_produit_regional").
        Code_produit_regional = codeProduit
    End Sub

    Public Overrides Sub SetCodeEntite()
        ' Sets the region part of the key to the fixed CODE_REGION_BASE, overwriting any earlier
        ' value. A notification fires only if the value changes.
        Code_region = CODE_REGION_BASE
    End Sub

    <Column(Storage:="_Code_nutriment", IsPrimaryKey:=True)> _
    Public Overrides Property Code_nutriment() As Integer
        Get
            Return Me._Code_nutriment
        End Get
        Set(value As Integer)
            ' For example, assigning 4 when the field holds 4 is a no-op, while assigning 6 stores
            ' 6 and raises one notification.
            If IsEquals(Me._Code_nutriment, value) = False Then
                Me._Code_nutriment = value
                Me.OnPropertyChanged("Code_nutriment")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Resolves the linked Nutriment by Code_nutriment. Accessing Entity may load it lazily from an
    ''' attached DataContext.
    ''' </summary>
    Private _NutrimentX As EntityRef(Of Nutriment)
    <Association(Storage:="_NutrimentX", ThisKey:="Code_nutriment")> _
    Public Property NutrimentX() As Nutriment
        Get
            Return Me._NutrimentX.Entity
        End Get
        Set(value As Nutriment)
            Me._NutrimentX.Entity = value
        End Set
    End Property


    Private _Code_produit_regional As Integer
    <Column(Storage:="_Code_produit_regional", IsPrimaryKey:=True)> _
    Public Property Code_produit_regional() As Integer
        Get
            Return Me._Code_produit_regional
        End Get
        Set(value As Integer)
            If IsEquals(Me._Code_produit_regional, value) = False Then
                Me._Code_produit_regional = value
                Me.OnPropertyChanged("Code_produit_regional")
            End If
        End Set
    End Property


    Private _Code_region As Integer
   
    ''' <summary>
    ''' Third part of the composite key. With Code_nutriment and Code_produit_regional it identifies
    ''' a row, so a nutrient and product pair can occur once per region.
    ''' </summary>
    <Column(Storage:="_Code_region", IsPrimaryKey:=True)> _
    Public Property Code_region() As Integer
        Get
            Return Me._Code_region
        End Get
        Set(value As Integer)
            If IsEquals(Me._Code_region, value) = False Then
                Me._Code_region = value
                Me.OnPropertyChanged("Code_region")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The association follows Code_region. Reading RegionX may fetch the region on demand.
    ''' </summary>
    Private _RegionX As EntityRef(Of Region)
    <Association(Storage:="_RegionX", ThisKey:="Code_region")> _
    Public Property RegionX() As Region
        Get
            Return Me._RegionX.Entity
        End Get
        Set(value As Region)
            Me._RegionX.Entity = value
        End Set
    End Property


    Private _Valeur As Nullable(Of Single)
    ''' <summary>
    ''' The property is Nullable in memory, though the column mapping declares it not null.
    ''' </summary>
    <Column(Storage:="_Valeur", CanBeNull:=False)> _
    Public Overrides Property Valeur() As Nullable(Of Single)
        Get
            Return Me._Valeur
        End Get
        Set(value As Nullable(Of Single))
            If IsEquals(Me._Valeur, value) = False Then
                Me._Valeur = value
                Me.OnPropertyChanged("Valeur")
            End If
        End Set
    End Property

    Private _Valeur_precedente As Nullable(Of Single)
    <Column(Storage:="_Valeur_precedente")> _
    Public Overrides Property Valeur_precedente() As Nullable(Of Single)
        Get
            Return Me._Valeur_precedente
        End Get
        Set(value As Nullable(Of Single))
            If IsEquals(Me._Valeur_precedente, value) = False Then
                Me._Valeur_precedente = value
                Me.OnPropertyChanged("Valeur_precedente")
            End If
        End Set
    End Property

    Private _Ms As Boolean
    ''' <summary>
    ''' This column mapping sets no CanBeNull, unlike the mapped Ms in the other two product levels.
    ''' </summary>
    <Column(Storage:="_Ms")> _
    Public Property Ms() As Boolean
        Get
            Return Me._Ms
        End Get
        Set(value As Boolean)
            If IsEquals(Me._Ms, value) = False Then
                Me._Ms = value
                Me.OnPropertyChanged("Ms")
            End If
        End Set
    End Property

    Private _Gere_par As String
    ''' <summary>
    ''' Mapped as a nullable column, with the same change-only notification as the other mapped
    ''' setters.
    ''' </summary>
    <Column(Storage:="_Gere_par", CanBeNull:=True)> _
    Public Overrides Property Gere_par() As String
        Get
            Return Me._Gere_par
        End Get
        Set(value As String)
            If IsEquals(Me._Gere_par, value) = False Then
                Me._Gere_par = value
                Me.OnPropertyChanged("Gere_par")
            End If
        End Set
    End Property

    Private _Statut As Nullable(Of Byte)
    <Column(Storage:="_Statut")>
    Public Overrides Property Statut() As Nullable(Of Byte)
        Get
            Return Me._Statut
        End Get
        Set(value As Nullable(Of Byte))
            ' The value is assigned directly, with no IsEquals check and no change notification.
            Me._Statut = value
        End Set
    End Property

    Sub CopyFrom(ByVal origin As NutrimentProduitRegional)

        If Not IsNothing(origin) Then
            ' Reads the properties of origin's runtime type and copies each writable one,
            ' including keys, RegionX, NutrimentX and Etat. When origin is Nothing, nothing is
            ' copied.
            Dim listeProperties = origin.GetType().GetProperties()
            For Each p In listeProperties
                ' The per-property Try swallows any failure, so one property that cannot be copied
                ' does not stop the others.
                Try
                    If p.CanWrite Then
                        p.SetValue(Me, p.GetValue(origin, Nothing), Nothing)
                    End If
                Catch ex As Exception

                End Try
            Next
        End If

    End Sub

    Function EstEgal(ByRef obj As NutrimentProduitRegional)

        ' obj must not be Nothing, since its members are read unchecked. With no declared return
        ' type, the Boolean result is boxed.
        If obj.Code_nutriment <> Code_nutriment Then
            Return False
        End If

        If obj.Code_produit_regional <> Code_produit_regional Then
            Return False
        End If
        If obj.Code_region <> Code_region Then
            Return False
        End If

        ' If obj has a linked region, its Equals decides the result. Otherwise this instance must
        ' also have none. So a loaded Region against Nothing yields False.
        If Not IsNothing(obj.RegionX) Then
            If Not obj.RegionX.Equals(RegionX) Then
                Return False
            End If
        Else
            If Not IsNothing(RegionX) Then
                Return False
            End If
        End If

        If obj.Ms <> Ms Then
            Return False
        End If
        ' The linked nutrient is checked by the same rule as the region above.
        If Not IsNothing(obj.NutrimentX) Then
            If Not obj.NutrimentX.Equals(NutrimentX) Then
                Return False
            End If
        Else
            If Not IsNothing(NutrimentX) Then
                Return False
            End If
        End If

        ' Both values are compared through IsEquals, the same test the setters use. Gere_par,
        ' Statut and Etat are left out of the comparison.
        If Not IsEquals(obj.Valeur, Valeur) Then
            Return False
        End If

        If Not IsEquals(obj.Valeur_precedente, Valeur_precedente) Then
            Return False
        End If


        Return True

    End Function

    ''' <summary>
    ''' Every instance starts with its own Etat, so EstReadOnly can dereference it unless Etat is
    ''' later set to Nothing.
    ''' </summary>
    Private _etat As Etat = New Etat
    Property Etat() As Etat
        Get
            Return _etat
        End Get
        Set(value As Etat)
            _etat = value
        End Set
    End Property

    ReadOnly Property EstReadOnly() As Boolean
        Get
            ' Read-only exactly when EstActive is False.
            If _etat.EstActive = False Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property


End Class
