Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.ComponentModel

''' <summary>
''' The primary key has four columns: nutrient, product, user and user region.
''' </summary>
<Table(Name:="NUTRIMENT_PRODUIT")> _
Public Class NutrimentProduit
    Inherits NutrimentProduitCommun
    Private _Code_nutriment As Integer
    Private _NutrimentX As EntityRef(Of Nutriment)
    Private _Code_produit As Integer
    Private _Code_user As Integer
    Private _Code_region_user As Integer
    Private _Valeur As Nullable(Of Single)
    Private _Valeur_precedente As Nullable(Of Single)
    Private _Ms As Boolean
    Private _Gere_par As String
    Private _Statut As Nullable(Of Byte)
    ''' <summary>
    ''' ValeurNutrimentProduitRation and ValeurTotale are not mapped to columns, so they are never
    ''' stored.
    ''' </summary>
    Private _ValeurNutrimentProduitRation As Single
    Private _ValeurTotale As Single
    Private _etat As New Etat

    Public Overrides Sub SetCodeProduit(codeProduit As Integer)
        Me.Code_produit = codeProduit
    End Sub

    ''' <summary>
    ''' This sets two of the key columns, so it changes the record's identity.
    ''' </summary>
    Public Overrides Sub SetCodeEntite()
        Me.Code_user = CODE_TECHNICIEN_BASE
        Me.Code_region_user = CODE_REGION_BASE
    End Sub

#Region "Table Database Column"

    <Column(Storage:="_Code_nutriment", IsPrimaryKey:=True)> _
    Public Overrides Property Code_nutriment() As Integer
        Get
            Return Me._Code_nutriment
        End Get
        Set(value As Integer)
            ' The IsEquals guard raises PropertyChanged only when the value really changes. Column
            ' setters below follow the same pattern.
            If IsEquals(_Code_nutriment, value) = False Then
                Me._Code_nutriment = value
                OnPropertyChanged("Code_nutriment")
            End If
        End Set
    End Property

    <Association(Storage:="_NutrimentX", ThisKey:="Code_nutriment")> _
    Public Property NutrimentX() As Nutriment
        Get
            Return Me._NutrimentX.Entity
        End Get
        Set(value As Nutriment)
            Me._NutrimentX.Entity = value
        End Set
    End Property

    <Column(Storage:="_Code_produit", IsPrimaryKey:=True)> _
    Public Property Code_produit() As Integer
        Get
            Return Me._Code_produit
        End Get
        Set(value As Integer)
            If IsEquals(_Code_produit, value) = False Then
                Me._Code_produit = value
                OnPropertyChanged("Code_produit")
            End If
        End Set
    End Property

    <Column(Storage:="_Code_user", IsPrimaryKey:=True)> _
    Public Property Code_user() As Integer
        Get
            Return Me._Code_user
        End Get
        Set(value As Integer)
            If IsEquals(_Code_user, value) = False Then
                Me._Code_user = value
                OnPropertyChanged("Code_user")
            End If
        End Set
    End Property

    <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)> _
    Public Property Code_region_user() As Integer
        Get
            Return Me._Code_region_user
        End Get
        Set(value As Integer)
            If IsEquals(_Code_region_user, value) = False Then
                Me._Code_region_user = value
                OnPropertyChanged("Code_region_user")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The column is declared non-null although the property type allows Nothing.
    ''' </summary>
    <Column(Storage:="_Valeur", CanBeNull:=False)>
    Public Overrides Property Valeur() As Nullable(Of Single)
        Get
            Return Me._Valeur
        End Get
        Set(value As Nullable(Of Single))
            If IsEquals(_Valeur, value) = False Then
                Me._Valeur = value
                OnPropertyChanged("Valeur")
            End If
        End Set
    End Property

    <Column(Storage:="_Valeur_precedente")>
    Public Overrides Property Valeur_precedente() As Nullable(Of Single)
        Get
            Return Me._Valeur_precedente
        End Get
        Set(value As Nullable(Of Single))
            If IsEquals(_Valeur_precedente, value) = False Then
                Me._Valeur_precedente = value
                OnPropertyChanged("Valeur_precedente")
            End If
        End Set
    End Property

    <Column(Storage:="_Ms", CanBeNull:=False)>
    Public Property Ms() As Boolean
        Get
            Return Me._Ms
        End Get
        Set(value As Boolean)
            If IsEquals(_Ms, value) = False Then
                Me._Ms = value
                OnPropertyChanged("Ms")
            End If
        End Set
    End Property

    <Column(Storage:="_Gere_par", CanBeNull:=True)> _
    Public Overrides Property Gere_par() As String
        Get
            Return Me._Gere_par
        End Get
        Set(value As String)
            If IsEquals(_Gere_par, value) = False Then
                Me._Gere_par = value
                OnPropertyChanged("Gere_par")
            End If
        End Set
    End Property

    <Column(Storage:="_Statut")>
    Public Overrides Property Statut() As Nullable(Of Byte)
        Get
            Return Me._Statut
        End Get
        Set(value As Nullable(Of Byte))
            ' Unlike the other columns, this setter always assigns and raises no PropertyChanged.
            _Statut = value
        End Set
    End Property

#End Region

#Region "Properties Metier"

    Public Property ValeurNutrimentProduitRation() As Single
        Get
            Return Me._ValeurNutrimentProduitRation
        End Get
        Set(ByVal value As Single)
            Me._ValeurNutrimentProduitRation = value
        End Set
    End Property

    Public Property ValeurTotale() As Single
        Get
            Return Me._ValeurTotale
        End Get
        Set(ByVal value As Single)
            Me._ValeurTotale = value
        End Set
    End Property

    Public Property Etat() As Etat
        Get
            Return Me._etat
        End Get
        Set(ByVal value As Etat)
            Me._etat = value
        End Set
    End Property
#End Region

#Region "Methodes"

    ''' <summary>
    ''' Writes the backing field directly, so no PropertyChanged is raised for
    ''' ValeurNutrimentProduitRation.
    ''' </summary>
    Public Sub CalculerValeurNutrimentProduit(ByVal QuantiteMatiereBrute As Single, ByVal QuantiteMatiereSeche As Single)
        If Me._Ms Then
            ' Ms selects the quantity basis: a value per unit of dry matter is multiplied by the
            ' dry-matter quantity. For example, Valeur 0.2 and QuantiteMatiereSeche 10 give 2.
            Me._ValeurNutrimentProduitRation = (Me._Valeur * QuantiteMatiereSeche)
        Else
            ' Without Ms the value is per unit of raw matter. For example, Valeur 0.05 and
            ' QuantiteMatiereBrute 40 give 2.
            Me._ValeurNutrimentProduitRation = (Me._Valeur * QuantiteMatiereBrute)
        End If
    End Sub

    ''' <summary>
    ''' obj must not be Nothing. Gere_par and Statut are not compared, so records differing only
    ''' there count as equal.
    ''' </summary>
    Public Function EstEgal(ByRef obj As NutrimentProduit)
        'Integer
        If obj.Code_nutriment <> Me.Code_nutriment Then
            Return False
        End If
        'Integer
        If obj.Code_produit <> Me.Code_produit Then
            Return False
        End If
        'Integer
        If obj.Code_user <> Me.Code_user Then
            Return False
        End If
        'Integer
        If obj.Code_region_user <> Me.Code_region_user Then
            Return False
        End If
        'Boolean
        If obj.Ms <> Me.Ms Then
            Return False
        End If
        'Nutriment
        If Not IsNothing(obj.NutrimentX) Then
            If Not obj.NutrimentX.Equals(Me.NutrimentX) Then
                Return False
            End If
        Else
            If Not IsNothing(Me.NutrimentX) Then
                Return False
            End If
        End If
        'Single
        If IsEquals(obj.Valeur, Me.Valeur) = False Then
            Return False
        End If
        'Single
        If IsEquals(obj.ValeurNutrimentProduitRation, Me.ValeurNutrimentProduitRation) = False Then
            Return False
        End If
        'Single
        If IsEquals(obj.Valeur_precedente, Me.Valeur_precedente) = False Then
            Return False
        End If
        'Single
        If IsEquals(obj.ValeurTotale, Me.ValeurTotale) = False Then
            Return False
        End If

        Return True
    End Function

#End Region

#Region "Interface"
    ''' <summary>
    ''' The record is read-only whenever its Etat is not active.
    ''' </summary>
    Public ReadOnly Property EstReadOnly() As Boolean
        Get
            Return Not Me._etat.EstActive
        End Get
    End Property
#End Region

#Region "ICloneable"

    ''' <summary>
    ''' Copies every writable public property, including the four key columns, NutrimentX, Etat and
    ''' the computed values. Column setters fire change notifications only for values that differ.
    ''' </summary>
    Public Sub CopyFrom(origin As NutrimentProduit)
        Dim props As Reflection.PropertyInfo()
        ' A Nothing origin leaves this record unchanged.
        If Not IsNothing(origin) Then
            props = origin.GetType().GetProperties()
            For Each p As Reflection.PropertyInfo In props
                ' A property that fails to copy is skipped silently and the loop goes on with the
                ' rest.
                Try
                    If p.CanWrite Then
                        p.SetValue(Me, p.GetValue(origin, Nothing), Nothing)
                    End If
                Catch ex As Exception

                End Try
            Next
        End If
    End Sub

#End Region

End Class
