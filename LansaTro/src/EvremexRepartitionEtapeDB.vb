''' <summary>
''' Stored base of EvremexRepartition, the distribution of an Evremex product over the steps.
''' </summary>
Public Class EvremexRepartitionEtapeDB
End Class
