''' <summary>
''' Tells whether a table name falls in a given category by looking up its type code in the table
''' definitions loaded from BaseViewModel.GetListeTables when the object is built. Each public
''' Est... check passes one or two codes to ValiderTableParCode and returns True if any of them
''' matches.
''' </summary>
Public Class EtatTable

    Private _listeTables As List(Of TableDefinition)

    Public Property ListeTables() As List(Of TableDefinition)
        Get
            Return _listeTables
        End Get
        Set(value As List(Of TableDefinition))
            _listeTables = value
        End Set
    End Property

    Sub New()
        _listeTables = BaseViewModel.GetListeTables
    End Sub

    ''' <summary>
    ''' Only the first definition whose Nom equals nom decides. If its Type_table differs, the
    ''' result is False even when a later entry with the same name has the right code. A name that
    ''' is not in the list also gives False.
    ''' </summary>
    Private Function ValiderTableParCode(nom As String, code As Integer) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        For Each mTable In ListeTables
            If mTable.Nom = nom Then
                If mTable.Type_table = code Then
                    Return True
                Else
                    Return False
                End If
            End If
        Next
        Return False
    End Function

    Public Function EstUneTableParametres(nom As String) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Two codes count as a parameter table, so the lookup may run twice; OrElse skips the
        ' second lookup when the first one matches.
        Return ValiderTableParCode(nom, 1) OrElse ValiderTableParCode(nom, 7)
    End Function

    Public Function EstUneTableNational(nom As String) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Return ValiderTableParCode(nom, 2)
    End Function

    Public Function EstUneTableRegional(nom As String) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Return ValiderTableParCode(nom, 3) OrElse ValiderTableParCode(nom, 8)
    End Function

    Public Function EstUneTableTechnicien(nom As String) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Return ValiderTableParCode(nom, 6)
    End Function

End Class
