' Maps one row of EVREMEX_CDC_PRODUIT_NUTRIMENT, a nutrient value for a product under a
' five-column key, to an object that raises PropertyChanged through OnPropertyChanged. Setters
' compare with FunctionsApplication.IsEquals first, so assigning an unchanged value stays silent.
' Only a change of Valeur also raises the parameterless ElementChanged event, which lets a
' listener react to value edits without filtering property names.
Imports System
Imports System.ComponentModel
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.Linq.Expressions

<Table(Name:="EVREMEX_CDC_PRODUIT_NUTRIMENT")>  _
Partial Public Class EvremexCDCProduitNutriment
	Implements System.ComponentModel.INotifyPropertyChanged, System.ICloneable
	
	Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Carries no arguments, so a handler must keep its own reference to the instance that raised
    ''' it.
    ''' </summary>
    Public Event ElementChanged()

	Private _Code_evremex_CDC As Integer
	
	Private _Code_user As Integer
	
	Private _Code_region_user As Integer
	
	Private _Code_produit As Integer
	
	Private _Code_nutriment As Integer
	
	Private _NutrimentX As EntityRef(Of Nutriment)
	
	Private _valeur As Nullable(Of Single)
	
	Private _Statut As Nullable(Of Byte)
	
	Public Sub New()
		MyBase.New
	End Sub

    ''' <summary>
    ''' Overridable so a derived class can add work around ElementChanged; in this class only the
    ''' Valeur setter calls it.
    ''' </summary>
    Protected Overridable Sub OnElementChanged()
        RaiseEvent ElementChanged()
    End Sub

    Friend Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub

#Region "Interface ICloneable"
    ''' <summary>
    ''' Returns a shallow copy that references the same Nutriment. The copy also keeps the
    ''' original's PropertyChanged and ElementChanged subscribers, because their delegate fields are
    ''' copied too.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return MemberwiseClone()
    End Function
#End Region

	
	''' <summary>
	''' The primary key spans five columns: Code_evremex_CDC, Code_user, Code_region_user,
	''' Code_produit and Code_nutriment.
	''' </summary>
	<Column(Storage:="_Code_evremex_CDC", IsPrimaryKey:= true, Name:="Code_evremex_CDC")>  _
	Public Property Code_evremex_CDC() As Integer
		Get
			Return Me._Code_evremex_CDC
		End Get
		Set
			If (Not FunctionsApplication.IsEquals(Me._Code_evremex_CDC, value)) Then
				Me._Code_evremex_CDC = value
				Me.OnPropertyChanged("Code_evremex_CDC")
			End If
		End Set
	End Property
	
	<Column(Storage:="_Code_user", IsPrimaryKey:= true)>  _
	Public Property Code_user() As Integer
		Get
			Return Me._Code_user
		End Get
		Set
			If (Not FunctionsApplication.IsEquals(Me._Code_user, value)) Then
				Me._Code_user = value
				Me.OnPropertyChanged("Code_user")
			End If
		End Set
	End Property
	
	<Column(Storage:="_Code_region_user", IsPrimaryKey:= true)>  _
	Public Property Code_region_user() As Integer
		Get
			Return Me._Code_region_user
		End Get
		Set
			If (Not FunctionsApplication.IsEquals(Me._Code_region_user, value)) Then
				Me._Code_region_user = value
				Me.OnPropertyChanged("Code_region_user")
			End If
		End Set
	End Property
	
	<Column(Storage:="_Code_produit", IsPrimaryKey:= true)>  _
	Public Property Code_produit() As Integer
		Get
			Return Me._Code_produit
		End Get
		Set
			If (Not FunctionsApplication.IsEquals(Me._Code_produit, value)) Then
				Me._Code_produit = value
				Me.OnPropertyChanged("Code_produit")
			End If
		End Set
	End Property
	
	<Column(Storage:="_Code_nutriment", IsPrimaryKey:= true)>  _
	Public Property Code_nutriment() As Integer
		Get
			Return Me._Code_nutriment
		End Get
		Set
			If (Not FunctionsApplication.IsEquals(Me._Code_nutriment, value)) Then
				Me._Code_nutriment = value
				Me.OnPropertyChanged("Code_nutriment")
			End If
		End Set
	End Property
	
	''' <summary>
	''' No OtherKey is given, so LINQ to SQL matches Code_nutriment against the primary key of
	''' Nutriment. The setter raises no notification and leaves Code_nutriment unchanged.
	''' </summary>
	<Association(Storage:="_NutrimentX", ThisKey:="Code_nutriment")>  _
	Public Property NutrimentX() As Nutriment
        Get
            Return Me._NutrimentX.Entity
        End Get
        Set(ByVal value As Nutriment)
            Me._NutrimentX.Entity = value
        End Set
    End Property
	
	<Column(Storage:="_valeur", CanBeNull:= true)>  _
	Public Property Valeur() As Nullable(Of Single)
		Get
			Return Me._valeur
		End Get
		Set
			' Changing Valeur from 12 to 15 raises PropertyChanged for Valeur and then
			' ElementChanged, in that order; setting 15 again raises neither.
			If (Not FunctionsApplication.IsEquals(Me._valeur, value)) Then
				Me._valeur = value
				Me.OnPropertyChanged("Valeur")
                Me.OnElementChanged()
			End If
		End Set
	End Property
	
	<Column(Storage:="_Statut")>  _
	Public Property Statut() As Nullable(Of Byte)
		Get
			Return Me._Statut
		End Get
		Set
			' Assignments raise no notification.
			Me._Statut = value
		End Set
	End Property
	
End Class
