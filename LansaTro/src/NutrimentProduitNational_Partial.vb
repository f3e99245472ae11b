Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.Linq.Expressions

Partial Class NutrimentProduitNational


End Class
