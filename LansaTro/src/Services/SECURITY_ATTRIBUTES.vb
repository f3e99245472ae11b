Namespace Services
Public Structure SECURITY_ATTRIBUTES

    ''' <summary>
    ''' Code inside LansaTro.Services resolves the unqualified name to this structure,
    ''' not the outer one.
    ''' </summary>
    Dim nLength As Long
    Dim lpSecurityDescriptor As Long
    Dim bInheritHandle As Boolean
End Structure
End Namespace
