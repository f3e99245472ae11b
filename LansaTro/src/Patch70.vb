''' <summary>
''' Patch 70, named for price calculation, changes no data: its AppliquerPatch returns True straight
''' away, and only an exception would be logged and turned into False.
''' </summary>
Public Class Patch70

    Inherits PatchCommun
    Public Overrides Function GetNumeroPatch() As Integer
        Return 70
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Calcul de prix"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean

        Try
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try

    End Function
End Class
