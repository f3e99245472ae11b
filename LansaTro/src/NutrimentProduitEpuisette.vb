''' <summary>
''' Maps the NUTRIMENT_PRODUIT_EPUISETTE table.
''' </summary>
<Table(Name:="NUTRIMENT_PRODUIT_EPUISETTE")>
Public Class NutrimentProduitEpuisette
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Each setter raises this only after IsEquals reports a change, passing the property name as a
    ''' literal that has to follow any rename.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_epuisette As Integer

    ''' <summary>
    ''' One of five primary key columns: epuisette, nutrient, region, user and product name together
    ''' identify a row.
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

    Private _Code_nutriment As Integer

    <Column(Storage:="_Code_nutriment", IsPrimaryKey:=True)>
    Public Property Code_nutriment() As Integer
        Get
            Return _Code_nutriment
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_nutriment, value) Then
                _Code_nutriment = value
                OnPropertyChanged("Code_nutriment")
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

    Private _Nom_produit As String

    ''' <summary>
    ''' The product is keyed by its name, a String, rather than by a product code as in
    ''' NutrimentProduit, so changing the name on a stored row changes its key, and another spelling
    ''' of the same name is a different row.
    ''' </summary>
    <Column(Storage:="_Nom_produit", IsPrimaryKey:=True)>
    Public Property Nom_produit() As String
        Get
            Return _Nom_produit
        End Get
        Set(ByVal value As String)
            ' The String key goes through the same IsEquals guard as the Integer keys, so
            ' PropertyChanged fires only when the name actually differs.
            If Not IsEquals(_Nom_produit, value) Then
                _Nom_produit = value
                OnPropertyChanged("Nom_produit")
            End If
        End Set
    End Property

    Private _Valeur As Nullable(Of Single)

    ''' <summary>
    ''' The only nullable column of the class; the four Integer key columns hold 0 on a new entity
    ''' until they are set.
    ''' </summary>
    <Column(Storage:="_Valeur", CanBeNull:=True)>
    Public Property Valeur() As Nullable(Of Single)
        Get
            Return _Valeur
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(_Valeur, value) Then
                _Valeur = value
                OnPropertyChanged("Valeur")
            End If
        End Set
    End Property

End Class
