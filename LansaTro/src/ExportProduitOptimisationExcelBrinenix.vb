''' <summary>
''' Reuses ExportProduitOptimisationExcelTousClients unchanged and adds no members of its own.
''' </summary>
Public Class ExportProduitOptimisationExcelBrinenix
    Inherits ExportProduitOptimisationExcelTousClients

End Class
