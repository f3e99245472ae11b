''' <summary>
''' A start-up check of the base for one feature: Disponible tells whether the feature is offered,
''' VerificationTables adds what the base lacks for it.
''' </summary>
Public Interface IGestionCDC
    Function Disponible() As Boolean
    Sub VerificationTables()
End Interface
