''' <summary>
''' Declares an empty model class with no members or behaviour of its own.
''' </summary>
Public Class CDCHorsCalculModel

End Class
