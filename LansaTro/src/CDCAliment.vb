Public Class CDCAliment
    Implements IGestionCDC

    ''' <summary>
    ''' Pas encore utile
    ''' </summary>
    ''' <returns></returns>
    Public Function Disponible() As Boolean Implements IGestionCDC.Disponible
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Always False, so the check in VerificationTables never runs.
        Return False
    End Function

    ''' <summary>
    ''' Lors de la première connexion à la base locale l'application doit vérifier que les tables propres à ce CDC existent.
    ''' </summary>
    Public Sub VerificationTables() Implements IGestionCDC.VerificationTables
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            If Disponible() = True Then
            End If
        Catch ex As Exception

        End Try

    End Sub

End Class
