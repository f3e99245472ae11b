''' <summary>
''' SAS Dalbevia edition built on the Cynobex solution. It keeps Sandifeed as the application name,
''' uses presentation code 8, and has its own logo and bottom banner.
''' </summary>
Public Class ApplicationSASDalbevia
    Inherits ApplicationSolutionCynobex

    Private _pageVide As IPageVide
    Public Sub New()
        MyBase.New()
    End Sub

    Overrides ReadOnly Property RenvoiePageVide As IPageVide
        Get
            ' The empty page is created on the first read and reused afterwards.
            If IsNothing(_pageVide) Then
                _pageVide = New PageVideSASDalbevia
            End If
            Return _pageVide
        End Get
    End Property

    Public Overrides ReadOnly Property Societe As String
        Get
            Return "SAS DALBEVIA"
        End Get
    End Property

    Public Overrides ReadOnly Property Logo_application As String
        Get
            Return "SAS DALBEVIA"
        End Get
    End Property

    Public Overrides ReadOnly Property Code_presentation As Integer
        Get
            Return 8

        End Get
    End Property

    Public Overrides ReadOnly Property GetLogoPath As String
        Get
            Return "/Images/Logos/logoSASDalbevia.png"
        End Get
    End Property

    Overrides ReadOnly Property GetBandeauBasPas As String
        Get
            ' The banner is a full path under REP_APPLI, whereas GetLogoPath returns a path
            ' starting at /Images.
            Return Declarations.REP_APPLI & "/Images/Logos/BandeauBasSASDalbevia.png"
        End Get
    End Property

    Public Overrides ReadOnly Property Nom_application As String
        Get
            Return "Sandifeed"
        End Get
    End Property
End Class
