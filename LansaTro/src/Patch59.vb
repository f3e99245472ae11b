''' <summary>
''' Sets code_marque to 0 on every produit row whose code_marque is 3, returning True on success, or
''' logging the exception and returning False.
''' </summary>
Public Class Patch59
    Inherits PatchCommun

    Public Overrides Function GetNumeroPatch() As Integer
        Return 59
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Suppression de marque JALLATOR"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean
		Try

			'##########################################################
			'# Suppression de marque JALLATOR
			'##########################################################
			Call myBaseConnector.LanceRequete("update produit set code_marque = 0 where code_marque = 3")

			Return True
		Catch ex As Exception
			' The error is logged and turned into False rather than rethrown.
			Call Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
			Return False
		End Try
    End Function

End Class
