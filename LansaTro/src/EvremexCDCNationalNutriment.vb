' Maps one nutrient's optional lower and upper limits within a national CDC record for a country.
' It shares the nutrient-level members of EvremexCDCNutrimentCommun with the user-regional
' nutrient row. The three key columns use checked setters, and the bounds also call
' OnElementChanged after their notification.
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.Windows.Forms

''' <summary>
''' Row of EVREMEX_CDC_NATIONAL_NUTRIMENT. It is keyed by national code, country and nutrient,
''' matching a EvremexCDCNational record through the first two.
''' </summary>
<Table(Name:="EVREMEX_CDC_NATIONAL_NUTRIMENT")>
Public Class EvremexCDCNationalNutriment
    Inherits EvremexCDCNutrimentCommun

    Private _Code_evremex_CDC_national As Integer
    ''' <summary>
    ''' No Name is given, so LINQ to SQL uses the property name as the column name, while the
    ''' national record maps its override to this column explicitly.
    ''' </summary>
    <Column(Storage:="_Code_evremex_CDC_national", IsPrimaryKey:=True)>
    Public Property Code_evremex_CDC_national() As Integer
        Get
            Return _Code_evremex_CDC_national
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_evremex_CDC_national, value) Then
                _Code_evremex_CDC_national = value
                OnPropertyChanged("Code_evremex_CDC_national")
            End If
        End Set
    End Property

    Private _Code_pays As Integer
    <Column(Storage:="_Code_pays", IsPrimaryKey:=True)>
    Public Property Code_pays() As Integer
        Get
            Return _Code_pays
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_pays, value) Then
                _Code_pays = value
                OnPropertyChanged("Code_pays")
            End If
        End Set
    End Property

    Private _Code_nutriment As Integer
    <Column(Storage:="_Code_nutriment", IsPrimaryKey:=True)>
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

    Private _NutrimentX As EntityRef(Of Nutriment)
    ''' <summary>
    ''' Without OtherKey, Code_nutriment is matched against Nutriment's primary key. Setting
    ''' NutrimentX does not update Code_nutriment.
    ''' </summary>
    <Association(Storage:="_NutrimentX", ThisKey:="Code_nutriment")>
    Public Overrides Property NutrimentX() As Nutriment
        Get
            Return _NutrimentX.Entity
        End Get
        Set(ByVal value As Nutriment)
            _NutrimentX.Entity = value
        End Set
    End Property

    Private _Statut As System.Nullable(Of Byte)
    <Column(Storage:="_Statut")>
    Public Property Statut() As Byte?
        Get
            Return _Statut
        End Get
        Set(ByVal value As Byte?)
            ' Statut is assigned unconditionally and without notification, unlike the other
            ' setters here.
            _Statut = value
        End Set
    End Property

    Private _mini As System.Nullable(Of Single)
    <Column(Storage:="_mini", CanBeNull:=True)>
    Public Overrides Property Mini() As Single?
        Get
            Return _mini
        End Get
        Set(ByVal value As Single?)
            If Not IsEquals(_mini, value) Then
                _mini = value
                OnPropertyChanged("Mini")
                ' Bound changes also raise OnElementChanged after OnPropertyChanged; key changes
                ' do not.
                OnElementChanged()
            End If
        End Set
    End Property

    Private _maxi As System.Nullable(Of Single)
    <Column(Storage:="_maxi", CanBeNull:=True)>
    Public Overrides Property Maxi() As Single?
        Get
            Return _maxi
        End Get
        Set(ByVal value As Single?)
            If Not IsEquals(_maxi, value) Then
                _maxi = value
                OnPropertyChanged("Maxi")
                OnElementChanged()
            End If
        End Set
    End Property

End Class
