' Opens a SQL Server connection with the given connection string when the object is built.
' CloseConnection later releases both the connection and the command.
Imports System.Data.Sql
Imports System.Data.SqlClient

Public Class SqlConnector
    Implements IConnector

    Private _cnn As SqlConnection
    Private _cmd As SqlCommand

    ''' <summary>
    ''' The connection opens immediately, so New throws if the server cannot be reached.
    ''' </summary>
    Public Sub New(ByVal connectionString As String)
        _cnn = New SqlConnection(connectionString)
        _cnn.Open()
        _cmd = New SqlCommand
        _cmd.Connection = _cnn
    End Sub

    Public Sub LanceRequete(ByVal requete As String) Implements IConnector.LanceRequete
        Throw New NotImplementedException
    End Sub

    Public Function IsLigneExists(ByVal requete As String) As Boolean Implements IConnector.IsLigneExists
        Throw New NotImplementedException
    End Function

    Public Function GetAllLignes(ByVal requete As String) As IList Implements IConnector.GetAllLignes
        Throw New NotImplementedException
    End Function

    Public Sub CloseConnection() Implements IConnector.CloseConnection
        _cmd = Nothing
        ' After the first call both fields are Nothing, so further calls do nothing more.
        If ( _
      Not IsNothing(_cnn) _
      ) Then
            _cnn.Close()
            _cnn = Nothing
        End If
    End Sub
End Class
