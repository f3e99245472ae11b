' LINQ to SQL entity for one row of NUTRIMENT_APPLICATION_JALVELIO, filling the overridable
' members of ParametresNutriment with column-backed fields. Most setters compare the stored value
' with the new one through IsEquals and call OnPropertyChanged only when they differ, so listeners
' hear about real changes only. The associated Nutriment is reached through an EntityRef that is
' keyed on Code_nutriment. Clone returns a field-by-field copy.
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
''' <summary>
''' Mapped to its table with a composite primary key made of Code_application_jalvelio and
''' Code_nutriment.
''' </summary>
<Table(Name:="NUTRIMENT_APPLICATION_JALVELIO")> Public Class NutrimentApplicationJALVELIO
    Inherits ParametresNutriment

    Public Sub New()
        ' The field is assigned directly, not through the setter, so construction raises no change
        ' notification. A new row that never sets Mineral_carte therefore holds False, not
        ' Nothing.
        Me._Mineral_carte = False
    End Sub

#Region " Mapped Properties "

    Private _Code_application_jalvelio As Integer
    <Column(Storage:="_Code_application_jalvelio", IsPrimaryKey:=True)> Public Overrides Property Code_application_jalvelio() As Integer
        Get
            Return Me._Code_application_jalvelio
        End Get
        Set(ByVal value As Integer)
            ' Reassigning an equal value, for example 7 over 7, leaves the field as it is and
            ' skips the notification.
            If Not IsEquals(Me._Code_application_jalvelio, value) Then
                Me._Code_application_jalvelio = value
                OnPropertyChanged("Code_application_jalvelio")
            End If
        End Set
    End Property


    Private _Code_nutriment As Integer
    <Column(Storage:="_Code_nutriment", IsPrimaryKey:=True, CanBeNull:=False)> Public Overrides Property Code_nutriment() As Integer
        Get
            Return Me._Code_nutriment
        End Get
        Set(ByVal value As Integer)
            ' Changing this key part does not touch _NutrimentX, so an association that is already
            ' loaded keeps pointing at the previous nutriment.
            If Not IsEquals(Me._Code_nutriment, value) Then
                Me._Code_nutriment = value
                OnPropertyChanged("Code_nutriment")
            End If
        End Set
    End Property

    ''' <summary>
    ''' EntityRef is a structure, so it needs no constructor setup. When the entity is attached to a
    ''' DataContext, reading Entity can load the Nutriment whose key matches Code_nutriment.
    ''' </summary>
    Private _NutrimentX As EntityRef(Of Nutriment)
    <Association(Storage:="_NutrimentX", ThisKey:="Code_nutriment")> Public Overrides Property NutrimentX() As Nutriment
        Get
            Return Me._NutrimentX.Entity
        End Get
        Set(ByVal value As Nutriment)
            ' Assigning the related entity raises no notification here and does not write
            ' Code_nutriment in this setter.
            Me._NutrimentX.Entity = value
        End Set
    End Property


    Private _Statut As Byte?
    <Column(Storage:="_Statut")> Public Overrides Property Statut() As Byte?
        Get
            Return Me._Statut
        End Get
        Set(ByVal value As Byte?)
            ' Unlike the other columns, Statut is stored with no equality check and no
            ' OnPropertyChanged call.
            Me._Statut = value
        End Set
    End Property

    Private _Ordre_affichage As Integer?
    <Column(Storage:="_Ordre_affichage", CanBeNull:=True)> Public Overrides Property Ordre_affichage() As Integer?
        Get
            Return Me._Ordre_affichage
        End Get
        Set(ByVal value As Integer?)
            If Not IsEquals(Me._Ordre_affichage, value) Then
                Me._Ordre_affichage = value
                Me.OnPropertyChanged("Ordre_affichage")
            End If
        End Set
    End Property
    Private _Code_labo As String
    <Column(Storage:="_Code_labo")> Public Overrides Property Code_labo() As String
        Get
            Return Me._Code_labo
        End Get
        Set(ByVal value As String)
            If Not IsEquals(Me._Code_labo, value) Then
                Me._Code_labo = value
                OnPropertyChanged("Code_labo")
            End If
        End Set
    End Property
    Private _Coeff_labo As Single?
    <Column(Storage:="_Coeff_labo", CanBeNull:=True)> Public Overrides Property Coeff_labo() As Single?
        Get
            Return Me._Coeff_labo
        End Get
        Set(ByVal value As Single?)
            If Not IsEquals(Me._Coeff_labo, value) Then
                Me._Coeff_labo = value
                OnPropertyChanged("Coeff_labo")
            End If
        End Set
    End Property
    Private _Mineral_carte As Boolean?
    ''' <summary>
    ''' Declared here without Overrides, unlike the other mapped properties, and nullable, although
    ''' the constructor starts it at False.
    ''' </summary>
    <Column(Storage:="_Mineral_carte", CanBeNull:=True)> Public Property Mineral_carte() As Boolean?
        Get
            Return Me._Mineral_carte
        End Get
        Set(ByVal value As Boolean?)
            If Not IsEquals(Me._Mineral_carte, value) Then
                Me._Mineral_carte = value
                OnPropertyChanged("Mineral_carte")
            End If
        End Set
    End Property
    Private _Code_formulation As String
    <Column(Storage:="_Code_formulation")> Public Overrides Property Code_formulation() As String
        Get
            Return Me._Code_formulation
        End Get
        Set(ByVal value As String)
            If Not IsEquals(Me._Code_formulation, value) Then
                Me._Code_formulation = value
                OnPropertyChanged("Code_formulation")
            End If
        End Set
    End Property
    Private _Coeff_formulation As Single?
    <Column(Storage:="_Coeff_formulation", CanBeNull:=True)> Public Overrides Property Coeff_formulation() As Single?
        Get
            Return Me._Coeff_formulation
        End Get
        Set(ByVal value As Single?)
            If Not IsEquals(Me._Coeff_formulation, value) Then
                Me._Coeff_formulation = value
                OnPropertyChanged("Coeff_formulation")
            End If
        End Set
    End Property
#End Region
#Region " Override "
    Public Overrides Function Clone() As Object
        ' The copy is shallow and keeps both key values. A clone attached to the same DataContext
        ' as its source would share their composite identity.
        Return Me.MemberwiseClone()
    End Function
#End Region

End Class
