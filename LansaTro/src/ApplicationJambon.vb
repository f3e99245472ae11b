''' <summary>
''' Branded variant that only overrides identity values and the empty page; everything else is
''' inherited from ApplicationSolutionCynobex.
''' </summary>
Public Class ApplicationJambon
    Inherits ApplicationSolutionCynobex

    ''' <summary>
    ''' Cached empty page, which stays Nothing until RenvoiePageVide is first read.
    ''' </summary>
    Dim _pageVide As IPageVide

    Public Overrides ReadOnly Property RenvoiePageVide As IPageVide

        Get
            ' The first read builds a PageVideJambon, and later reads return that same instance,
            ' so every caller of this application object shares one empty page.
            If IsNothing(_pageVide) Then
                _pageVide = New PageVideJambon
            End If
            Return _pageVide
        End Get
    End Property


    Public Overrides ReadOnly Property GetLogoPath As String
        Get
            ' Returned as a root-relative path with no prefix, unlike GetBandeauBasPas below,
            ' which prepends REP_APPLI; keep that difference when changing either path.
            Return "/Images/Logos/Jambon.jpg"
        End Get
    End Property

    Public Overrides ReadOnly Property GetBandeauBasPas As String
        Get
            Return REP_APPLI & "/Images/Logos/BandeauJambon.png"
        End Get
    End Property

    Public Overrides ReadOnly Property Nom_application As String
        Get
            Return "Jambon"
        End Get
    End Property

    Public Overrides ReadOnly Property Societe As String
        Get
            Return "JAMBON"
        End Get
    End Property


    Public Overrides ReadOnly Property Logo_application As String
        Get
            Return "JAMBON"
        End Get
    End Property

    Public Overrides ReadOnly Property Code_presentation As Integer
        Get
            Return 9
        End Get
    End Property

End Class
