''' <summary>
''' Syvatro branding. Unlike the other Cynobex variants, it also overrides the IDEAL image and the
''' icon.
''' </summary>
Public Class ApplicationSyvatro
    Inherits ApplicationSolutionCynobex

    ''' <summary>
    ''' Les classes filles doivent surcharger cette propriété.
    ''' </summary>
    Friend Overrides Property pageVide() = New PageVideSyvatro

    ''' <summary>
    ''' The logo path is relative and has no Declarations.REP_APPLI prefix, unlike the banner, IDEAL
    ''' image and icon paths below.
    ''' </summary>
    Public Overrides ReadOnly Property GetLogoPath As String
        Get
            Return "/Images/SYVATRO.png"
        End Get
    End Property

    Public Overrides ReadOnly Property GetBandeauBasPas As String
        Get
            Return Declarations.REP_APPLI & "/Images/Logos/BandeauBasSyvatro.jpg"
        End Get
    End Property

    Public Overrides ReadOnly Property GetIdealSystem As String
        Get
            Return Declarations.REP_APPLI & "/Images/Logos/PIC_vigal_system.jpg"
        End Get
    End Property

    Public Overrides ReadOnly Property GetIcon As String
        Get
            Return Declarations.REP_APPLI & "/Images/AppIcons/Syvatro.ico"
        End Get
    End Property

    ''' <summary>
    ''' The inherited GetNomIcon builds on this name, so test builds show "Syvatro - Version de
    ''' test".
    ''' </summary>
    Public Overrides ReadOnly Property Nom_application As String
        Get
            Return "Syvatro"
        End Get
    End Property

    Public Overrides ReadOnly Property Societe As String
        Get
            Return "SYVATRO"
        End Get
    End Property

    Public Overrides ReadOnly Property Logo_application As String
        Get
            Return "SYVATRO"
        End Get
    End Property

    ''' <summary>
    ''' Presentation code 2 is used by no other variant in these files: the others use 1, 3, 4 and
    ''' 5.
    ''' </summary>
    Public Overrides ReadOnly Property Code_presentation As Integer
        Get
            Return 2
        End Get
    End Property
End Class
