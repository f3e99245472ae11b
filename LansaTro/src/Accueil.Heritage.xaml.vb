Partial Class Accueil
    Inherits System.Windows.Window

End Class
