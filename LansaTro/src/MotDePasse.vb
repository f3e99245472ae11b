''' <summary>
''' The page of the "Mot de passe" menu. The code gives it no content and names no password it
''' would check, so it shows an empty page and grants nothing.
''' </summary>
Public Class MotDePasse
    Inherits System.Windows.Controls.Page
End Class
