''' <summary>
''' Classe dont héritent toutes les entités de l'application
''' </summary>
''' <remarks></remarks>
Public Class Entite

    ''' <summary>
    ''' Code defaults to 0 and Nom to Nothing until set; neither setter checks its value.
    ''' </summary>
    Private _code As Integer
    Private _nom As String
    Public Property Code() As Integer
        Get
            Return _code
        End Get
        Set(ByVal value As Integer)
            _code = value
        End Set
    End Property
    Public Property Nom() As String
        Get
            Return _nom
        End Get
        Set(ByVal value As String)
            _nom = value
        End Set
    End Property

End Class
