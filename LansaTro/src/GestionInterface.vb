''' <summary>
''' Holds the branding chosen for this run and exposes it through ApplicationJalveLio. Each Init
''' method replaces it and rebuilds the global branding values from it.
''' </summary>
Public Class GestionInterface


    ''' <summary>
    ''' Starts as ApplicationSandifeed. Each Init method replaces it, and every branch assigns a new
    ''' instance, so it is never left as Nothing.
    ''' </summary>
    Private _applicationJalveLio As IApplicationJalvelio
    Public ReadOnly Property ApplicationJalveLio() As IApplicationJalvelio
        Get
            Return _applicationJalveLio
        End Get
    End Property


    ''' <summary>
    ''' Reads the global CODE_TECHNICIEN_INI each time, so it follows any later change to that
    ''' value.
    ''' </summary>
    Public ReadOnly Property CodeTechnicienDroitDAccess() As Integer
        Get
            Return CODE_TECHNICIEN_INI
        End Get
    End Property

    Public ReadOnly Property AdministrateurAppli() As Boolean
        Get
            ' When ADMINISTRATEUR is set, the result is True without a lookup. When CHERCHEUR is
            ' set, the result is True only if none of the technician's regions is
            ' CODE_REGION_BASE: with a base region of 5, regions {3, 7} give True and {5, 7} give
            ' False. In every other case the result is False.
            If ADMINISTRATEUR Then
                Return True

            ElseIf CHERCHEUR Then
                ' The repository is queried on every read of the property. An empty region list
                ' contains nothing, so it gives True.
                Dim listeCodeRegionTechnicians = TechnicienRepository.GetListeRegionsByTechnicien(CODE_TECHNICIEN_INI)
                Dim ListeRegions As List(Of Integer) = (From regionsTechs In listeCodeRegionTechnicians Select regionsTechs.Code_region).ToList()
                If ListeRegions.Contains(CODE_REGION_BASE) Then
                    Return False
                Else
                    Return True
                End If
            Else
                Return False
            End If

        End Get

    End Property

    Public ReadOnly Property AppliqueDroitsDAccess() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Sub New()
        ' Sandifeed is the branding until one of the Init methods runs.
        _applicationJalveLio = New ApplicationSandifeed
    End Sub

    Public Sub InitLogoParCodePresentation(codePresentation As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim configApp = ConfigApplication.Instance
        ' The Icownic setting takes precedence over the code passed in.
        If configApp.Icownic Then
            _applicationJalveLio = New ApplicationIcownic
        Else

            Select Case codePresentation
                Case 1
                    _applicationJalveLio = New ApplicationSandifeed
                Case 2
                    _applicationJalveLio = New ApplicationSyvatro
                Case 4
                    _applicationJalveLio = New ApplicationElvevan
                Case 3
                    _applicationJalveLio = New ApplicationVelvatra
                ' Any other code, including 0, falls back to Sandifeed. Note that code 3 gives
                ' Velvatra and code 4 gives Elvevan.
                Case Else
                    _applicationJalveLio = New ApplicationSandifeed
            End Select
        End If
        ' The logo, company and application name go into the globals in upper case.
        ' NOM_APPLI_AFFICHAGE keeps the branding's own case. The ini file name is joined to
        ' REP_INI with a backslash.
        LOGO_SOCIETE = UCase(_applicationJalveLio.Logo_application)
        SOCIETE = UCase(_applicationJalveLio.Societe)
        NOM_APPLI = UCase(_applicationJalveLio.Nom_application)
        NOM_FICHIER_INI = REP_INI & "\" & _applicationJalveLio.Nom_fichier_ini
        NOM_APPLI_AFFICHAGE = _applicationJalveLio.Nom_application

        ModifieIcone()
    End Sub

    Public Sub InitLogoParIni()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim configApp = ConfigApplication.Instance
        If configApp.Icownic Then
            _applicationJalveLio = New ApplicationIcownic
        Else
            ' Reads LOGO_SOCIETE as LitNomApplication or an earlier call left it. This first test
            ' is case sensitive. The Select below upper-cases the value, so "cynobex" in lower
            ' case still reaches Sandifeed.
            If LOGO_SOCIETE = "CYNOBEX" Then
                _applicationJalveLio = New ApplicationSandifeed

            Else

                Select Case UCase(LOGO_SOCIETE)
                    Case "CYNOBEX", "SANDIFEED"
                        _applicationJalveLio = New ApplicationSandifeed
                    ' VIGAFEED is accepted as a second name for the Syvatro branding.
                    Case "SYVATRO", "VIGAFEED"
                        _applicationJalveLio = New ApplicationSyvatro
                    Case "ELVEVAN"
                        _applicationJalveLio = New ApplicationElvevan
                    Case "VELVATRA"
                        _applicationJalveLio = New ApplicationVelvatra
                    Case Else
                        _applicationJalveLio = New ApplicationSandifeed
                End Select
            End If
        End If

        ' LOGO_SOCIETE is overwritten with the chosen branding's logo. After this call it holds
        ' the branding's value rather than the text that selected it.
        LOGO_SOCIETE = UCase(_applicationJalveLio.Logo_application)
        SOCIETE = UCase(_applicationJalveLio.Societe)
        NOM_APPLI = UCase(_applicationJalveLio.Nom_application)
        NOM_FICHIER_INI = REP_INI & "\" & _applicationJalveLio.Nom_fichier_ini

        NOM_APPLI_AFFICHAGE = _applicationJalveLio.Nom_application
        ModifieIcone()
    End Sub

    ''' ateste que le nom de l'application est ok
    Friend Sub ValiderVersionLancee()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try

            Dim configApp = ConfigApplication.Instance
            ''verifie d'abord l'argument 
            Dim args() As String = Environment.GetCommandLineArgs()

            'identification par argument disable
            configApp.identifieParIcone = False

            ' The lower-cased name of the executing assembly decides the variant. Any name
            ' containing "icownic" selects presentation 5 and solution 2. Every other name selects
            ' presentation 1 and solution 1, and takes the branding from the startup name.
            Dim nomcsurcharge As String = LCase(System.Reflection.Assembly.GetExecutingAssembly().GetName().Name)
            If nomcsurcharge.Contains("icownic") Then
                configApp.Icownic = True
                configApp.codePresentation = 5
                configApp.codeSolution = 2
                configApp.identifieParIcone = True
            Else
                configApp.Icownic = False
                configApp.codePresentation = 1
                configApp.codeSolution = 1
                configApp.identifieParIcone = True
                ' On this branch, LitNomApplication sets LOGO_SOCIETE and runs InitLogoParIni
                ' itself before the call below runs.
                LitNomApplication()

            End If

            GestionInterfaces.InitLogoParIni()

        Catch ex As Exception
            ' Any failure is logged, and the End statement then stops the whole application.
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            End
        End Try


    End Sub

    Public Sub LitNomApplication()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim nomApp As String = Command()
        ' NOM_APPLI first holds the startup name. The Select matches it trimmed and lower-cased,
        ' so " Velvatra " maps to VELVATRA.
        NOM_APPLI = StartupName()
        Dim configApp = ConfigApplication.Instance
        If configApp.Icownic Then
            ' Under Icownic the startup name is ignored and both globals are fixed.
            NOM_APPLI = "Icownic"
            LOGO_SOCIETE = "ICOWNIC"
        Else

            Select Case Trim(LCase(NOM_APPLI))
                ' An empty startup name gets the default CYNOBEX logo, and so does any unknown
                ' name through Case Else.
                Case "", "sandifeed", "sdifeed", "sandeasy", "icownic", "polaris"
                    LOGO_SOCIETE = "CYNOBEX"
                Case "vigafeed", "syvatro"
                    LOGO_SOCIETE = "SYVATRO"
                Case "elvevan"
                    LOGO_SOCIETE = "ELVEVAN"
                Case "velvatra"
                    LOGO_SOCIETE = "VELVATRA"
                Case Else
                    LOGO_SOCIETE = "CYNOBEX"

            End Select
        End If
        ' InitLogoParIni sets NOM_APPLI to the upper-cased branding name, which the next line
        ' reformats.
        InitLogoParIni()
        ' Only the first letter stays upper case, e.g. "ELVEVAN" becomes "Elvevan". This replaces
        ' the display name set by InitLogoParIni.
        NOM_APPLI_AFFICHAGE = UCase(Left(NOM_APPLI, 1)) & LCase(Right(NOM_APPLI, (NOM_APPLI.Length) - 1))
    End Sub

    ''' <summary>The executing assembly's name in lower case.</summary>
    Public Shared Function RenvoieNomAsseblyLower() As String
        Return LCase(System.Reflection.Assembly.GetExecutingAssembly().GetName().Name)
    End Function
End Class
