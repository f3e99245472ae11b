''' <summary>
''' Declares a repository class that has no members or behavior.
''' </summary>
Public Class IndicateurProductionComparaisonRepository

End Class
