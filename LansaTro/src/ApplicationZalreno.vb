''' <summary>
''' Lornenia edition that changes only the company name, the logo key and the presentation code (6).
''' Everything else comes from ApplicationSolutionLornenia.
''' </summary>
Public Class ApplicationZalreno
    Inherits ApplicationSolutionLornenia

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides ReadOnly Property Societe As String
        Get
            Return "ZALRENO"
        End Get
    End Property

    Public Overrides ReadOnly Property Logo_application As String
        Get
            Return "ZALRENO"
        End Get
    End Property

    Public Overrides ReadOnly Property Code_presentation As Integer
        Get
            Return 6
        End Get
    End Property
End Class
