' Gives the mix count limit: 6 under Icownic, otherwise 3.
Namespace Evremex.Model
Public Class ConfigMineral

    Public Shared Function MaxMixes() As Integer
        Return If(Declarations.GestionInterfaces.ApplicationJalveLio.Icownic, 6, 3)
    End Function

End Class
End Namespace
