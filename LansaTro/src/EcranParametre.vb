''' <summary>
''' Frame of a parametrage screen: holds the screen's content and takes the EcranParametre style.
''' </summary>
Public Class EcranParametre
    Inherits ContentControl
End Class
