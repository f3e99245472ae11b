' Renommer's own Declarations: only the flag that the linked HttpUploader reads. The updater never
' sets it, so the Mode field is not sent.
Public Module Declarations
    Public DEVELOPPEUR As Boolean
End Module
