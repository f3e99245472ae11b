''' <summary>Repository de la classe <see cref="Ingestibilite"/></summary>
Public Class IngestibiliteRepository
    ''' <summary>Renvoit un objet <see cref="Ingestibilite"/></summary>
    ''' <param name="codeIngestibilite">Code de l'objet recherché</param>
    ''' <returns>L'objet <see cref="Ingestibilite"/> dont le code est codeIngestibilite, null sinon</returns>
    Public Shared Function GetElementByCode(ByVal codeIngestibilite As Integer) As Ingestibilite
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim ingestibilite As Ingestibilite
        Try
            Using conn As New Basesandeasy()
                ' SingleOrDefault throws when two rows share the code. The Catch then returns
                ' Nothing, so Nothing covers no match, duplicate codes and connection errors
                ' alike.
                ingestibilite = (From source In conn.Ingestibilite
                                Where source.Code_ingestibilite = codeIngestibilite
                                Select source
                                Order By source.Nom).SingleOrDefault
            End Using
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            ingestibilite = Nothing
        End Try
        Return ingestibilite
    End Function
End Class
