Option Strict On
Public Structure SECURITY_ATTRIBUTES

    ''' <summary>
    ''' Dim fields in a Structure are public; a second structure with this name exists in
    ''' LansaTro.Services.
    ''' </summary>
    Dim nLength As System.Int64
    Dim lpSecurityDescriptor As System.Int64
    Dim bInheritHandle As System.Boolean
End Structure
