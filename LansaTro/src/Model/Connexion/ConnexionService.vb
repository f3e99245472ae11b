Imports System.Security.AccessControl

Namespace Model.Connexion
Public Class ConnexionService

    ''' <summary>
    ''' Checks only that a network connection exists on this machine, not that any particular server
    ''' answers.
    ''' </summary>
    Public Shared Function IsInternetAvailable() As Boolean
        Return My.Computer.Network.IsAvailable()
    End Function

    Public Shared Function IPConnect(ByVal hostName As String) As Boolean
        Return True
    End Function
End Class
End Namespace
