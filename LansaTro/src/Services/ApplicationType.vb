Namespace Services
Public Enum ApplicationType As Integer
    ''' <summary>
    ''' Starts at 1, so Renommer is 2 and zero matches neither type.
    ''' </summary>
    Sandifeed = 1
    Renommer
    ''' <summary>The main application under the name its launcher and installer use.</summary>
    Caltalin = Sandifeed
End Enum
End Namespace
