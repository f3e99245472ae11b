''' <summary>
''' Looks up one calculation option by code and returns Nothing when no row matches, or when the
''' query raises because several rows share that code.
''' </summary>
Public Class OptionCalculRepository

    Public Shared Function GetElementByCode(ByVal codeOptionCalcul As Integer) As OptionCalcul

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Return (From source In db.OptionCalcul Where source.Code_option_calcul = codeOptionCalcul).SingleOrDefault
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

End Class
