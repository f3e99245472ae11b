''' <summary>
''' Base class of the Lornenia editions. Lornenia is always True, which switches the update archive
''' and date file names. Subclasses can override only Societe, Logo_application, Code_presentation
''' and Nom_fichier_ini; Nom_application stays "Lornenia" for every edition.
''' </summary>
Public Class ApplicationSolutionLornenia
    Implements IApplicationJalvelio

    ''' <summary>
    ''' Lornenia is not Overridable, so every edition derived from this class reports True. Code
    ''' that reads IApplicationJalvelio.Lornenia, such as TypeMAJCrypteProduction and
    ''' VerifierMAJImagesRegionaux, then picks the "_lornenia" archive and date file names.
    ''' </summary>
    Public ReadOnly Property Lornenia As Boolean Implements IApplicationJalvelio.Lornenia
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Icownic is not Overridable, so every edition derived from this class reports False.
    ''' </summary>
    Public ReadOnly Property Icownic As Boolean Implements IApplicationJalvelio.Icownic
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' This is the cache shared by RenvoiePageVide and RenvoiePageVideReadOnly. It stays Nothing
    ''' until one of them is first read.
    ''' </summary>
    Private _pageVide As IPageVide
    ''' <summary>
    ''' Reading this property also activates the Lornenia main menu. Use RenvoiePageVideReadOnly to
    ''' get the page without that side effect.
    ''' </summary>
    Public ReadOnly Property RenvoiePageVide As IPageVide Implements IApplicationJalvelio.RenvoiePageVide
        Get
            ' The menu is activated on every read, before the page is returned, even when the
            ' cached page already exists.
            MenuLorneniaView.Instance.ActiverMainMenu()
            Return RenvoiePageVideReadOnly
        End Get
    End Property

    Public ReadOnly Property RenvoiePageVideReadOnly As IPageVide
        Get
            ' The first read creates the PageVideLornenia. Later reads return that same object.
            If IsNothing(_pageVide) Then
                _pageVide = New PageVideLornenia
            End If
            Return _pageVide
        End Get
    End Property

    Public ReadOnly Property GetLogoPath As String Implements IApplicationJalvelio.GetLogoPath
        Get
            ' This path has no Declarations.REP_APPLI prefix, unlike the banner, ideal-system and
            ' icon paths below.
            Return "/Images/Lornenia/logo LORNENIA-vdef.png"
        End Get
    End Property

    Public ReadOnly Property GetBandeauBasPas As String Implements IApplicationJalvelio.GetBandeauBasPas
        Get
            Return Declarations.REP_APPLI & "/Images/Lornenia/bandeau fin.png"
        End Get
    End Property

    Public ReadOnly Property GetIdealSystem As String Implements IApplicationJalvelio.GetIdealSystem
        Get
            Return Declarations.REP_APPLI & "/Images/Logos/IDEAL 02.jpg"
        End Get
    End Property

    Public ReadOnly Property GetNomIcon As String Implements IApplicationJalvelio.GetNomIcon
        Get
            Dim nomIcon As String
            ' In a test build this gives "Lornenia - Version de test".
            If Declarations.VERSION_TEST = True Then
                ' Nom_application is not Overridable, so the icon name is the same for every
                ' edition derived from this class.
                nomIcon = Nom_application & " - Version de test"
            Else
                nomIcon = Nom_application
            End If

            Return nomIcon
        End Get
    End Property

    Public ReadOnly Property Dossier_utilisateur As String Implements IApplicationJalvelio.Dossier_utilisateur
        Get
            Dim dossierUtilisateur As String

            ' Test builds use their own user folder name, LORNENIA_TEST.
            If Declarations.VERSION_TEST Then
                dossierUtilisateur = "LORNENIA_TEST"
            Else
                dossierUtilisateur = "LORNENIA"
            End If

            Return dossierUtilisateur
        End Get
    End Property

    ''' <summary>
    ''' Subclasses may override this property to read a different INI file name.
    ''' </summary>
    Public Overridable ReadOnly Property Nom_fichier_ini As String Implements IApplicationJalvelio.Nom_fichier_ini
        Get
            Return "LORNENIA.INI"
        End Get
    End Property

    Public ReadOnly Property Code_application As Integer Implements IApplicationJalvelio.Code_application
        Get
            ' Code_application has no Overridable modifier, so every Lornenia edition reports
            ' application code 2.
            Return 2
        End Get
    End Property

    ''' <summary>
    ''' This property has no Implements clause, so it is reachable only through this class type. It
    ''' returns 5 even when a subclass overrides Code_presentation, as ApplicationZalreno does with
    ''' 6.
    ''' </summary>
    Public ReadOnly Property Code_presentation_parent As Integer
        Get
            Return 5
        End Get
    End Property

    Public ReadOnly Property GetIcon As String Implements IApplicationJalvelio.GetIcon
        Get
            Return Declarations.REP_APPLI & "/Images/AppIcons/Lornenia.ico"
        End Get
    End Property

    Public ReadOnly Property Nom_application As String Implements IApplicationJalvelio.Nom_application
        Get
            Return "Lornenia"
        End Get
    End Property

    Public Overridable ReadOnly Property Societe As String Implements IApplicationJalvelio.Societe
        Get
            Return "LORNENIA"
        End Get
    End Property

    Public Overridable ReadOnly Property Logo_application As String Implements IApplicationJalvelio.Logo_application
        Get
            Return "LORNENIA"
        End Get
    End Property

    Public ReadOnly Property Synchro As Boolean Implements IApplicationJalvelio.Synchro
        Get
            ' Synchro is fixed at False for every edition derived from this class.
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property Code_presentation As Integer Implements IApplicationJalvelio.Code_presentation
        Get
            Return 5
        End Get
    End Property

    ''' <summary>
    ''' Replaces application-wide brush keys with their Lornenia variants, in this order. Only
    ''' controls that use DynamicResource pick up the new brushes.
    ''' </summary>
    Public Sub ModifierCouleurs() Implements IApplicationJalvelio.ModifierCouleurs
        ' FindResource throws when a key is missing. Keys assigned before the failing line keep
        ' their Lornenia brush, and the keys after it stay unchanged.
        Try
            System.Windows.Application.Current.Resources("MainColor") = CType(System.Windows.Application.Current.FindResource("MainColorLornenia"), System.Windows.Media.SolidColorBrush)
            System.Windows.Application.Current.Resources("BackgroundFonce") = CType(System.Windows.Application.Current.FindResource("BackgroundLorneniaFonce"), System.Windows.Media.SolidColorBrush)
            System.Windows.Application.Current.Resources("BackgroundClair") = CType(System.Windows.Application.Current.FindResource("BackgroundLorneniaClair"), System.Windows.Media.SolidColorBrush)
            System.Windows.Application.Current.Resources("Foreground") = CType(System.Windows.Application.Current.FindResource("ForegroundLornenia"), System.Windows.Media.SolidColorBrush)
            System.Windows.Application.Current.Resources("BackgroundTextApplication") = CType(System.Windows.Application.Current.FindResource("BackgroundTextApplicationLornenia"), System.Windows.Media.SolidColorBrush)
            System.Windows.Application.Current.Resources("ForegroundApplication") = CType(System.Windows.Application.Current.FindResource("ForegroundApplicationLornenia"), System.Windows.Media.SolidColorBrush)
            System.Windows.Application.Current.Resources("BorderApplication") = CType(System.Windows.Application.Current.FindResource("BorderApplicationLornenia"), System.Windows.Media.SolidColorBrush)
            System.Windows.Application.Current.Resources("BorderPressedApplication") = CType(System.Windows.Application.Current.FindResource("BorderPressedApplicationLornenia"), System.Windows.Media.SolidColorBrush)
        Catch ex As Exception
            ' The exception is only logged and not rethrown, so the caller cannot tell whether all
            ' eight brushes were replaced.
            GestionApplication.EcritLog(ex.ToString)
        End Try

    End Sub
End Class
