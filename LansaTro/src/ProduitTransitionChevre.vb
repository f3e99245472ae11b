''' <summary>
''' The lactation figures the itinerary transition tables are computed from: milk (PL, and PL0
''' corrected for dispersion), live weight, protein and fat rates, the week of lactation (Sml)
''' and the intake capacity of each week (listeCI).
''' </summary>
Public Class ProduitTransitionChevre
    Public Property PL As Single
    Public Property PL0 As Single
    Public Property PV As Single
    Public Property TP As Single
    Public Property TB As Single
    Public Property MML As Single
    Public Property Sml As Single
    Public Property OnTientCompteDeLaDispersion As Boolean
    Public Property DispersionElevee As Boolean
    Public Property listeCI As List(Of Single)
End Class
