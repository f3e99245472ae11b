''' <summary>
''' Declares a view model class that has no members or base type.
''' </summary>
Public Class SaisiePotentielViewModel

End Class
