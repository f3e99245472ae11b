''' <summary>
''' Requires a read-write CodeSolution holding a CodesApplicationJalvelio value.
''' </summary>
Public Interface IElementTraduction
    Property CodeSolution As EnumsApplication.CodesApplicationJalvelio
End Interface
