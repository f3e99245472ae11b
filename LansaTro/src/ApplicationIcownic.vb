' Describes the Icownic application to the rest of the program through IApplicationJalvelio
' without the shared Cynobex base, so every member is defined here, including the INI file name,
' user folder, icon and colours. Most members return fixed strings or codes. GetNomIcon and
' Dossier_utilisateur switch on the VERSION_TEST flag. Reading RenvoiePageVide also activates the
' Icownic main menu before it returns the start page. ModifierCouleurs repoints the
' application-wide brush keys at the Icownic brushes.
Imports System.Windows
Imports System.Windows.Media

''' <summary>
''' Stand-alone variant that implements the interface directly instead of inheriting
''' ApplicationSolutionCynobex. It has its own icon, user folder, INI file and colours, application
''' code 2, and Synchro False.
''' </summary>
Public Class ApplicationIcownic
    Implements IApplicationJalvelio
    ''' <summary>
    ''' Created once per instance and declared without a type, so RenvoiePageVide hands back the
    ''' same page object on every read.
    ''' </summary>
    Private _pageVide = New PageVideIcownic

    Public ReadOnly Property Lornenia As Boolean Implements IApplicationJalvelio.Lornenia
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property Icownic As Boolean Implements IApplicationJalvelio.Icownic
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property RenvoiePageVide As IPageVide Implements IApplicationJalvelio.RenvoiePageVide
        Get
            ' Reading this property has a side effect: each read fetches MenuIcownicView.Instance
            ' and calls ActiverMainMenu before the page held in _pageVide is returned.
            Dim menu = MenuIcownicView.Instance
            menu.ActiverMainMenu()
            Return _pageVide
        End Get
    End Property

    Public ReadOnly Property GetLogoPath As String Implements IApplicationJalvelio.GetLogoPath
        Get
            Return "/Images/Icownic/logo ICOWNIC-vdef.png"
        End Get
    End Property

    Public ReadOnly Property GetBandeauBasPas As String Implements IApplicationJalvelio.GetBandeauBasPas
        Get
            Return Declarations.REP_APPLI & "/Images/Icownic/bandeau fin.png"
        End Get
    End Property

    Public ReadOnly Property GetIdealSystem As String Implements IApplicationJalvelio.GetIdealSystem
        Get
            Return Declarations.REP_APPLI & "/Images/Logos/IDEAL 02.jpg"
        End Get
    End Property


    ''' <summary>
    ''' Builds the display name from Nom_application: with VERSION_TEST set the result is "Icownic -
    ''' Version de test", otherwise "Icownic".
    ''' </summary>
    Public ReadOnly Property GetNomIcon As String Implements IApplicationJalvelio.GetNomIcon
        Get
            If VERSION_TEST Then
                Return Me.Nom_application & " - Version de test"
            Else
                Return Me.Nom_application
            End If
        End Get
    End Property

    ''' <summary>
    ''' Test builds use their own folder name, ICOWNIC_TEST, so their user data stays apart from the
    ''' ICOWNIC folder of normal builds.
    ''' </summary>
    Public ReadOnly Property Dossier_utilisateur As String Implements IApplicationJalvelio.Dossier_utilisateur
        Get
            If VERSION_TEST Then
                Return "ICOWNIC_TEST"
            Else
                Return "ICOWNIC"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Overridable, unlike most members here, so a subclass can point to another INI file.
    ''' </summary>
    Public Overridable ReadOnly Property Nom_fichier_ini As String Implements IApplicationJalvelio.Nom_fichier_ini
        Get
            Return "ICOWNIC.INI"
        End Get
    End Property

    ''' <summary>
    ''' Application code 2, where every ApplicationSolutionCynobex variant returns 1, so the two
    ''' families differ by this value.
    ''' </summary>
    Public ReadOnly Property Code_application As Integer Implements IApplicationJalvelio.Code_application
        Get
            Return 2
        End Get
    End Property

    Public ReadOnly Property GetIcon As String Implements IApplicationJalvelio.GetIcon
        Get
            Return Declarations.REP_APPLI & "/Images/AppIcons/Icownic.ico"
        End Get
    End Property

    Public ReadOnly Property Nom_application As String Implements IApplicationJalvelio.Nom_application
        Get
            Return "Icownic"
        End Get
    End Property

    Public ReadOnly Property Societe As String Implements IApplicationJalvelio.Societe
        Get
            Return "ICOWNIC"
        End Get
    End Property

    Public ReadOnly Property Logo_application As String Implements IApplicationJalvelio.Logo_application
        Get
            Return "ICOWNIC"
        End Get
    End Property

    ''' <summary>
    ''' False here, while every ApplicationSolutionCynobex variant returns True because that base
    ''' property cannot be overridden.
    ''' </summary>
    Public ReadOnly Property Synchro As Boolean Implements IApplicationJalvelio.Synchro
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property Code_presentation As Integer Implements IApplicationJalvelio.Code_presentation
        Get
            Return 5
        End Get
    End Property

    ''' <summary>
    ''' Each assignment replaces a generic key in the application resources with the matching
    ''' Icownic brush. If FindResource finds no such key it throws, the remaining assignments are
    ''' skipped and the exception text is logged, and keys assigned earlier stay switched.
    ''' </summary>
    Public Sub ModifierCouleurs() Implements IApplicationJalvelio.ModifierCouleurs
        Try
            ' Replacing the dictionary entry updates elements bound with DynamicResource, while
            ' StaticResource references keep the brush they resolved earlier.
            Application.Current.Resources("MainColor") = CType(Application.Current.FindResource("MainColorIcownic"), SolidColorBrush)
            Application.Current.Resources("BackgroundFonce") = CType(Application.Current.FindResource("BackgroundIcownicFonce"), SolidColorBrush)
            Application.Current.Resources("BackgroundClair") = CType(Application.Current.FindResource("BackgroundIcownicClair"), SolidColorBrush)
            Application.Current.Resources("Foreground") = CType(Application.Current.FindResource("ForegroundIcownic"), SolidColorBrush)

            Application.Current.Resources("BackgroundTextApplication") = CType(Application.Current.FindResource("BackgroundTextApplicationIcownic"), SolidColorBrush)
            Application.Current.Resources("ForegroundApplication") = CType(Application.Current.FindResource("ForegroundApplicationIcownic"), SolidColorBrush)
            Application.Current.Resources("BorderApplication") = CType(Application.Current.FindResource("BorderApplicationIcownic"), SolidColorBrush)
            Application.Current.Resources("BorderPressedApplication") = CType(Application.Current.FindResource("BorderPressedApplicationIcownic"), SolidColorBrush)
        Catch ex As Exception
            GestionApplication.EcritLog(ex.ToString)
        End Try

    End Sub

End Class
