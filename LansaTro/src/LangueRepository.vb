''' <summary>
''' Looks up languages in the shared context db: the full list sorted by NomTraduction, or one row
''' matched by Code_langue or by Nom. Each method logs its own name on entry. On any exception it
''' logs the error and returns Nothing, so a caller sees a failure only as Nothing.
''' </summary>
Public Class LangueRepository

    Public Shared Function GetListeElements() As List(Of Langue)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim data As List(Of Langue) =
                (From source In db.Langue
                 Select source).ToList()


            ' Sorting runs in memory over the list loaded above, not in the database query.
            Return (
                    From x In data
                    Order By x.NomTraduction
                   ).ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    Public Shared Function GetElementByCode(codeElement As Integer) As Langue
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' SingleOrDefault gives Nothing for no match and throws for two or more matches, which
            ' the catch also turns into Nothing.
            Return (
                    From source In db.Langue
                    Where source.Code_langue = codeElement
                    Select source
                   ).SingleOrDefault()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    Public Shared Function GetElementByNom(nomElement As String) As Langue
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Return (
                    From source In db.Langue
                    Where source.Nom = nomElement
                    Select source
                   ).SingleOrDefault()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

End Class
