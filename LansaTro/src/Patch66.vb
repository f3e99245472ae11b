''' <summary>
''' Patch 66, named "Valeur des nutriments mini", whose AppliquerPatch returns True without doing
''' any other work.
''' </summary>
Public Class Patch66
    Inherits PatchCommun

    Public Sub New()

    End Sub

    Public Overrides Function GetNumeroPatch() As Integer
        GetNumeroPatch = 66
    End Function

    Public Overrides Function GetNomPatch() As String
        GetNomPatch = "Valeur des nutriments mini"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        Try

            Return True


        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return False

        End Try

    End Function
End Class
