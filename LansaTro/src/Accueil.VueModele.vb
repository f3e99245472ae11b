' Decides, from global role, connection and application flags, which entries of the home window's
' menus are shown, and holds the results as bindable Visibility and String properties. Rafraichit
' is the only method that writes them. It runs the flag tests in a fixed order, where some later
' tests overwrite values set earlier, and then rebuilds the Open submenu of the Accueil form it is
' given from the recent-bases list. Every setter calls OnPropertyChanged with its own property
' name. The three shared functions derive product-menu visibilities from the same flags and need
' no instance.
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Home-window view model. OnPropertyChanged comes from BaseModeleParametrage, and the menu state
''' lives in the fields below.
''' </summary>
Public Class AccueilView
    Inherits BaseModeleParametrage

    ''' <summary>
    ''' Each Visibility field starts at the enum's default value, which is Visible, so every menu
    ''' bound to these properties shows until Rafraichit first assigns it.
    ''' </summary>
    Private _traySandifeedVisibility As Visibility
    Private _administrateurVisibility As Visibility
    Private _mnuCreerBaseVisibility As Visibility
    Private _mnuRecupererBaseVisibility As Visibility
    Private _mnuAdminIcownicVisibility As Visibility
    Private _mnuEtatVersionsVisibility As Visibility
    Private _mnuAppuisVersionsVisibility As Visibility
    Private _mnuAssistanceVisibility As Visibility

    Private _mnuMajMondialVisibility As Visibility
    Private _mnuMajAppuisVisibility As Visibility
    Private _mnuDemandeCentralisationVisibility As Visibility

    Private _mnuArbrorescenceVisibility As Visibility
    Private _mnuMotDePasseVisibility As Visibility
    Private _mnuBasculeProdVisibility As Visibility

    Private _mnuMAJRegionVisibility As Visibility
    Private _mnuTechniciensVisibility As Visibility
    Private _mnuMAJNationalVisibility As Visibility

    Private _mnuProduitMondiauxVisibility As Visibility
    Private _mnuInetUserVisibility As Visibility
    Private _mnuInetUserFTPVisibility As Visibility

    Private _mnuCentralisationVisibility As Visibility
    Private _mnuTraductionVisibility As Visibility
    Private _mnuMelangeCarteVisibility As Visibility
    Private _mnuDeveloppeurVisibility As Visibility
    Private _mnuArchivageAutomatiqueVisibility As Visibility

    ''' <summary>
    ''' Rafraichit resets these four to Collapsed on every call before its nested Evremex tests, so
    ''' a value from an earlier call never survives.
    ''' </summary>
    Private _mnuEvremexUserVisibility As Visibility
    Private _mnuEvremexRegionVisibility As Visibility
    Private _mnuEvremexAdminVisibility As Visibility
    Private _mnuEvremexAdminRegionVisibility As Visibility

    ''' <summary>
    ''' The Sandifeed-only and Icownic-only fields are always set as opposites: one Visible and one
    ''' Collapsed, depending on the Icownic flag of the current application.
    ''' </summary>
    Private _mnuSandifeedOnlyVisibility As Visibility
    Private _mnuIcownicOnlyVisibility As Visibility
    Private _mnuNutrimentsVisibility As Visibility
    Private _mnuIcownicAdminOnlyVisibility As Visibility

    Private _mnuParametresIcownicVisibility As Visibility
    Private _mnuProduitsRegionauxVisibility As Visibility

    Private _mnuCDCVisibility As Visibility
    Private _mnuCDCRegionalVisibility As Visibility

    ''' <summary>
    ''' These are menu captions, not visibilities. They stay Nothing until Rafraichit picks the
    ''' label pair for Icownic or non-Icownic mode.
    ''' </summary>
    Private _mnuNomParametres As String
    Private _mnuNomOptions As String

    ''' <summary>
    ''' Every property below follows this pattern. The getter returns the backing field, and the
    ''' setter stores the value and passes the exact property name to OnPropertyChanged. If a
    ''' property is renamed without renaming the string, bindings by that name stop updating. There
    ''' is no equality check, so each assignment in Rafraichit notifies again even when the value is
    ''' unchanged.
    ''' </summary>
    Public Property TraySandifeedVisibility() As Visibility
        Get
            Return _traySandifeedVisibility
        End Get
        Set(value As Visibility)
            _traySandifeedVisibility = value
            OnPropertyChanged("TraySandifeedVisibility")
        End Set
    End Property

    Public Property AdministrateurVisibility() As Visibility
        Get
            Return _administrateurVisibility
        End Get
        Set(value As Visibility)
            _administrateurVisibility = value
            OnPropertyChanged("AdministrateurVisibility")
        End Set
    End Property

    Public Property MnuCreerBaseVisibility() As Visibility
        Get
            Return _mnuCreerBaseVisibility
        End Get
        Set(value As Visibility)
            _mnuCreerBaseVisibility = value
            OnPropertyChanged("MnuCreerBaseVisibility")
        End Set
    End Property

    Public Property MnuRecupererBaseVisibility() As Visibility
        Get
            Return _mnuRecupererBaseVisibility
        End Get
        Set(value As Visibility)
            _mnuRecupererBaseVisibility = value
            OnPropertyChanged("MnuRecupererBaseVisibility")
        End Set
    End Property

    Public Property MnuAdminIcownicVisibility() As Visibility
        Get
            Return _mnuAdminIcownicVisibility
        End Get
        Set(value As Visibility)
            _mnuAdminIcownicVisibility = value
            OnPropertyChanged("MnuAdminIcownicVisibility")
        End Set
    End Property

    Public Property MnuEtatVersionsVisibility() As Visibility
        Get
            Return _mnuEtatVersionsVisibility
        End Get
        Set(value As Visibility)
            _mnuEtatVersionsVisibility = value
            OnPropertyChanged("MnuEtatVersionsVisibility")
        End Set
    End Property

    Public Property MnuAppuisVersionsVisibility() As Visibility
        Get
            Return _mnuAppuisVersionsVisibility
        End Get
        Set(value As Visibility)
            _mnuAppuisVersionsVisibility = value
            OnPropertyChanged("MnuAppuisVersionsVisibility")
        End Set
    End Property

    Public Property MnuAssistanceVisibility() As Visibility
        Get
            Return _mnuAssistanceVisibility
        End Get
        Set(value As Visibility)
            _mnuAssistanceVisibility = value
            OnPropertyChanged("MnuAssistanceVisibility")
        End Set
    End Property

    Public Property MnuMajMondialVisibility() As Visibility
        Get
            Return _mnuMajMondialVisibility
        End Get
        Set(value As Visibility)
            _mnuMajMondialVisibility = value
            OnPropertyChanged("MnuMajMondialVisibility")
        End Set
    End Property

    Public Property MnuMajAppuisVisibility() As Visibility
        Get
            Return _mnuMajAppuisVisibility
        End Get
        Set(value As Visibility)
            _mnuMajAppuisVisibility = value
            OnPropertyChanged("MnuMajAppuisVisibility")
        End Set
    End Property

    Public Property MnuDemandeCentralisationVisibility() As Visibility
        Get
            Return _mnuDemandeCentralisationVisibility
        End Get
        Set(value As Visibility)
            _mnuDemandeCentralisationVisibility = value
            OnPropertyChanged("MnuDemandeCentralisationVisibility")
        End Set
    End Property

    Public Property MnuArbrorescenceVisibility() As Visibility
        Get
            Return _mnuArbrorescenceVisibility
        End Get
        Set(value As Visibility)
            _mnuArbrorescenceVisibility = value
            OnPropertyChanged("MnuArbrorescenceVisibility")
        End Set
    End Property

    Public Property MnuMotDePasseVisibility() As Visibility
        Get
            Return _mnuMotDePasseVisibility
        End Get
        Set(value As Visibility)
            _mnuMotDePasseVisibility = value
            OnPropertyChanged("MnuMotDePasseVisibility")
        End Set
    End Property

    Public Property MnuBasculeProdVisibility() As Visibility
        Get
            Return _mnuBasculeProdVisibility
        End Get
        Set(value As Visibility)
            _mnuBasculeProdVisibility = value
            OnPropertyChanged("MnuBasculeProdVisibility")
        End Set
    End Property

    Public Property MnuMAJRegionVisibility() As Visibility
        Get
            Return _mnuMAJRegionVisibility
        End Get
        Set(value As Visibility)
            _mnuMAJRegionVisibility = value
            OnPropertyChanged("MnuMAJRegionVisibility")
        End Set
    End Property

    Public Property MnuTechniciensVisibility() As Visibility
        Get
            Return _mnuTechniciensVisibility
        End Get
        Set(value As Visibility)
            _mnuTechniciensVisibility = value
            OnPropertyChanged("MnuTechniciensVisibility")
        End Set
    End Property

    Public Property MnuMAJNationalVisibility() As Visibility
        Get
            Return _mnuMAJNationalVisibility
        End Get
        Set(value As Visibility)
            _mnuMAJNationalVisibility = value
            OnPropertyChanged("MnuMAJNationalVisibility")
        End Set
    End Property

    Public Property MnuProduitMondiauxVisibility() As Visibility
        Get
            Return _mnuProduitMondiauxVisibility
        End Get
        Set(value As Visibility)
            _mnuProduitMondiauxVisibility = value
            OnPropertyChanged("MnuProduitMondiauxVisibility")
        End Set
    End Property

    Public Property MnuInetUserVisibility() As Visibility
        Get
            Return _mnuInetUserVisibility
        End Get
        Set(value As Visibility)
            _mnuInetUserVisibility = value
            OnPropertyChanged("MnuInetUserVisibility")
        End Set
    End Property

    Public Property MnuInetUserFTPVisibility() As Visibility
        Get
            Return _mnuInetUserFTPVisibility
        End Get
        Set(value As Visibility)
            _mnuInetUserFTPVisibility = value
            OnPropertyChanged("MnuInetUserFTPVisibility")
        End Set
    End Property

    Public Property MnuCentralisationVisibility() As Visibility
        Get
            Return _mnuCentralisationVisibility
        End Get
        Set(value As Visibility)
            _mnuCentralisationVisibility = value
            OnPropertyChanged("MnuCentralisationVisibility")
        End Set
    End Property

    Public Property MnuTraductionVisibility() As Visibility
        Get
            Return _mnuTraductionVisibility
        End Get
        Set(value As Visibility)
            _mnuTraductionVisibility = value
            OnPropertyChanged("MnuTraductionVisibility")
        End Set
    End Property

    Public Property MnuMelangeCarteVisibility() As Visibility
        Get
            Return _mnuMelangeCarteVisibility
        End Get
        Set(value As Visibility)
            _mnuMelangeCarteVisibility = value
            OnPropertyChanged("MnuMelangeCarteVisibility")
        End Set
    End Property

    Public Property MnuDeveloppeurVisibility() As Visibility
        Get
            Return _mnuDeveloppeurVisibility
        End Get
        Set(value As Visibility)
            _mnuDeveloppeurVisibility = value
            OnPropertyChanged("MnuDeveloppeurVisibility")
        End Set
    End Property

    Public Property MnuArchivageAutomatiqueVisibility() As Visibility
        Get
            Return _mnuArchivageAutomatiqueVisibility
        End Get
        Set(value As Visibility)
            _mnuArchivageAutomatiqueVisibility = value
            OnPropertyChanged("MnuArchivageAutomatiqueVisibility")
        End Set
    End Property

    Public Property MnuEvremexUserVisibility() As Visibility
        Get
            Return _mnuEvremexUserVisibility
        End Get
        Set(value As Visibility)
            _mnuEvremexUserVisibility = value
            OnPropertyChanged("MnuEvremexUserVisibility")
        End Set
    End Property

    Public Property MnuEvremexRegionVisibility() As Visibility
        Get
            Return _mnuEvremexRegionVisibility
        End Get
        Set(value As Visibility)
            _mnuEvremexRegionVisibility = value
            OnPropertyChanged("MnuEvremexRegionVisibility")
        End Set
    End Property

    Public Property MnuEvremexAdminVisibility() As Visibility
        Get
            Return _mnuEvremexAdminVisibility
        End Get
        Set(value As Visibility)
            _mnuEvremexAdminVisibility = value
            OnPropertyChanged("MnuEvremexAdminVisibility")
        End Set
    End Property

    Public Property MnuEvremexAdminRegionVisibility() As Visibility
        Get
            Return _mnuEvremexAdminRegionVisibility
        End Get
        Set(value As Visibility)
            _mnuEvremexAdminRegionVisibility = value
            OnPropertyChanged("MnuEvremexAdminRegionVisibility")
        End Set
    End Property

    Public Property MnuSandifeedOnlyVisibility() As Visibility
        Get
            Return _mnuSandifeedOnlyVisibility
        End Get
        Set(value As Visibility)
            _mnuSandifeedOnlyVisibility = value
            OnPropertyChanged("MnuSandifeedOnlyVisibility")
        End Set
    End Property

    Public Property MnuIcownicOnlyVisibility() As Visibility
        Get
            Return _mnuIcownicOnlyVisibility
        End Get
        Set(value As Visibility)
            _mnuIcownicOnlyVisibility = value
            OnPropertyChanged("MnuIcownicOnlyVisibility")
        End Set
    End Property

    Public Property MnuNutrimentsVisibility() As Visibility
        Get
            Return _mnuNutrimentsVisibility
        End Get
        Set(value As Visibility)
            _mnuNutrimentsVisibility = value
            OnPropertyChanged("MnuNutrimentsVisibility")
        End Set
    End Property

    Public Property MnuIcownicAdminOnlyVisibility() As Visibility
        Get
            Return _mnuIcownicAdminOnlyVisibility
        End Get
        Set(value As Visibility)
            _mnuIcownicAdminOnlyVisibility = value
            OnPropertyChanged("MnuIcownicAdminOnlyVisibility")
        End Set
    End Property

    Public Property MnuParametresIcownicVisibility() As Visibility
        Get
            Return _mnuParametresIcownicVisibility
        End Get
        Set(value As Visibility)
            _mnuParametresIcownicVisibility = value
            OnPropertyChanged("MnuParametresIcownicVisibility")
        End Set
    End Property

    Public Property MnuProduitsRegionauxVisibility() As Visibility
        Get
            Return _mnuProduitsRegionauxVisibility
        End Get
        Set(value As Visibility)
            _mnuProduitsRegionauxVisibility = value
            OnPropertyChanged("MnuProduitsRegionauxVisibility")
        End Set
    End Property

    Public Property MnuCDCVisibility() As Visibility
        Get
            Return _mnuCDCVisibility
        End Get
        Set(value As Visibility)
            _mnuCDCVisibility = value
            OnPropertyChanged("MnuCDCVisibility")
        End Set
    End Property

    Public Property MnuCDCRegionalVisibility() As Visibility
        Get
            Return _mnuCDCRegionalVisibility
        End Get
        Set(value As Visibility)
            _mnuCDCRegionalVisibility = value
            OnPropertyChanged("MnuCDCRegionalVisibility")
        End Set
    End Property

    ''' <summary>
    ''' Caption of the parameters menu. Rafraichit sets it to "Options" in Icownic mode and to
    ''' "Paramètres" otherwise.
    ''' </summary>
    Public Property MnuNomParametres() As String
        Get
            Return _mnuNomParametres
        End Get
        Set(value As String)
            _mnuNomParametres = value
            OnPropertyChanged("MnuNomParametres")
        End Set
    End Property

    ''' <summary>
    ''' Caption of the options menu. Rafraichit sets it to "Gestion admin" in Icownic mode and to
    ''' "Options" otherwise.
    ''' </summary>
    Public Property MnuNomOptions() As String
        Get
            Return _mnuNomOptions
        End Get
        Set(value As String)
            _mnuNomOptions = value
            OnPropertyChanged("MnuNomOptions")
        End Set
    End Property

    ''' <summary>
    ''' Recomputes every menu property from the current global flags, so it must run after those
    ''' flags are set, and again whenever they change. It also clears and refills form.MNU_Ouvrir,
    ''' with click handlers that point at MyMainWindow.
    ''' </summary>
    Public Sub Rafraichit(form As Accueil)
        logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' The tray entry hides when Code_application is 2 or when the logo has that one fixed
        ' value. Or, not OrElse, is used, so both sides are always evaluated.
        If (GestionInterfaces.ApplicationJalveLio.Code_application = 2) Or _
            (GestionInterfaces.ApplicationJalveLio.Logo_application = "CYNOBEX") Then
            TraySandifeedVisibility = Visibility.Collapsed
        Else
            TraySandifeedVisibility = Visibility.Visible
        End If

        ' The Icownic flag is read once into a local and reused further down. The admin Icownic
        ' menu is reset to Collapsed first because the branches below only ever switch it to
        ' Visible.
        Dim l_EstApplicationIcownic As Boolean = GestionInterfaces.ApplicationJalveLio.Icownic
        MnuAdminIcownicVisibility = Visibility.Collapsed
        ' A full administrator gets the administrator, create-base, recover-base and version-state
        ' menus unconditionally, and the admin Icownic menu too when the application is Icownic.
        If ADMINISTRATEUR Then
            AdministrateurVisibility = Visibility.Visible
            MnuCreerBaseVisibility = Visibility.Visible
            MnuRecupererBaseVisibility = Visibility.Visible
            MnuEtatVersionsVisibility = Visibility.Visible
            If l_EstApplicationIcownic Then
                MnuAdminIcownicVisibility = Visibility.Visible
            End If
        Else
            ' A non-admin with any of these responsibilities can still create and recover bases,
            ' but never sees AdministrateurVisibility. For example, a region responsible user gets
            ' the create-base menu while the administrator menu stays Collapsed.
            If SAMIE Or EST_RESPONSABLE_REGION Or EST_RESPONSABLE_NATION Or EST_RESPONSABLE_REGION Then
                MnuCreerBaseVisibility = Visibility.Visible
                MnuRecupererBaseVisibility = Visibility.Visible
                If l_EstApplicationIcownic Then
                    MnuAdminIcownicVisibility = Visibility.Visible
                End If
            Else
                MnuCreerBaseVisibility = Visibility.Collapsed
                MnuRecupererBaseVisibility = Visibility.Collapsed
            End If
            AdministrateurVisibility = Visibility.Collapsed
            ' Without full admin rights, the version-state menu depends only on
            ' ADMINISTRATEUR_APPLICATION, whatever regional or national role the user holds.
            If ADMINISTRATEUR_APPLICATION Then
                MnuEtatVersionsVisibility = Visibility.Visible
            Else
                MnuEtatVersionsVisibility = Visibility.Collapsed
            End If
        End If
        ' Both menus below need the ADSL connection flag. Without it, both are collapsed whatever
        ' the user's role.
        If CONNEXION_ADSL_OUVERTE Then
            MnuAppuisVersionsVisibility = Visibility.Visible
            ' Dir returns an empty string when no file matches, so the assistance menu shows only
            ' when that executable exists under Ressources in the application folder.
            If Dir(REP_APPLI & "\Ressources\TeamViewerQS.exe") <> "" Then
                MnuAssistanceVisibility = Visibility.Visible
            Else
                MnuAssistanceVisibility = Visibility.Collapsed
            End If
        Else
            MnuAppuisVersionsVisibility = Visibility.Collapsed
            MnuAssistanceVisibility = Visibility.Collapsed
        End If
        ' Global update rights go to an administrator working on their own base (CEST_MA_BASE), to
        ' the QUI_SUIS_JE identity matching that fixed value, or to a developer. Within that
        ' group, the two network menus still need the ADSL connection.
        If (ADMINISTRATEUR And CEST_MA_BASE) Or (QUI_SUIS_JE = "&NUMERO6&") Or (DEVELOPPEUR = True) Then
            MnuMajMondialVisibility = Visibility.Visible
            If CONNEXION_ADSL_OUVERTE Then
                MnuMajAppuisVisibility = Visibility.Visible
                MnuDemandeCentralisationVisibility = Visibility.Visible
            Else
                MnuMajAppuisVisibility = Visibility.Collapsed
                MnuDemandeCentralisationVisibility = Visibility.Collapsed
            End If
            MnuArbrorescenceVisibility = Visibility.Visible
            MnuMotDePasseVisibility = Visibility.Visible
        Else
            ' Outside the global-update group, the centralisation-request and password menus
            ' follow ADMINISTRATEUR_APPLICATION alone and, unlike the branch above, do not check
            ' the connection flag.
            MnuMajMondialVisibility = Visibility.Collapsed
            MnuMajAppuisVisibility = Visibility.Collapsed
            MnuArbrorescenceVisibility = Visibility.Collapsed
            If ADMINISTRATEUR_APPLICATION Then
                MnuDemandeCentralisationVisibility = Visibility.Visible
                MnuMotDePasseVisibility = Visibility.Visible
            Else
                MnuDemandeCentralisationVisibility = Visibility.Collapsed
                MnuMotDePasseVisibility = Visibility.Collapsed
            End If
        End If
        If (ADMINISTRATEUR) Or (EST_RESPONSABLE_REGION) Then
            MnuNutrimentsVisibility = Visibility.Visible
        Else
            MnuNutrimentsVisibility = Visibility.Collapsed
        End If
        ' Switching to production is offered only when both the developer and test-version flags
        ' are on.
        If (DEVELOPPEUR) And (VERSION_TEST) Then
            MnuBasculeProdVisibility = Visibility.Visible
        Else
            MnuBasculeProdVisibility = Visibility.Collapsed
        End If
        ' This runs after the password menu was set above and can only widen it. A
        ' ruminant-service or SAMIE user sees it even when the branch above collapsed it, and
        ' nothing here hides it.
        If (SERVICE_RUMINANT) Or (SAMIE) Then
            MnuMotDePasseVisibility = Visibility.Visible
        End If
        If EST_RESPONSABLE_REGION Then
            MnuMAJRegionVisibility = Visibility.Visible
        Else
            MnuMAJRegionVisibility = Visibility.Collapsed
        End If
        ' Administrators and SAMIE users always see technicians. A region responsible sees them
        ' only with the connection open. For example, a region responsible user working offline
        ' gets Collapsed.
        If (ADMINISTRATEUR Or SAMIE) Then
            MnuTechniciensVisibility = Visibility.Visible
        Else
            If EST_RESPONSABLE_REGION And CONNEXION_ADSL_OUVERTE Then
                MnuTechniciensVisibility = Visibility.Visible
            Else
                MnuTechniciensVisibility = Visibility.Collapsed
            End If
        End If
        ' The national update menu is for national responsibles and administrators. Region
        ' responsibles alone do not get it.
        If EST_RESPONSABLE_NATION Or ADMINISTRATEUR Then
            MnuMAJNationalVisibility = Visibility.Visible
        Else
            MnuMAJNationalVisibility = Visibility.Collapsed
        End If

        ' Delegates to the shared function, so the same admin-only rule drives this menu and any
        ' other caller.
        MnuProduitMondiauxVisibility = ProduitMondialVisibility()
        If CONNEXION_ADSL_OUVERTE Then
            MnuInetUserVisibility = Visibility.Visible
        Else
            MnuInetUserVisibility = Visibility.Collapsed
        End If
        ' The FTP user menu needs both the connection and the FTP write flag. Centralisation
        ' additionally needs the application's Synchro flag, and it collapses whenever the outer
        ' test fails.
        If (CONNEXION_ADSL_OUVERTE = True) And (ECRITURE_FTP = True) Then
            MnuInetUserFTPVisibility = Visibility.Visible
            If GestionInterfaces.ApplicationJalveLio.Synchro Then
                MnuCentralisationVisibility = Visibility.Visible
            Else
                MnuCentralisationVisibility = Visibility.Collapsed
            End If
        Else
            MnuInetUserFTPVisibility = Visibility.Collapsed
            MnuCentralisationVisibility = Visibility.Collapsed
        End If
        ' Trace of the translation menu. In an Icownic application for a non-developer, it is
        ' always Collapsed. Otherwise, a French-language administrator sees it, a French
        ' non-administrator does not, and any non-French language shows it, because the test below
        ' overrides the admin check.
        If (GestionInterfaces.ApplicationJalveLio.Icownic = False) Or (DEVELOPPEUR = True) Then
            If (ADMINISTRATEUR = True) And (LANGUE_TXT = "FRANCAIS") Then
                MnuTraductionVisibility = Visibility.Visible
            Else
                MnuTraductionVisibility = Visibility.Collapsed
            End If
            If LANGUE_TXT <> "FRANCAIS" Then
                MnuTraductionVisibility = Visibility.Visible
            End If
        Else
            MnuTraductionVisibility = Visibility.Collapsed
        End If
        ' The card-mix menu needs both the GESTION_MELANGE_CARTE feature flag and administrator
        ' rights.
        If (GESTION_MELANGE_CARTE = True) And (ADMINISTRATEUR = True) Then
            MnuMelangeCarteVisibility = Visibility.Visible
        Else
            MnuMelangeCarteVisibility = Visibility.Collapsed
        End If
        If DEVELOPPEUR = True Then
            MnuDeveloppeurVisibility = Visibility.Visible
        Else
            MnuDeveloppeurVisibility = Visibility.Collapsed
        End If
        ' Automatic archiving is shown to administrators, developers and national responsibles. A
        ' region responsible alone does not see it.
        If (ADMINISTRATEUR) Or (DEVELOPPEUR Or EST_RESPONSABLE_NATION) Then
            MnuArchivageAutomatiqueVisibility = Visibility.Visible
        Else
            MnuArchivageAutomatiqueVisibility = Visibility.Collapsed
        End If

        ' Uses the shared regional rule. An administrator who is not also a region responsible is
        ' the only case where this menu collapses.
        MnuProduitsRegionauxVisibility = ProduitRegionalVisibility()

        ' All four Evremex menus start Collapsed because the nested tests below only switch
        ' them to Visible. If PUBLICATION_CDC_EVREMEX is False or the MODULE_REGIONAL_REGION
        ' table is absent, all four stay hidden.
        MnuEvremexUserVisibility = Visibility.Collapsed
        MnuEvremexRegionVisibility = Visibility.Collapsed
        MnuEvremexAdminVisibility = Visibility.Collapsed
        MnuEvremexAdminRegionVisibility = Visibility.Collapsed

        If PUBLICATION_CDC_EVREMEX = True Then
            If ExisteTable("MODULE_REGIONAL_REGION") Then
                ' Administrators get both admin-level Evremex menus without the EstEvreMexActive
                ' check that region responsibles must pass below.
                If ADMINISTRATEUR Then
                    MnuEvremexAdminRegionVisibility = Visibility.Visible
                    MnuEvremexAdminVisibility = Visibility.Visible
                End If
                If EST_RESPONSABLE_REGION Then
                    If ModuleRegionalViewModel.EstEvreMexActive(Nothing) Then
                        ' Menu region via la test EstEvreMexActive (Selon un parametrage region)
                        MnuEvremexAdminRegionVisibility = Visibility.Visible
                        MnuEvremexRegionVisibility = Visibility.Visible
                    End If
                End If
                ' The user-level Evremex menu depends only on EstEvreMexActive, not on any
                ' role. It still requires the publication flag and the table tested above.
                If ModuleRegionalViewModel.EstEvreMexActive(Nothing) Then
                    MnuEvremexUserVisibility = Visibility.Visible
                End If
            End If
        End If

        ' Menu item specifique a la prise en compte de l'application Icownic
        MnuParametresIcownicVisibility = Visibility.Collapsed
        ' The Icownic Parameters menu is reset first and then opened only, in Icownic mode, to
        ' developers and to national or regional responsibles.
        If l_EstApplicationIcownic = True Then
            MnuSandifeedOnlyVisibility = Visibility.Collapsed
            MnuIcownicOnlyVisibility = Visibility.Visible
            ' In Icownic mode, the two menu captions shift by one place. The parameters menu reads
            ' "Options", and the options menu becomes an admin-management entry.
            MnuNomParametres = "Options"
            MnuNomOptions = "Gestion admin"

            If DEVELOPPEUR = True Or EST_RESPONSABLE_NATION = True Or EST_RESPONSABLE_REGION Then
                MnuParametresIcownicVisibility = Visibility.Visible
            End If
        Else
            MnuSandifeedOnlyVisibility = Visibility.Visible
            MnuIcownicOnlyVisibility = Visibility.Collapsed
            MnuNomParametres = "Paramètres"
            MnuNomOptions = "Options"
        End If

        ' Trace of the CDC menus, which are limited to national and region responsibles. With
        ' PUBLICATION_CDC_OPTIMISATION available, a national responsible always sees MnuCDC. A
        ' region-only responsible sees it only when EstGestionMineralCarteActive is True. The
        ' regional CDC menu needs that same test for either role.
        MnuCDCRegionalVisibility = Visibility.Collapsed
        If EST_RESPONSABLE_NATION = True Or EST_RESPONSABLE_REGION = True Then
            If PUBLICATION_CDC_OPTIMISATION.Disponible() Then
                If EST_RESPONSABLE_NATION = False Then
                    If ModuleRegionalViewModel.EstGestionMineralCarteActive() = True Then
                        MnuCDCVisibility = Visibility.Visible
                    Else
                        MnuCDCVisibility = Visibility.Collapsed
                    End If
                Else
                    MnuCDCVisibility = Visibility.Visible
                End If
                If ModuleRegionalViewModel.EstGestionMineralCarteActive() = True Then
                    MnuCDCRegionalVisibility = Visibility.Visible
                End If
            Else
                ' When PUBLICATION_CDC_OPTIMISATION reports unavailable, MnuCDC collapses. The
                ' regional CDC menu stays at the Collapsed value set above the role test.
                MnuCDCVisibility = Visibility.Collapsed
            End If
        Else
            MnuCDCVisibility = Visibility.Collapsed
        End If

        ' The rest of the method rebuilds the Open submenu of the passed form, not of
        ' MyMainWindow, even though the click handlers go to MyMainWindow.
        With form
            Dim lItem As MenuItem
            Dim lSeparator As Separator

            Dim lN As Integer
            ' The upper bound is computed once, before the first removal, so removing index 0 that
            ' many times empties the submenu. Without this, each call would append duplicates of
            ' the recent bases.
            For lN = 0 To .MNU_Ouvrir.Items.Count - 1
                .MNU_Ouvrir.Items.RemoveAt(0)
            Next  'ln

            ' Recent bases are added from the last list entry to the first. For example, a list A,
            ' B, C appears as C, B, A. A separator is added only when at least one base exists, so
            ' an empty list leaves no leading separator.
            If ListeDernieresBases.Count > 0 Then
                For i = ListeDernieresBases.Count - 1 To 0 Step -1
                    Dim mnu As New MenuItem
                    mnu.Header = ListeDernieresBases(i)
                    mnu.Visibility = Visibility.Visible
                    ' Every recent-base item shares DerniereBaseClick, so that handler must tell
                    ' the bases apart from the clicked item itself. Here the Header holds the base
                    ' name.
                    AddHandler mnu.Click, AddressOf MyMainWindow.DerniereBaseClick
                    .MNU_Ouvrir.Items.Add(mnu)
                Next i
                lSeparator = New Separator
                lSeparator.Visibility = Visibility.Visible
                .MNU_Ouvrir.Items.Add(lSeparator)
            End If

            ' The entry for opening another base is always added last, even when there are no
            ' recent bases. Its caption goes through Traduire, so it follows the current language.
            lItem = New MenuItem
            lItem.Header = Traduire("Autre base", False, False, "")
            lItem.Visibility = Visibility.Visible
            AddHandler lItem.Click, AddressOf MyMainWindow.FicheOuvrirBase
            .MNU_Ouvrir.Items.Add(lItem)
        End With
    End Sub

    ''' <summary>
    ''' Returns Collapsed only for an administrator who is not a region responsible. For example,
    ''' admin plus region responsible gives Visible, and any non-admin gives Visible.
    ''' </summary>
    Public Shared Function ProduitRegionalVisibility() As Visibility
        If (ADMINISTRATEUR = True) And (EST_RESPONSABLE_REGION = False) Then
            Return Visibility.Collapsed
        Else
            Return Visibility.Visible
        End If
    End Function

    ''' <summary>
    ''' Returns Visible unconditionally, whatever the global flags hold.
    ''' </summary>
    Public Shared Function ProduitNationalVisibility() As Visibility
        Return Visibility.Visible
    End Function

    ''' <summary>
    ''' Returns Visible only when ADMINISTRATEUR is set. Rafraichit assigns this result to the
    ''' global products menu.
    ''' </summary>
    Public Shared Function ProduitMondialVisibility() As Visibility
        If ADMINISTRATEUR Then
            Return Visibility.Visible
        Else
            Return Visibility.Collapsed
        End If
    End Function

End Class
