Public Class Patch57
    Inherits PatchCommun

    Public Overrides Function GetNumeroPatch() As Integer
        Return 57
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Patch 57"
    End Function

    ' Nothing in the program tells what step 57 changes, so it applies nothing and is only recorded.
    Public Overrides Function AppliquerPatch() As Boolean
        Return True
    End Function
End Class
