' Compares two NutrimentProduit objects field by field and returns False at the first difference,
' so True means all nine checks passed: integers and Ms use <>, NutrimentX uses Equals, and the
' four single values go through IsEquals.
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.ComponentModel

Partial Public Class NutrimentProduit
    Inherits NutrimentProduitCommun
    Private _Code_nutriment As Integer
    Private _Valeur As Nullable(Of Single)

#Region "Methodes"

    ''' <summary>
    ''' obj must not be Nothing, since its members are read without a check; with no declared return
    ''' type, the Boolean comes back as Object.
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

End Class
