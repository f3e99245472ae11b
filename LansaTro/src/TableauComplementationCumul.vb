''' <summary>The cumulated quantities of a supplementation line (CIViewModel.CalculerQuantiteCumule), bound in cumulated mode.</summary>
Partial Public Class TableauComplementation
    Public Property Quantite1Cumulee As Nullable(Of Single)
    Public Property Quantite2Cumulee As Nullable(Of Single)
    Public Property Quantite3Cumulee As Nullable(Of Single)
End Class
