' Runs SQL Server CE queries over one connection that is opened as soon as the object is built.
' Every query reuses the same command object. Once CloseConnection has run, LanceRequete does
' nothing and GetAllLignes returns an empty list.
Imports System.Data.SqlServerCe

Public Class SqlCeConnector
    Implements IConnector

    Private _cnn As SqlCeConnection
    Private _cmd As SqlCeCommand

    ''' <summary>
    ''' The connection opens immediately, so a bad connection string or database file makes New
    ''' throw.
    ''' </summary>
    Public Sub New(ByVal connectionString As String)
        _cnn = New SqlCeConnection(connectionString)
        _cnn.Open()
        _cmd = New SqlCeCommand
        _cmd.Connection = _cnn
    End Sub

    Public Sub LanceRequete(ByVal requete As String) Implements IConnector.LanceRequete
        If ( _
           Not IsNothing(_cmd) _
           ) Then
            _cmd.CommandText = requete
            _cmd.ExecuteNonQuery()
        End If
    End Sub

    Public Function IsLigneExists(ByVal requete As String) As Boolean Implements IConnector.IsLigneExists
        Dim lst As IList
        lst = Me.GetAllLignes(requete)
        ' True as soon as the first row is seen, though GetAllLignes has already read every row.
        For Each l As Object In lst
            Return True
        Next
        Return False
    End Function

    Public Function GetAllLignes(ByVal requete As String) As IList Implements IConnector.GetAllLignes
        Dim lst As New List(Of Data.Common.DbDataRecord)
        If ( _
           Not IsNothing(_cmd) _
           ) Then
            _cmd.CommandText = requete
            Dim dr As SqlCeDataReader
            dr = _cmd.ExecuteReader()
            Try
                ' Enumerating the reader yields one DbDataRecord per row, and each one is
                ' collected.
                For Each r As Data.Common.DbDataRecord In dr
                    lst.Add(r)
                Next
            Finally
                ' Running in Finally releases the reader even when reading throws, so the shared
                ' command can run the next query.
                dr.Dispose()
                dr.Close()
                dr = Nothing
            End Try
        End If
        Return lst
    End Function

    Public Sub CloseConnection() Implements IConnector.CloseConnection
        _cmd.Dispose()
        _cmd = Nothing
        If ( _
      Not IsNothing(_cnn) _
      ) Then
            _cnn.Dispose()
            _cnn.Close()
            _cnn = Nothing
        End If
    End Sub
End Class
