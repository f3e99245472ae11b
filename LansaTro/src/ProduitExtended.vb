''' <summary>
''' A product offered in a choice grid, with the values of its main nutrients (filled from
''' ListeNutriments, on the basis the grid shows) and the product group it goes to in the ration.
''' </summary>
Public Class ProduitExtended
    Implements ICloneable

    Public Property Produit As Produit
    Public Property Code_groupe_produit As Integer
    Public Property ListeNutriments As List(Of NutrimentProduit)

    Public Property MS As Nullable(Of Single)
    Public Property UF As Nullable(Of Single)
    Public Property SystemeProteique1 As Nullable(Of Single)
    Public Property SystemeProteique2 As Nullable(Of Single)
    Public Property Amidon As Nullable(Of Single)
    Public Property GLUF As Nullable(Of Single)
    Public Property MPR As Nullable(Of Single)
    Public Property NDF As Nullable(Of Single)
    Public Property P As Nullable(Of Single)
    Public Property Ca As Nullable(Of Single)
    Public Property Mg As Nullable(Of Single)
    Public Property K As Nullable(Of Single)
    Public Property Na As Nullable(Of Single)
    Public Property Cl As Nullable(Of Single)
    Public Property S As Nullable(Of Single)
    Public Property Cu As Nullable(Of Single)
    Public Property Zn As Nullable(Of Single)
    Public Property Mn As Nullable(Of Single)
    Public Property I As Nullable(Of Single)
    Public Property Co As Nullable(Of Single)
    Public Property Se As Nullable(Of Single)

    ''' <summary>A copy of the row; the product and the nutrient list are shared with it.</summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return MemberwiseClone()
    End Function
End Class
