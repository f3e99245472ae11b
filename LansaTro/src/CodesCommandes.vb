''' <summary>
''' Two command codes, numbered 1 and 2, so 0 matches neither.
''' </summary>
Public Enum CodesCommandes
    OptionEvremex = 1
    EnvoieBase = 2
End Enum
