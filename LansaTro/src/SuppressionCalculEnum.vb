''' <summary>
''' Two values, Presents=0 and Archive=1, so an unset value reads Presents.
''' </summary>
Public Enum SuppressionCalculEnum
    Presents
    Archive
End Enum
