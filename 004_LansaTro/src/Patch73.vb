Public Class Patch73

    Inherits PatchCommun
    Public Overrides Function GetNumeroPatch() As Integer
        Return 73
    End Function

    ''' <summary>
    ''' Only the number and name are overridden; applying uses PatchCommun's behaviour.
    ''' </summary>
    Public Overrides Function GetNomPatch() As String
        Return "Nettoyage des fichiers des produits"
    End Function

End Class
