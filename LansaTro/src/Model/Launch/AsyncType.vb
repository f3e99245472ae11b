' Integer-backed kinds of async work, downloadPrerequis=0, downloadApp=1 and extractApp=2.
Namespace Model.Launch
Public Enum AsyncType As Integer
    downloadPrerequis
    downloadApp
    extractApp

End Enum
End Namespace
