' Maps a LINQ to SQL entity onto the NUTRIMENT_PRODUIT table, holding one nutrient value for a
' product under a composite key of product, user and region codes. Most mapped setters compare the
' old and new values with FunctionsApplication.IsEquals and call OnPropertyChanged only on a real
' change. Display names are read lazily from the associated Nutriment and cached in fields.
' CalculerValeurNutrimentProduit fills the unmapped ration value from Valeur and a quantity.
' CopyFrom clones writable properties by reflection.
Imports LansaTro.Produits.Model
<System.Data.Linq.Mapping.Table(Name:="NUTRIMENT_PRODUIT")> _
Partial Public Class NutrimentProduit
    Inherits NutrimentProduitCommun
    Implements ICompatibiliteNutriment

    ''' <summary>
    ''' Goes through the Code_produit setter rather than the field, so a change still raises the
    ''' property notification.
    ''' </summary>
    Public Overrides Sub SetCodeProduit(codeProduit As Integer)
        Code_produit = codeProduit
    End Sub

    ''' <summary>
    ''' Reads the backing field directly, giving the same value as Code_produit without touching the
    ''' property.
    ''' </summary>
    Public Function GetCode() As Integer
        Return _Code_produit
    End Function
    ''' <summary>
    ''' Stamps the user and region key columns with the base constants from Declarations, which
    ''' replaces any earlier values.
    ''' </summary>
    Public Overrides Sub SetCodeEntite()
        Code_user = Declarations.CODE_TECHNICIEN_BASE
        Code_region_user = Declarations.CODE_REGION_BASE
    End Sub


#Region "Propriétés dynamiques"


    ''' <summary>
    ''' The same value serves both the base override and ICompatibiliteNutriment.CodeNutriment.
    ''' </summary>
    Public Overrides Property Code_nutriment() As Integer Implements ICompatibiliteNutriment.CodeNutriment
        Get
            Return _Code_nutriment
        End Get
        Set(ByVal value As Integer)
            ' Assigning the current value again changes nothing and raises no notification.
            If Not FunctionsApplication.IsEquals(_Code_nutriment, value) Then
                _Code_nutriment = value
                OnPropertyChanged("Code_nutriment")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The association uses Code_nutriment as its key; reading Entity lets LINQ to SQL resolve the
    ''' related Nutriment through the DataContext.
    ''' </summary>
    Private _NutrimentX As System.Data.Linq.EntityRef(Of Nutriment)
    <System.Data.Linq.Mapping.Association(Storage:="_NutrimentX", ThisKey:="Code_nutriment")>
    Public Overrides Property NutrimentX() As Nutriment
        Get
            Return _NutrimentX.Entity
        End Get
        Set(ByVal value As Nutriment)

            ' Only the reference is assigned here; Code_nutriment is not changed by this setter.
            _NutrimentX.Entity = value

        End Set
    End Property

    Private _Code_produit As Integer

    ''' <summary>
    ''' Code_produit, Code_user and Code_region_user are the three columns marked IsPrimaryKey in
    ''' this class, so together they identify a row.
    ''' </summary>
    <System.Data.Linq.Mapping.Column(Storage:="_Code_produit", IsPrimaryKey:=True)> _
    Public Property Code_produit() As Integer

        Get
            Return _Code_produit
        End Get
        Set(ByVal value As Integer)
            If Not FunctionsApplication.IsEquals(_Code_produit, value) Then

                _Code_produit = value
                OnPropertyChanged("Code_produit")
            End If
        End Set
    End Property

    Private _Code_user As Integer
    <System.Data.Linq.Mapping.Column(Storage:="_Code_user", IsPrimaryKey:=True)> _
    Public Property Code_user() As Integer

        Get
            Return _Code_user
        End Get
        Set(ByVal value As Integer)
            If Not FunctionsApplication.IsEquals(_Code_user, value) Then

                _Code_user = value
                OnPropertyChanged("Code_user")
            End If
        End Set
    End Property

    Private _Code_region_user As Integer

    <System.Data.Linq.Mapping.Column(Storage:="_Code_region_user", IsPrimaryKey:=True)> _
    Public Property Code_region_user() As Integer

        Get
            Return _Code_region_user
        End Get
        Set(ByVal value As Integer)
            If Not FunctionsApplication.IsEquals(_Code_region_user, value) Then

                _Code_region_user = value
                OnPropertyChanged("Code_region_user")
            End If
        End Set
    End Property

    Public Overrides Property Valeur() As System.Nullable(Of Single) Implements ICompatibiliteNutriment.Valeur
        Get
            Return _Valeur
        End Get
        Set(ByVal value As System.Nullable(Of Single))
            If Not FunctionsApplication.IsEquals(_Valeur, value) Then
                _Valeur = value
                OnPropertyChanged("Valeur")
            End If
        End Set
    End Property

    Private _Valeur_precedente As System.Nullable(Of Single)

    <System.Data.Linq.Mapping.Column(Storage:="_Valeur_precedente")> _
    Public Overrides Property Valeur_precedente() As System.Nullable(Of Single)
        Get
            Return _Valeur_precedente
        End Get
        Set(ByVal value As System.Nullable(Of Single))
            If Not FunctionsApplication.IsEquals(_Valeur_precedente, value) Then

                _Valeur_precedente = value
                OnPropertyChanged("Valeur_precedente")
            End If
        End Set
    End Property

    Private _Ms As Boolean
    <System.Data.Linq.Mapping.Column(Storage:="_Ms", CanBeNull:=False)> _
    Public Overrides Property Ms() As Boolean
        Get
            Return _Ms
        End Get
        Set(ByVal value As Boolean)
            If Not FunctionsApplication.IsEquals(_Ms, value) Then
                _Ms = value
                OnPropertyChanged("Ms")
            End If
        End Set
    End Property


    Private _Gere_par As String
    <System.Data.Linq.Mapping.Column(Storage:="_Gere_par", CanBeNull:=True)> _
    Public Overrides Property Gere_par() As String
        Get
            Return _Gere_par
        End Get
        Set(ByVal value As String)
            If Not FunctionsApplication.IsEquals(_Gere_par, value) Then
                _Gere_par = value
                OnPropertyChanged("Gere_par")
            End If
        End Set
    End Property

    Private _Statut As System.Nullable(Of Byte)
    <System.Data.Linq.Mapping.Column(Storage:="_Statut")> _
    Public Overrides Property Statut() As System.Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(value As System.Nullable(Of Byte))
            ' Unlike the other mapped setters, this one neither compares the values nor raises a
            ' notification.
            _Statut = value
        End Set

    End Property

    ''' <summary>
    ''' Not mapped to a column; it holds the result of CalculerValeurNutrimentProduit.
    ''' </summary>
    Private _ValeurNutrimentProduitRation As Single
    Public Property ValeurNutrimentProduitRation() As Single
        Get
            Return _ValeurNutrimentProduitRation
        End Get
        Set(ByVal value As Single)

            _ValeurNutrimentProduitRation = value
        End Set
    End Property


    Private _ValeurTotale As Single
    Public Property ValeurTotale() As Single
        Get
            Return _ValeurTotale
        End Get
        Set(ByVal value As Single)

            _ValeurTotale = value
        End Set
    End Property

    ''' <summary>
    ''' Created with each instance so that EstReadOnly has a state to read unless Etat is later set
    ''' to Nothing.
    ''' </summary>
    Private _etat As New Etat
    Public Property Etat() As Etat
        Get
            Return _etat
        End Get
        Set(ByVal value As Etat)
            _etat = value
        End Set
    End Property

    Private _NomNutriment As String
    Public Property NomNutriment() As String Implements ICompatibiliteNutriment.NomNutriment
        Get
            ' In VB, Nothing = "" is True, so an unset field counts as empty. A cached name, or
            ' the lack of a linked nutriment, returns the field as is. Otherwise the translated
            ' name is cached, and it is not refreshed when NutrimentX changes later.
            If Not _NomNutriment = "" OrElse IsNothing(NutrimentX) Then
                Return _NomNutriment
            End If
            _NomNutriment = NutrimentX.NomTraduction
            Return _NomNutriment
        End Get
        Set(ByVal value As String)
            _NomNutriment = value
        End Set
    End Property

    Private _NomUnite As String

    Public Property NomUnite() As String
        Get

            ' Both the nutriment and its unit are checked before navigating. For example, a
            ' nutriment with no unit returns the empty field and leaves it uncached, so a later
            ' read tries again.
            If Not _NomUnite = "" OrElse IsNothing(NutrimentX) OrElse IsNothing(NutrimentX.Unite_mesureX) Then
                Return _NomUnite
            End If
            _NomUnite = NutrimentX.Unite_mesureX.NomTraduction

            Return _NomUnite
        End Get
        Set(ByVal value As String)
            _NomUnite = value
        End Set
    End Property
    Private _parametresNutriment As ParametresNutriment

    Public Property ParametreNutriment() As ParametresNutriment
        Get
            Return _parametresNutriment
        End Get
        Set(ByVal value As ParametresNutriment)
            _parametresNutriment = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Ms selects the quantity: when it is True, Valeur 2.5 and QuantiteMatiereSeche 4 give 10.
    ''' When it is False, QuantiteMatiereBrute is used instead. The result is stored, not returned.
    ''' </summary>
    Public Sub CalculerValeurNutrimentProduit(QuantiteMatiereBrute As Single, QuantiteMatiereSeche As Single)
        If _Ms Then
            _ValeurNutrimentProduitRation = _Valeur * QuantiteMatiereSeche
        Else
            _ValeurNutrimentProduitRation = _Valeur * QuantiteMatiereBrute
        End If
    End Sub

    ''' <summary>
    ''' Mirrors the state object: an inactive Etat makes the line read-only.
    ''' </summary>
    Public ReadOnly Property EstReadOnly As Boolean
        Get
            Return Not _etat.EstActive
        End Get
    End Property

    ''' <summary>
    ''' A Nothing origin leaves this instance untouched.
    ''' </summary>
    Public Sub CopyFrom(origin As NutrimentProduit)
        If IsNothing(origin) Then
            Exit Sub
        End If

        ' The origin's runtime type supplies the properties, including inherited ones. Reading
        ' NomNutriment or NomUnite through GetValue can fill the origin's name caches as a side
        ' effect.
        For Each pr As Reflection.PropertyInfo In origin.GetType().GetProperties()
            ' Each property is copied in its own Try, so one failing setter is skipped silently
            ' and the loop continues. The CanWrite check excludes read-only members such as
            ' EstReadOnly.
            Try
                If pr.CanWrite Then
                    pr.SetValue(Me, pr.GetValue(origin, Nothing), Nothing)
                End If
            Catch ex As Exception
            End Try
        Next
    End Sub
End Class
