''' <summary>
''' Declares an empty view model class with no members of its own.
''' </summary>
Public Class SaisieEnvironnementViewModel

End Class
