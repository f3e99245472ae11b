''' <summary>
''' Declares no members and neither inherits nor implements anything.
''' </summary>
Public Class MethodeCalculMinerauxStandard


End Class
