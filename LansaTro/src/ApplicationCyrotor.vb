''' <summary>
''' Cyrotor edition built on the Cynobex solution. It keeps Sandifeed as the application name and
''' uses presentation code 7.
''' </summary>
Public Class ApplicationCyrotor
    Inherits ApplicationSolutionCynobex

    Private _pageVide As IPageVide
    Public Sub New()
        MyBase.New()
    End Sub

    Overrides ReadOnly Property RenvoiePageVide As IPageVide
        Get
            ' The empty page is created on the first read and reused afterwards.
            If IsNothing(_pageVide) Then
                _pageVide = New PageVideCyrotor
            End If
            Return _pageVide
        End Get
    End Property

    Public Overrides ReadOnly Property Societe As String
        Get
            Return "CYROTOR"
        End Get
    End Property

    Public Overrides ReadOnly Property Logo_application As String
        Get
            Return "CYROTOR"
        End Get
    End Property

    Public Overrides ReadOnly Property Code_presentation As Integer
        Get
            Return 7

        End Get
    End Property

    Public Overrides ReadOnly Property GetLogoPath As String
        Get
            Return "/Images/Logos/logoCyrotor.png"
        End Get
    End Property

    Overrides ReadOnly Property GetBandeauBasPas As String
        Get
            ' The bottom banner is the Cynobex file, while the logo is Cyrotor's own.
            Return Declarations.REP_APPLI & "/Images/Logos/BandeauBasCynobex.png"
        End Get
    End Property

    Public Overrides ReadOnly Property Nom_application As String
        Get
            Return "Sandifeed"
        End Get
    End Property
End Class
