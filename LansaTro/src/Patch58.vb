''' <summary>
''' Rewrites code_niveau in the calcul table, moving each code from 36 to 48 onto a lower code with
''' one UPDATE per value. It returns True when all statements succeed, or logs the exception and
''' returns False; statements sent before a failure have already run.
''' </summary>
Public Class Patch58
    Inherits PatchCommun

    Public Overrides Function GetNumeroPatch() As Integer
        Return 58
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Passage des niveaux robots vers ML"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        Try

			'##########################################################
			'# Passage des niveaux robots vers ML
			'##########################################################
			Call myBaseConnector.LanceRequete("update calcul set code_niveau = 24 where code_niveau = 36")
			' Every target code (6 to 27) is below every source code (36 to 48), so a row changed
			' by one statement can never match a later one: a row at 36 becomes 24, and no
			' statement looks for 24, so the order of the statements does not matter.
			Call myBaseConnector.LanceRequete("update calcul set code_niveau = 25 where code_niveau = 37")
			Call myBaseConnector.LanceRequete("update calcul set code_niveau = 26 where code_niveau = 38")
			Call myBaseConnector.LanceRequete("update calcul set code_niveau = 27 where code_niveau = 39")
			Call myBaseConnector.LanceRequete("update calcul set code_niveau = 19 where code_niveau = 40")
			Call myBaseConnector.LanceRequete("update calcul set code_niveau = 18 where code_niveau = 41")
			Call myBaseConnector.LanceRequete("update calcul set code_niveau = 17 where code_niveau = 42")
			Call myBaseConnector.LanceRequete("update calcul set code_niveau = 11 where code_niveau = 43")
			Call myBaseConnector.LanceRequete("update calcul set code_niveau = 10 where code_niveau = 44")
			Call myBaseConnector.LanceRequete("update calcul set code_niveau = 9 where code_niveau = 45")
			Call myBaseConnector.LanceRequete("update calcul set code_niveau = 8 where code_niveau = 46")
			Call myBaseConnector.LanceRequete("update calcul set code_niveau = 7 where code_niveau = 47")
			Call myBaseConnector.LanceRequete("update calcul set code_niveau = 6 where code_niveau = 48")

			Return True
        Catch ex As Exception
            Call Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try
    End Function

End Class
