''' <summary>
''' Declares an empty print class with no members of its own.
''' </summary>
Public Class ImpressionBesoinEnEau

End Class
