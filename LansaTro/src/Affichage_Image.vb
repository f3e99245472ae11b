''' <summary>
''' Image showing the picture that DisplayPath names among the program's resources, as
''' "Images/UI/add.png" on the add button of Param_Pays.
''' </summary>
Public Class Affichage_Image
    Inherits Image

    Private _displayPath As String

    Public Property DisplayPath As String
        Get
            Return _displayPath
        End Get
        Set(value As String)
            _displayPath = value
            Source = New Imaging.BitmapImage(New Uri("pack://application:,,,/" & value, UriKind.Absolute))
        End Set
    End Property
End Class
