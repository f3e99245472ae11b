''' <summary>
''' Declares a single Create operation, which takes its source as an untyped Object.
''' </summary>
Public Interface IRepositoryNutrimentProduit
    Sub Create(ByVal source As Object)
End Interface
