' Maps one row of NUTRIMENT_APPLICATION_JALVELIO_REGION for LINQ to SQL. Its properties override
' those of ParametresNutriment, so code that works through the base type reads and writes these
' columns. Most setters follow one pattern: compare with IsEquals, store the value, then call
' OnPropertyChanged with the property name. Code_region and RegionX are declared on this class,
' and RegionX keeps the region key in step with the entity assigned to it.
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
''' <summary>
''' Row identity is the triple Code_application_jalvelio, Code_nutriment and Code_region, since all
''' three are marked IsPrimaryKey. Two rows may share a nutrient and application if their regions
''' differ.
''' </summary>
<Table(Name:="NUTRIMENT_APPLICATION_JALVELIO_REGION")> _
Public Class NutrimentApplicationJALVELIORegion
    Inherits ParametresNutriment
    Public Sub New()
    End Sub
    ''' <summary>
    ''' These backing fields are named in the Storage of the Column and Association attributes, so
    ''' LINQ to SQL fills them directly without going through the setters.
    ''' </summary>
    Private _Code_application_jalvelio As Integer
    Private _Code_nutriment As Integer
    Private _NutrimentX As EntityRef(Of Nutriment)

    <Column(Storage:="_Code_application_jalvelio", IsPrimaryKey:=True)> _
    Public Overrides Property Code_application_jalvelio() As Integer
        Get
            Return _Code_application_jalvelio
        End Get
        Set(ByVal value As Integer)
            ' The value is stored and a change raised only when IsEquals returns False, so
            ' assigning the current value again notifies nothing.
            If Not IsEquals(_Code_application_jalvelio, value) Then
                _Code_application_jalvelio = value
                OnPropertyChanged("Code_application_jalvelio")
            End If
        End Set
    End Property

    <Column(Storage:="_Code_nutriment", IsPrimaryKey:=True, CanBeNull:=False)> _
    Public Overrides Property Code_nutriment() As Integer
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

    ''' <summary>
    ''' The join is on Code_nutriment. The setter only replaces the loaded entity and does not copy
    ''' the nutrient's key into _Code_nutriment.
    ''' </summary>
    <Association(Storage:="_NutrimentX", ThisKey:="Code_nutriment")> _
    Public Overrides Property NutrimentX() As Nutriment
        Get
            Return Me._NutrimentX.Entity
        End Get
        Set(ByVal value As Nutriment)
            Me._NutrimentX.Entity = value
        End Set
    End Property

    ''' <summary>
    ''' The setter assigns directly, with no IsEquals check and no OnPropertyChanged call, unlike
    ''' the other columns.
    ''' </summary>
    Private _Statut As Nullable(Of Byte)
    <Column(Storage:="_Statut")> _
    Public Overrides Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            _Statut = value
        End Set
    End Property

    Private _Ordre_affichage As Nullable(Of Integer)
    <Column(Storage:="_Ordre_affichage", CanBeNull:=True)> _
    Public Overrides Property Ordre_affichage() As Nullable(Of Integer)
        Get
            Return _Ordre_affichage
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Ordre_affichage, value) Then
                _Ordre_affichage = value
                OnPropertyChanged("Ordre_affichage")
            End If
        End Set
    End Property

    Private _Code_labo As String
    <Column(Storage:="_Code_labo")> _
    Public Overrides Property Code_labo() As String
        Get
            Return _Code_labo
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Code_labo, value) Then
                _Code_labo = value
                OnPropertyChanged("Code_labo")
            End If
        End Set
    End Property

    Private _Coeff_labo As Nullable(Of Single)
    <Column(Storage:="_Coeff_labo", CanBeNull:=True)> _
    Public Overrides Property Coeff_labo() As Nullable(Of Single)
        Get
            Return _Coeff_labo
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(_Coeff_labo, value) Then
                _Coeff_labo = value
                OnPropertyChanged("Coeff_labo")
            End If
        End Set
    End Property

    Private _Code_formulation As String
    <Column(Storage:="_Code_formulation")> _
    Public Overrides Property Code_formulation() As String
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

    Private _Coeff_formulation As Nullable(Of Single)
    <Column(Storage:="_Coeff_formulation", CanBeNull:=True)> _
    Public Overrides Property Coeff_formulation() As Nullable(Of Single)
        Get
            Return _Coeff_formulation
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(_Coeff_formulation, value) Then
                _Coeff_formulation = value
                OnPropertyChanged("Coeff_formulation")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This is the third part of the key, and it is not marked Overrides like the inherited columns
    ''' are.
    ''' </summary>
    Private _Code_region As Integer
    <Column(Storage:="_Code_region", IsPrimaryKey:=True)> _
    Public Property Code_region() As Integer
        Get
            Return _Code_region
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_region, value) Then
                _Code_region = value
                OnPropertyChanged("Code_region")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The join is on Code_region.
    ''' </summary>
    Private _RegionX As EntityRef(Of Region)
    <Association(Storage:="_RegionX", ThisKey:="Code_region")> _
    Public Property RegionX() As Region
        Get
            Return Me._RegionX.Entity
        End Get
        Set(ByVal value As Region)
            Me._RegionX.Entity = value
            ' When a region is given, its Code_region is written straight into the field rather
            ' than through the property setter, so no change notification is raised. For example,
            ' assigning a Region whose Code_region is 12 sets _Code_region to 12. Assigning
            ' Nothing clears the entity but keeps the old key.
            If Not IsNothing(value) Then
                Me._Code_region = Me._RegionX.Entity.Code_region
            End If
        End Set
    End Property

    ''' <summary>
    ''' This is a shallow copy: value fields are duplicated, while the EntityRef fields bring the
    ''' same Nutriment and Region objects into the clone.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Return MemberwiseClone()
    End Function

End Class
