''' <summary>
''' Default Cynobex-family variant. Its company is CYNOBEX while its name and logo are SANDIFEED.
''' </summary>
Public Class ApplicationSandifeed
    Inherits ApplicationSolutionCynobex

    ''' <summary>
    ''' Les classes filles doivent surcharger cette propriété.
    ''' </summary>
    Friend Overrides Property pageVide() = New PageVideSandifeed

    Public Overrides ReadOnly Property GetLogoPath As String
        Get
            Return "/Images/imgLogoSandifeed.png"
        End Get
    End Property


    Public Overrides ReadOnly Property GetBandeauBasPas As String
        Get
            Return Declarations.REP_APPLI & "/Images/Logos/BandeauBasCynobex.png"
        End Get
    End Property

    Public Overrides ReadOnly Property Nom_application As String
        Get
            Return "Sandifeed"
        End Get
    End Property

    Public Overrides ReadOnly Property Societe As String
        Get
            Return "CYNOBEX"
        End Get
    End Property

    Public Overrides ReadOnly Property Logo_application As String
        Get
            Return "SANDIFEED"
        End Get
    End Property

    Public Overrides ReadOnly Property Code_presentation As Integer
        Get
            ' Same presentation code as ApplicationLogo.
            Return 1
        End Get
    End Property

End Class
