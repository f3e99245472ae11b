''' <summary>
''' Reads TableDefinition rows from the shared Declarations.db context, either all of them or only
''' those of one table type. Both members log their entry and any exception through Logger. After an
''' error they return Nothing, so callers can tell a failure from an empty result.
''' </summary>
Public Class TableDefinitionRepository

    ''' <summary>
    ''' Récupération de tous les éléments de la table des éléments de la base JALVELIO
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetListeAllElements() As List(Of TableDefinition)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim listeReturn = (From item In Declarations.db.TableDefinition
                            Let tableDef_element = item
                                                 Select tableDef_element).ToList

            Return listeReturn

        Catch e As Exception
            Logger.ErrorMessage(e, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    Public Shared Function RenvoieListeTables(ByVal codeTable As Integer) As List(Of TableDefinition)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try

            ' codeTable is matched against Type_table; a type with no rows yields an empty list
            ' rather than Nothing.
            Return (From item In Declarations.db.TableDefinition
                    Let element = item
                    Where element.Type_table = codeTable
                    Select element).ToList()

        Catch e As Exception
            Logger.ErrorMessage(e, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function
End Class
