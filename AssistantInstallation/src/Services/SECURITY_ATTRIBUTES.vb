' Groups a length, a security-descriptor field and a handle-inheritance flag into one structure.
Namespace Services
    Public Structure SECURITY_ATTRIBUTES
        Dim nLength As Long
        Dim lpSecurityDescriptor As Long
        Dim bInheritHandle As Boolean
    End Structure
End Namespace
