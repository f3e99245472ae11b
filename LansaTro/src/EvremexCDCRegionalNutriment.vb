' Maps one row of the EVREMEX_CDC_REGIONAL_NUTRIMENT table through LINQ to SQL, keyed by the
' regional specification code, the region code and the nutrient code, and holds the nutrient's
' minimum and maximum bounds. Each mapped setter writes its field and raises OnPropertyChanged
' only when FunctionsApplication.IsEquals reports a difference, so assigning the same value again
' stays silent. Changes to either bound also call OnElementChanged, so the inherited base can
' react to edits of the range.
Imports System.Data.Linq.Mapping
Imports System.Data.Linq

<Table(Name:="EVREMEX_CDC_REGIONAL_NUTRIMENT")> _
Public Class EvremexCDCRegionalNutriment
    Inherits EvremexCDCNutrimentCommun

    Private _Code_evremex_CDC_regional As Integer
    Private _Code_region As Integer
    Private _Code_nutriment As Integer
    ''' <summary>
    ''' Reference to the nutrient, joined on Code_nutriment and filled by LINQ to SQL through the
    ''' Association on NutrimentX.
    ''' </summary>
    Private _NutrimentX As EntityRef(Of Nutriment)
    Private _mini As Single?
    Private _maxi As Single?
    Private _Statut As Byte?

    <Column(Storage:="_Code_evremex_CDC_regional", IsPrimaryKey:=True)> Public Property Code_evremex_CDC_regional() As Integer
        Get
            Return Me._Code_evremex_CDC_regional
        End Get
        Set(ByVal value As Integer)
            If (FunctionsApplication.IsEquals(Me._Code_evremex_CDC_regional, value) = False) Then
                Me._Code_evremex_CDC_regional = value
                Me.OnPropertyChanged("Code_evremex_CDC_regional")
            End If
        End Set
    End Property

    <Column(Storage:="_Code_region", IsPrimaryKey:=True)> Public Property Code_region() As Integer
        Get
            Return Me._Code_region
        End Get
        Set(ByVal value As Integer)
            If (FunctionsApplication.IsEquals(Me._Code_region, value) = False) Then
                Me._Code_region = value
                Me.OnPropertyChanged("Code_region")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Third part of the composite primary key; it is an override so that code typed as the base
    ''' class reaches this mapped field.
    ''' </summary>
    <Column(Storage:="_Code_nutriment", IsPrimaryKey:=True)> Public Overrides Property Code_nutriment() As Integer
        Get
            Return Me._Code_nutriment
        End Get
        Set(ByVal value As Integer)
            If (FunctionsApplication.IsEquals(Me._Code_nutriment, value) = False) Then
                Me._Code_nutriment = value
                Me.OnPropertyChanged("Code_nutriment")
            End If
        End Set
    End Property


    ''' <summary>
    ''' The setter stores the given entity, Nothing included, without raising any notification and
    ''' without copying the entity's code into _Code_nutriment.
    ''' </summary>
    <Association(Storage:="_NutrimentX", ThisKey:="Code_nutriment")> Public Overrides Property NutrimentX() As LansaTro.Nutriment
        Get
            Return Me._NutrimentX.Entity
        End Get
        Set(ByVal value As LansaTro.Nutriment)
            If (value Is Nothing) Then
                Me._NutrimentX.Entity = Nothing
            Else
                Me._NutrimentX.Entity = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nullable bound: Nothing means no minimum is stored and is written as NULL because CanBeNull
    ''' is set.
    ''' </summary>
    <Column(Storage:="_mini", CanBeNull:=True)> Public Overrides Property Mini() As Single?
        Get
            Return Me._mini
        End Get
        Set(ByVal value As Single?)
            If (FunctionsApplication.IsEquals(Me._mini, value) = False) Then
                Me._mini = value
                Me.OnPropertyChanged("Mini")
                OnElementChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Follows the same pattern as Mini, so changing a set bound to Nothing counts as a change and
    ''' fires both notifications.
    ''' </summary>
    <Column(Storage:="_maxi", CanBeNull:=True)> Public Overrides Property Maxi() As Single?
        Get
            Return Me._maxi
        End Get
        Set(ByVal value As Single?)
            If (FunctionsApplication.IsEquals(Me._maxi, value) = False) Then
                Me._maxi = value
                Me.OnPropertyChanged("Maxi")
                OnElementChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Status is mapped, but its setter skips the equality check and raises no notification, so
    ''' bound views don't see updates.
    ''' </summary>
    <Column(Storage:="_Statut")> Public Property Statut() As Byte?
        Get
            Return Me._Statut
        End Get
        Set(ByVal value As Byte?)
            Me._Statut = value
        End Set
    End Property

End Class
