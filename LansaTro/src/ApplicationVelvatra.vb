''' <summary>
''' Velvatra branding on the shared Cynobex base. Only names, images and presentation code differ.
''' </summary>
Public Class ApplicationVelvatra
    Inherits ApplicationSolutionCynobex

    ''' <summary>
    ''' Les classes filles doivent surcharger cette propriété.
    ''' </summary>
    Friend Overrides Property pageVide() = New PageVideVelvatra

    Public Overrides ReadOnly Property GetLogoPath As String
        Get
            ' Unlike the banner path, this one is not prefixed with REP_APPLI.
            Return "/Images/özlem.jpg"
        End Get
    End Property

    Public Overrides ReadOnly Property GetBandeauBasPas As String
        Get
            Return Declarations.REP_APPLI & "/Images/Logos/pimgpsh_fullsize_distr.jpg"
        End Get
    End Property

    Public Overrides ReadOnly Property Nom_application As String
        Get
            Return "Velvatra"
        End Get
    End Property

    Public Overrides ReadOnly Property Societe As String
        Get
            Return "VELVATRA"
        End Get
    End Property

    Public Overrides ReadOnly Property Logo_application As String
        Get
            Return "VELVATRA"
        End Get
    End Property

    Public Overrides ReadOnly Property Code_presentation As Integer
        Get
            ' Each variant shown uses a distinct presentation code except for the two that return
            ' 1.
            Return 3
        End Get
    End Property
End Class
