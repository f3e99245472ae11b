''' <summary>
''' Declares an empty class body, with no fields, methods or event handlers of its own.
''' </summary>
Public Class BaseParametrage


End Class
