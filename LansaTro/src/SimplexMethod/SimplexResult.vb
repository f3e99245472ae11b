' Three outcomes, Unbounded=0, Found=1 and NotYetFound=2, so an unset value reads Unbounded.
Namespace SimplexMethod
Public Enum SimplexResult
    Unbounded
    Found
    NotYetFound
End Enum
End Namespace
