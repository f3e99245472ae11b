' Declares the ConnexionManager class in the connection services namespace; it has no members.
Namespace Services.Connexion
    Public Class ConnexionManager

    End Class
End Namespace
