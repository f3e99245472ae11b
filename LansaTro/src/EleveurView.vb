''' <summary>
''' Empty class with no members or behaviour of its own.
''' </summary>
Public Class EleveurView

End Class
