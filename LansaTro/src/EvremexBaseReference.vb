' Holds one nutrient row: the nutrient's code, a list of nullable values, and two related entities
' kept in LINQ to SQL EntityRef fields. Setting either entity to a non-null value copies its
' Code_nutriment into the row's code, so whichever entity is set last decides the code.
Imports System.Data.Linq.Mapping
Imports System.Data.Linq


Public Class EvremexBaseReference

    Private _Code_nutriment As Integer
    Public Property Code_nutriment() As Integer
        Get
            Return _Code_nutriment
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_nutriment, value) Then
                _Code_nutriment = value
            End If
        End Set
    End Property

    '_Valeurs
    Private _Valeurs As List(Of System.Nullable(Of Single))
    ''' <summary>
    ''' Stays Nothing until a list is assigned. A Nothing entry stands for a missing value.
    ''' </summary>
    Public Property Valeurs() As List(Of System.Nullable(Of Single))
        Get
            Return _Valeurs
        End Get
        Set(ByVal value As List(Of System.Nullable(Of Single)))
            If Not IsEquals(_Valeurs, value) Then
                _Valeurs = value
            End If
        End Set
    End Property


    'NutrimentX
    Private _NutrimentX As EntityRef(Of Nutriment)
    Public Property NutrimentX() As Nutriment
        Get
            Return _NutrimentX.Entity
        End Get
        Set(ByVal value As Nutriment)
            ' Assigning Nothing clears the reference but leaves Code_nutriment at its previous
            ' value.
            _NutrimentX.Entity = value
            If Not IsNothing(value) Then
                _Code_nutriment = _NutrimentX.Entity.Code_nutriment
            End If
        End Set
    End Property
    Private _NutrimentModuleRegionalX As EntityRef(Of NutrimentModuleRegional)
    Public Property NutrimentModuleRegionalX() As NutrimentModuleRegional
        Get
            Return _NutrimentModuleRegionalX.Entity
        End Get
        Set(ByVal value As NutrimentModuleRegional)
            ' Like NutrimentX, this overwrites Code_nutriment whenever a non-null entity is set.
            _NutrimentModuleRegionalX.Entity = value
            If Not IsNothing(value) Then
                _Code_nutriment = _NutrimentModuleRegionalX.Entity.Code_nutriment
            End If
        End Set
    End Property

End Class
