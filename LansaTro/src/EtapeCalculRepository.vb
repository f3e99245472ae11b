''' <summary>
''' Looks up EtapeCalcul rows in the shared db context by Code_etape_calcul, by Numero, or by a
''' fixed set of Numero values. Each query catches any exception, logs it with the current method,
''' and returns Nothing or an empty list. SingleOrDefault gives Nothing when no row matches and
''' throws when several match, which the catch then logs.
''' </summary>
Public Class EtapeCalculRepository

    Public Shared Function GetElementByCode(ByVal codeEtape As Integer)

        Try
            Return (From et In db.EtapeCalcul
                          Where et.Code_etape_calcul = codeEtape
                          Select (et)).SingleOrDefault()
        Catch ex As Exception
            Logger.ErrorMessage(ex,System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try

    End Function

    Public Shared Function GetElementByNumero(ByVal codeNumero As Integer) As LansaTro.EtapeCalcul

        Try
            Return (From et In db.EtapeCalcul
                          Where et.Numero = codeNumero
                          Select (et)).SingleOrDefault()
        Catch ex As Exception
            Logger.ErrorMessage(ex,System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Get the list of Etapes with a numero different from 3. Also we don't take the
    ''' expedition for the moment.
    ''' </summary>
    Public Shared Function GetListeEtapesJalvelio() As List(Of EtapeCalcul)
        Try
            ' Keeps numeros 1, 2, 4 and 4.5 only; because of 4.5 the array literal is inferred as
            ' Double, so Numero is compared as a Double.
            Return (From source In db.EtapeCalcul
                    Where ({1, 2, 4, 4.5}.Contains(source.Numero))
                    Select source).ToList()
        Catch ex As Exception
            Logger.ErrorMessage(ex,System.Reflection.MethodBase.GetCurrentMethod())
            Return New List(Of EtapeCalcul)
        End Try
    End Function

End Class
