' Holds what the Cynobex-family application variants share and leaves names, logo, banner and
' presentation code abstract for each subclass. Inherited members combine with overridden ones:
' GetNomIcon reads the subclass's Nom_application, and RenvoiePageVide returns whatever the
' subclass puts in pageVide. ModifierCouleurs overwrites the generic brush keys with the Sandifeed
' brushes, so every subclass gets the same palette.
Imports System.Windows
Imports System.Windows.Media
Imports System.Runtime.CompilerServices

''' <summary>
''' Base for the Cynobex-family variants. It shares the INI file, user folder, application code 1,
''' icon, IDEAL image and colours, and sets Synchro to True. Each subclass supplies names, images
''' and presentation code.
''' </summary>
Public MustInherit Class ApplicationSolutionCynobex
    Implements IApplicationJalvelio

    ''' <summary>
    ''' Les classes filles doivent surcharger cette propriété.
    ''' </summary>
    Friend Overridable Property pageVide = New PageVide

    ''' <summary>
    ''' Returns the object held by pageVide. The base default is a PageVide, while Sandifeed,
    ''' Syvatro, Velvatra and Elvevan override pageVide with their own page, each created once per
    ''' instance by the property initializer.
    ''' </summary>
    Public Overridable ReadOnly Property RenvoiePageVide As IPageVide Implements IApplicationJalvelio.RenvoiePageVide
        Get
            Return pageVide
        End Get
    End Property

    Public Overridable ReadOnly Property Nom_fichier_ini As String Implements IApplicationJalvelio.Nom_fichier_ini
        Get
            Return "SANDIFEED.INI"
        End Get
    End Property

    ''' <summary>
    ''' Not overridable, so every variant shares one user folder name, with a separate name in test
    ''' builds.
    ''' </summary>
    Public ReadOnly Property Dossier_utilisateur As String Implements IApplicationJalvelio.Dossier_utilisateur
        Get
            If VERSION_TEST Then
                Return "SANDIEED_TEST"
            Else
                Return "SANDIFEED"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Nom_application is abstract, so the subclass's name is used here: ApplicationSyvatro in a
    ''' test build yields "Syvatro - Version de test".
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
    ''' Fixed at 1 for the whole family, while ApplicationIcownic returns 2.
    ''' </summary>
    Public ReadOnly Property Code_application As Integer Implements IApplicationJalvelio.Code_application
        Get
            Return 1
        End Get
    End Property

    Public ReadOnly Property Lornenia As Boolean Implements IApplicationJalvelio.Lornenia
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property Icownic As Boolean Implements IApplicationJalvelio.Icownic
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Overridable default: ApplicationSyvatro swaps the image and ApplicationLogo returns an empty
    ''' string.
    ''' </summary>
    Public Overridable ReadOnly Property GetIdealSystem As String Implements IApplicationJalvelio.GetIdealSystem
        Get
            Return Declarations.REP_APPLI & "/Images/Logos/IDEAL 02.jpg"
        End Get
    End Property

    Public Overridable ReadOnly Property GetIcon As String Implements IApplicationJalvelio.GetIcon
        Get
            Return Declarations.REP_APPLI & "/Images/AppIcons/Cynobex.ico"
        End Get
    End Property

    ''' <summary>
    ''' True for every subclass because it cannot be overridden, while ApplicationIcownic returns
    ''' False.
    ''' </summary>
    Public ReadOnly Property Synchro As Boolean Implements IApplicationJalvelio.Synchro
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Each concrete subclass must supply these six members. The Code_presentation values they use
    ''' are 1 for Sandifeed and ApplicationLogo, 2 for Syvatro, 3 for Velvatra and 4 for Elvevan.
    ''' </summary>
    Public MustOverride ReadOnly Property GetLogoPath As String Implements IApplicationJalvelio.GetLogoPath
    Public MustOverride ReadOnly Property GetBandeauBasPas As String Implements IApplicationJalvelio.GetBandeauBasPas
    Public MustOverride ReadOnly Property Logo_application As String Implements IApplicationJalvelio.Logo_application
    Public MustOverride ReadOnly Property Nom_application As String Implements IApplicationJalvelio.Nom_application
    Public MustOverride ReadOnly Property Societe As String Implements IApplicationJalvelio.Societe
    Public MustOverride ReadOnly Property Code_presentation As Integer Implements IApplicationJalvelio.Code_presentation

    ''' <summary>
    ''' Copies the Sandifeed brushes over the generic keys for all Cynobex variants. A missing key
    ''' is logged and the remaining assignments are skipped.
    ''' </summary>
    Public Sub ModifierCouleurs() Implements IApplicationJalvelio.ModifierCouleurs
        Try
            ' Assigning to Application.Current.Resources replaces or adds the entry, so elements
            ' that use these keys through DynamicResource pick up the Sandifeed brush, while
            ' StaticResource users keep their old one.
            Application.Current.Resources("MainColor") = CType(Application.Current.FindResource("MainColorSandifeed"), SolidColorBrush)
            Application.Current.Resources("BackgroundFonce") = CType(Application.Current.FindResource("BackgroundSandifeedFonce"), SolidColorBrush)
            Application.Current.Resources("BackgroundClair") = CType(Application.Current.FindResource("BackgroundSandifeedClair"), SolidColorBrush)
            Application.Current.Resources("Foreground") = CType(Application.Current.FindResource("ForegroundSandifeed"), SolidColorBrush)

            Application.Current.Resources("BackgroundTextApplication") = CType(Application.Current.FindResource("BackgroundTextApplicationSandifeed"), SolidColorBrush)
            Application.Current.Resources("ForegroundApplication") = CType(Application.Current.FindResource("ForegroundApplicationSandifeed"), SolidColorBrush)
            Application.Current.Resources("BorderApplication") = CType(Application.Current.FindResource("BorderApplicationSandifeed"), SolidColorBrush)
            Application.Current.Resources("BorderPressedApplication") = CType(Application.Current.FindResource("BorderPressedApplicationSandifeed"), SolidColorBrush)
        Catch ex As Exception
            GestionApplication.EcritLog(ex.ToString)
        End Try

    End Sub

End Class
