Imports System

''' <summary>
''' Elvevan branding on the shared Cynobex base. Only names, images and presentation code differ;
''' the INI file, folder, icon and colours are inherited.
''' </summary>
Public Class ApplicationElvevan
    Inherits ApplicationSolutionCynobex

    ''' <summary>
    ''' Les classes filles doivent surcharger cette propriété.
    ''' </summary>
    Friend Overrides Property pageVide() = New PageVideElvevan
    Public Overrides ReadOnly Property GetLogoPath As String
        Get
            ' Unlike the banner path, this one is not prefixed with REP_APPLI.
            Return "/Images/Elvevan.jpg"
        End Get
    End Property

    Public Overrides ReadOnly Property GetBandeauBasPas As String
        Get
            Return Declarations.REP_APPLI & "/Images/Logos/Elvevan_bandeau.jpg"
        End Get
    End Property

    Public Overrides ReadOnly Property Nom_application As String
        Get
            Return "Elvevan"
        End Get
    End Property

    Public Overrides ReadOnly Property Societe As String
        Get
            Return "ELVEVAN"
        End Get
    End Property

    Public Overrides ReadOnly Property Logo_application As String
        Get
            Return "ELVEVAN"
        End Get
    End Property

    Public Overrides ReadOnly Property Code_presentation As Integer
        Get
            ' Sandifeed and ApplicationLogo both return 1; each other variant shown has its own
            ' value.
            Return 4
        End Get
    End Property
End Class
