' Startup configuration for the application: settles where the application, ini, temp, log and
' base folders live, then fills shared global settings from the command line, the ini file and a
' few user-profile locations. DemarrerApplication drives the whole sequence. Folder checks run
' before ValiderIni, which sets NOM_FICHIER_INI, and only then does LectureFichierIni read values
' from that file. All results go into shared globals such as REP_APPLI, REP_INI and the many
' flags, so the order of the calls in DemarrerApplication decides which value wins. Several
' failure paths show a message and stop the process with End.
Imports System.Globalization
Imports System.IO
Public Class GestionIni
    Public Shared Sub ValiderPresenseIniSolution()
        ' When the solution ini is found only in the application folder, it is moved, not copied,
        ' into the ini folder, so a later start finds it there and skips this step.
        If File.Exists(REP_APPLI & "\" & GestionInterfaces.ApplicationJalveLio.Nom_fichier_ini) And Not File.Exists(REP_INI & "\" & GestionInterfaces.ApplicationJalveLio.Nom_fichier_ini) Then
            File.Move(REP_APPLI & "\" & GestionInterfaces.ApplicationJalveLio.Nom_fichier_ini, REP_INI & "\" & GestionInterfaces.ApplicationJalveLio.Nom_fichier_ini)
        End If

        Dim monConfig As ConfigApplication = ConfigApplication.Instance
        Dim CelaOK = False

        ' Under the Icownic configuration, a still-missing solution ini is seeded from the
        ' fallback ini in the same folder. Nothing happens if neither file exists.
        If monConfig.Icownic Then
            If Not File.Exists(REP_INI & "\" & GestionInterfaces.ApplicationJalveLio.Nom_fichier_ini) Then
                If File.Exists(REP_INI & "\Sandifeed.ini") And Not File.Exists(REP_INI & "\" & GestionInterfaces.ApplicationJalveLio.Nom_fichier_ini) Then
                    System.IO.File.Copy(REP_INI & "\Sandifeed.ini", REP_INI & "\" & GestionInterfaces.ApplicationJalveLio.Nom_fichier_ini)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Dir returns an empty string when no matching folder exists. A missing folder is either
    ''' created, or, when an already installed product folder is found, the
    ''' ApplicationCaltalinInstalle flag is raised so the configured paths take over at the end.
    ''' </summary>
    Public Shared Sub ValiderDossiersUser()
        Dim monConfig As ConfigApplication = ConfigApplication.Instance

        'Vérifier si les répertoires d'application existent, sinon, les créer
        If Not VERSION_TEST Then
            If Dir(REP_APPLI, FileAttribute.Directory) = "" Then
                If Dir(REP_COMMONDOC & "\Sandifeed", FileAttribute.Directory) <> "" Then
                    monConfig.ApplicationCaltalinInstalle = True
                Else
                    System.IO.Directory.CreateDirectory(REP_APPLI)
                End If
            End If
            If Dir(REP_INI, FileAttribute.Directory) = "" Then
                If Dir(REP_MESDOCS & "\Sandifeed", FileAttribute.Directory) <> "" Then
                    monConfig.ApplicationCaltalinInstalle = True
                Else
                    System.IO.Directory.CreateDirectory(REP_INI)
                End If
            End If
        Else
            ' Test builds first look for a test-specific product folder. Failing that, they build
            ' the missing folder from a full copy of the regular product folder, overwriting
            ' files. If neither exists, nothing is created here.
            If Dir(REP_APPLI, FileAttribute.Directory) = "" Then
                If Dir(REP_COMMONDOC & "\Sandifeed_test", FileAttribute.Directory) <> "" Then
                    monConfig.ApplicationCaltalinInstalle = True
                Else
                    If Dir(REP_COMMONDOC & "\Sandifeed", FileAttribute.Directory) <> "" Then
                        System.IO.Directory.CreateDirectory(REP_APPLI)
                        My.Computer.FileSystem.CopyDirectory(REP_COMMONDOC & "\SANDIFEED", REP_APPLI, True)
                    End If
                End If
            End If
            If Dir(REP_INI, FileAttribute.Directory) = "" Then
                If Dir(REP_MESDOCS & "\Sandifeed_test", FileAttribute.Directory) <> "" Then
                    monConfig.ApplicationCaltalinInstalle = True
                Else
                    If Dir(REP_MESDOCS & "\Sandifeed", FileAttribute.Directory) <> "" Then
                        System.IO.Directory.CreateDirectory(REP_INI)
                        My.Computer.FileSystem.CopyDirectory(REP_MESDOCS & "\SANDIFEED", REP_INI, True)
                    End If
                End If
            End If
        End If
        ' The flag may also have been true before this method ran. In either case, REP_INI and
        ' REP_APPLI are reset from the configuration, undoing the defaults set by the caller.
        If monConfig.ApplicationCaltalinInstalle Then
            REP_INI = monConfig.RepIni
            REP_APPLI = monConfig.RepAppli
        End If
    End Sub
    ''' <summary>
    ''' Must run after ValiderDossiersUser, because every path below is built on REP_INI and
    ''' REP_APPLI. It must also run before LectureFichierIni, which reads NOM_FICHIER_INI.
    ''' </summary>
    Public Shared Sub ValiderIni()

        ValiderPresenseIniSolution()

        ' REP_TEMP keeps a trailing backslash and REP_LOG does not, so code that appends file
        ' names must join them differently.
        REP_TEMP = REP_INI & "\TEMP\"
        REP_LOG = REP_INI & "\LOG"

        If Dir(REP_INI & "\TEMP", FileAttribute.Directory) = "" Then System.IO.Directory.CreateDirectory(REP_INI & "\TEMP")
        If Dir(REP_INI & "\LOG", FileAttribute.Directory) = "" Then System.IO.Directory.CreateDirectory(REP_INI & "\LOG")
        If Dir(REP_APPLI & "\BASES", FileAttribute.Directory) = "" Then System.IO.Directory.CreateDirectory(REP_APPLI & "\BASES")

        ' CodeBase is a file URI, so the folder comes back prefixed with "file:\". The prefix is
        ' stripped to leave a plain path such as C:\App.
        REP_EXECUTABLE = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().CodeBase)
        If REP_EXECUTABLE.StartsWith("file:\") Then REP_EXECUTABLE = REP_EXECUTABLE.Substring("file:\".Length)

        NOM_FICHIER_INI = REP_INI & "\" & GestionInterfaces.ApplicationJalveLio.Nom_fichier_ini
        NOM_SCHEMA = REP_EXECUTABLE & "/" & VersionApplication.GetNomSchema
        If Not DEVELOPPEUR Then
            Dim strIniAutre As String
            'Recherche du fichier ini de la version précédente
            If Dir(NOM_FICHIER_INI, FileAttribute.Normal) = "" Then
                GestionApplication.EcritLog("Je recherche un fichier ini de le version précédente...")
                If GestionApplication.AncienSandifeedPresent Then
                    If Not GestionApplication.BasculeEffectuee Then
                        MsgBox(TradSansBase("Désolé, mais l'application ne peut continuer, la bascule n'a pas été faite !"))
                        End
                    End If
                Else
                    File.Create(NOM_FICHIER_INI).Dispose()
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Sets the startup globals in a fixed order. Defaults and flags come first, then config paths,
    ''' folder checks, the ini path, command-line overrides, the ini values and resource tasks.
    ''' Startup ends the process when VerifBasesPresentes fails.
    ''' </summary>
    Public Shared Sub DemarrerApplication()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        LANGUE_DEFAUT = CultureInfo.CurrentCulture.Name

        LISTE_URL = New List(Of String) From {"SOLVIVIA"}

        Dim strLigneDeCommande As String = Command()
        ' A plain substring test, so "/PWD" anywhere on the command line sets SERVICE_RUMINANT.
        If InStr(strLigneDeCommande, "/PWD") Then SERVICE_RUMINANT = True

        GESTION_ERREUR = True ' Mettre à False pour avoir la bonne ligne d'erreur ;-)
        GESTION_ADSL = True

        Dim monApp As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        ' Strips the module file name from the assembly location, leaving the folder with its
        ' trailing backslash.
        APP_PATH = Left(monApp.Location, monApp.Location.Length - Len(monApp.ManifestModule.Name))
        GestionApplication.EcritLog("APP_PATH : " & APP_PATH)
        ' In VB a Boolean Or an Integer gives a nonzero result when either substring is found, so
        ' any path containing BIN\DEBUG or BIN\RELEASE counts as a developer run.
        DEVELOPPEUR = (InStr(UCase(APP_PATH), "BIN\DEBUG") <> 0) Or InStr(UCase(APP_PATH), "BIN\RELEASE")
        NOUVEAU_TRANSFERT = True
        VERSION_TEST = False
        ' VERSION_TEST is set by any "TEST" text in the arguments, whatever its case, or by an
        ' assembly name containing "test", independently of the /TEST switch handled by the
        ' parser.
        If InStr(UCase(Command), "TEST") <> 0 Then
            GestionApplication.EcritLog("C'est une version test...")
            VERSION_TEST = True
        End If
        If LCase(System.Reflection.Assembly.GetExecutingAssembly.GetName.Name).Contains("test") Then VERSION_TEST = True

        PUBLICATION_CDC_NOV_2018 = True
        PUBLICATION_CDC_OCT_2019 = True
        PUBLICATION_CDC_FEV_2019 = True
        PUBLICATION_CDC_OPTIPHIBRE = True
        PUBLICATION_CDC_EVREMEX = True
        If DEVELOPPEUR Then
            PUBLICATION_CDC_PARAMETRAGE = True
        End If

        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            REP_TRADUCTION = REP_COMMONDOC & "\ICOWNIC"
        Else
            REP_TRADUCTION = REP_COMMONDOC & "\SANDIFEED"
        End If
        Dim monConfig As ConfigApplication = ConfigApplication.Instance
        ' These config paths are only starting values. ValiderDossiersUser may create them or
        ' replace them, and a later /R argument can replace REP_APPLI.
        REP_APPLI = monConfig.RepAppli
        REP_INI = monConfig.RepIni
        ValiderDossiersUser()
        ValiderIni()
        ' Runs after ValiderIni, so a /R folder does not move NOM_FICHIER_INI or the BASES folder
        ' already created. It affects only later uses of REP_APPLI, such as the default base
        ' folder read from the ini.
        InterpreteLigneCommande()

        TRADUCTION_OUVERTE = False
        IMPRIMANTE_ORIGINE = GestionApplication.DefaultPrinterName()

        'Lecture du fichier ini
        IMPRESSION_PDF = True
        ' Needs NOM_FICHIER_INI from ValiderIni and the ADMINISTRATEUR and GESTION_ADSL values the
        ' command line may have set.
        LectureFichierIni()

        HERACLES_PRESENT = False

        GestionApplication.CopierRessources()
        GestionApplication.NettoyerAppuis()
        GestionApplication.ModifieIcone()

        If Not VerifBasesPresentes() Then End

    End Sub
    ''' <summary>
    ''' Consumes the uppercased command line from left to right, one switch per pass. Each pass
    ''' checks the two-character prefix, handles the switch, skips the spaces that follow and cuts
    ''' the line down to the remainder. A prefix outside the accepted list shows an error and ends
    ''' the process.
    ''' </summary>
    Private Shared Sub InterpreteLigneCommande()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim monConfig As ConfigApplication = ConfigApplication.Instance

        Dim Param_ligne_commande As String
        Dim strLettreCommande As String
        Dim strParamCommande As String
        Dim intLettreCommande As Integer
        Dim intIndiceLongLigneCommande As Integer
        Dim ParamBoolOK As Boolean

        GestionApplication.EcritLog("Interprétation ligne de commande...")
        Param_ligne_commande = UCase(Command)

        If Param_ligne_commande <> "" Then
            Do While Param_ligne_commande <> ""
                ' Only the first two characters are checked against the list, so an accepted
                ' prefix followed by an unknown word, such as "-D" that is not "/DEBUG", clears
                ' the line in the innermost Else and silently ends parsing.
                strLettreCommande = UCase(Left(Param_ligne_commande, 2))
                If (strLettreCommande = "-R" Or strLettreCommande = "/R" Or strLettreCommande = "-S" Or strLettreCommande = "/S" Or
                    strLettreCommande = "-I" Or strLettreCommande = "/I" Or strLettreCommande = "-D" Or strLettreCommande = "/D" Or
                    strLettreCommande = "/E" Or strLettreCommande = "-E" Or strLettreCommande = "/A" Or strLettreCommande = "-A" Or
                    strLettreCommande = "/N" Or strLettreCommande = "-N" Or strLettreCommande = "/Z" Or strLettreCommande = "-Z" Or
                    strLettreCommande = "/V" Or strLettreCommande = "-V" Or strLettreCommande = "/T" Or strLettreCommande = "-T") Then
                    'Historique :
                    '   "/A" ==> la Connexion ADSL est Active
                    '   "/M" ==> ???? voir dans la bas se renseigner sur les adresses "Modem" inutile maintenant car on ne gère plus
                    ' de modèle d'emails
                    '   "/N" ==> on est NUMERO6
                    '   "/Z" ==> n'est plus ADMIN
                    If Mid(strLettreCommande, 2) = "R" Then
                        'On récupère dans strParamCommande ce qui suit la lettre de paramétrage
                        intIndiceLongLigneCommande = 3
                        strParamCommande = ""
                        ParamBoolOK = False
                        Do While intIndiceLongLigneCommande <= Len(Param_ligne_commande) And Not ParamBoolOK
                            If Mid(Param_ligne_commande, intIndiceLongLigneCommande, 1) = " " Then
                                ParamBoolOK = True
                            Else
                                strParamCommande = strParamCommande & Mid(Param_ligne_commande, intIndiceLongLigneCommande, 1)
                                intIndiceLongLigneCommande = intIndiceLongLigneCommande + 1
                            End If
                        Loop

                        REP_APPLI = strParamCommande
                        ' A single letter is taken as a drive root: "D" becomes "D:\". Longer
                        ' values lose one trailing backslash: "D:\DATA\" becomes "D:\DATA".
                        If Len(REP_APPLI) = 1 Then
                            REP_APPLI = REP_APPLI & ":\"
                        Else
                            If Right(REP_APPLI, 1) = "\" Then
                                REP_APPLI = Left(REP_APPLI, Len(REP_APPLI) - 1)
                            End If
                        End If
                    Else
                        ' Only the slash form matches /DEBUG and /NOERR. The index 7 points just
                        ' past the six-character word, for the space-skipping step below.
                        If Left(Param_ligne_commande, 6) = "/DEBUG" Then
                            MODE_DEBOGAGE = True
                            ParamBoolOK = True
                            intIndiceLongLigneCommande = 7
                        Else
                            If Mid(Param_ligne_commande, 1, 6) = "/NOERR" Then
                                GESTION_ERREUR = False
                                ParamBoolOK = True
                                intIndiceLongLigneCommande = 7
                            Else
                                ' Starting at the second character, this accepts both "/NOADSL"
                                ' and "-NOADSL". Index 8 skips the seven characters.
                                If Mid(Param_ligne_commande, 2, 6) = "NOADSL" Then
                                    GESTION_ADSL = False
                                    ParamBoolOK = True
                                    intIndiceLongLigneCommande = 8
                                Else
                                    Dim Cestcourtcircut = False
                                    ' /ELEV and /EPUI gather the code that follows the
                                    ' five-character switch up to the next space, in the same way
                                    ' as /R. Reaching the end of the line leaves ParamBoolOK
                                    ' False, so nothing further is parsed.
                                    If Left(Param_ligne_commande, 5) = "/ELEV" Then
                                        CODE_HERACLES_ELEVEUR = ""
                                        intIndiceLongLigneCommande = 6
                                        ParamBoolOK = False
                                        Do While Not ParamBoolOK And intIndiceLongLigneCommande <= Len(Param_ligne_commande)
                                            If Mid(Param_ligne_commande, intIndiceLongLigneCommande, 1) = " " Then
                                                ParamBoolOK = True
                                            Else
                                                CODE_HERACLES_ELEVEUR = CODE_HERACLES_ELEVEUR & Mid(Param_ligne_commande, intIndiceLongLigneCommande, 1)
                                                intIndiceLongLigneCommande = intIndiceLongLigneCommande + 1
                                            End If
                                        Loop
                                    Else
                                        If Left(Param_ligne_commande, 5) = "/EPUI" Then
                                            CODE_EPUISETTE_HERACLES = ""
                                            intIndiceLongLigneCommande = 6
                                            ParamBoolOK = False
                                            Do While Not ParamBoolOK And intIndiceLongLigneCommande <= Len(Param_ligne_commande)
                                                If Mid(Param_ligne_commande, intIndiceLongLigneCommande, 1) = " " Then
                                                    ParamBoolOK = True
                                                Else
                                                    CODE_EPUISETTE_HERACLES = CODE_EPUISETTE_HERACLES & Mid(Param_ligne_commande, intIndiceLongLigneCommande, 1)
                                                    intIndiceLongLigneCommande = intIndiceLongLigneCommande + 1
                                                End If
                                            Loop
                                        Else
                                            ' /TEST is only skipped here. The test mode itself
                                            ' comes from the substring check in
                                            ' DemarrerApplication.
                                            If Left(Param_ligne_commande, 5) = "/TEST" Then
                                                intIndiceLongLigneCommande = 6
                                                ParamBoolOK = True
                                            Else
                                                If Mid(strLettreCommande, 2) = "Z" Then
                                                    ADMINISTRATEUR = False
                                                    ParamBoolOK = True
                                                    intIndiceLongLigneCommande = 3
                                                Else
                                                    If Left(Param_ligne_commande, 8) = "/VERBEUX" Then
                                                        VERBEUX = True
                                                        intIndiceLongLigneCommande = 9
                                                        ParamBoolOK = True
                                                    Else
                                                        Param_ligne_commande = ""
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' ParamBoolOK is reused to mean that a non-space character was found. Example:
                    ' after "/DEBUG" with nothing following, the index 7 is past the length 6, the
                    ' flag stays False and the line becomes empty, which ends the outer loop.
                    If ParamBoolOK Then
                        ParamBoolOK = False
                        Do While intIndiceLongLigneCommande <= Len(Param_ligne_commande) And Not ParamBoolOK
                            If Mid(Param_ligne_commande, intIndiceLongLigneCommande, 1) = " " Then
                                intIndiceLongLigneCommande = intIndiceLongLigneCommande + 1
                            Else
                                ParamBoolOK = True
                            End If
                        Loop
                    End If
                    If ParamBoolOK Then
                        Param_ligne_commande = Mid(Param_ligne_commande, intIndiceLongLigneCommande)
                    Else
                        Param_ligne_commande = ""
                    End If
                Else
                    MsgBox(Traduire("Paramètres incorrects lors du lancement de ") & NOM_APPLI_AFFICHAGE & Traduire(", vérifiez !"))
                    ''Validation erreur
                    End
                End If
            Loop
        End If
        GestionApplication.EcritLog("Ligne de commande intérprétée...")
    End Sub
    ''' <summary>
    ''' Reads every ini-backed global through GetPrivateProfileString and LectureParametre, then
    ''' checks the registry and Dropbox for synced folders and finishes with the technician,
    ''' protection and version checks. Some values are written back to the ini so conversions happen
    ''' only once.
    ''' </summary>
    Private Shared Sub LectureFichierIni()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim intChar As Integer
        Dim strIdentificationBase As String
        Dim strIniAutre As String
        Dim chaineUrl As String
        Dim RepSOC As String
        Dim strTemp As String
        Dim strTempSQL As String
        Dim strLigneIni As String
        Dim Indice As Integer
        Dim lngTaille_retour As Integer

        Dim monConfig As ConfigApplication = ConfigApplication.Instance
        GestionApplication.EcritLog("Début lecture fichier INI")
        strTemp = Space(255)
        ' GetPrivateProfileString returns the number of characters copied into the 255-character
        ' buffer. Zero means the key is missing or empty, and "Inconnu" is then written, so the
        ' next start finds a name.
        lngTaille_retour = GetPrivateProfileString("IDENTIFICATION", "NOM", "", strTemp, 255, NOM_FICHIER_INI)
        If lngTaille_retour = 0 Then
            QUI_SUIS_JE = "inconnu"
            Call WritePrivateProfileString("IDENTIFICATION", "NOM", "Inconnu", NOM_FICHIER_INI)
        Else
            QUI_SUIS_JE = Left(strTemp, lngTaille_retour)
        End If
        ' The identity is examined only when ADMINISTRATEUR is not already true. Specific marker
        ' names can raise administrator rights or set SERAMIE or SERVICE_RUMINANT, and any other
        ' name forces ADMINISTRATEUR to false. DEVELOPPEUR then makes it true whatever the ini
        ' says.
        If Not ADMINISTRATEUR Then
            If QUI_SUIS_JE = "&SAMIE" Then
                SAMIE = True
            Else
                If QUI_SUIS_JE = "&NUMERO6&" Then
                    ADMINISTRATEUR = True
                Else
                    ADMINISTRATEUR = False
                    If QUI_SUIS_JE = "&SECRETARIAT RUMINANTS&" Then
                        SERVICE_RUMINANT = True
                    End If
                End If
            End If
        End If

        If DEVELOPPEUR Then
            ADMINISTRATEUR = True
        End If

        If ADMINISTRATEUR Then
            GestionApplication.EcritLog("L'utilisateur est administrateur...")
        Else
            GestionApplication.EcritLog("L'utilisateur n'est pas administrateur...")
        End If

        MOT_DE_PASSE = GestionApplication.LectureParametre("SECURITE", "PWD")
        MOT_DE_PASSE_SUIVANT = GestionApplication.LectureParametre("SECURITE", "NEXTPWD")
        MOT_DE_PASSE_A_SIGNALER = (GestionApplication.LectureParametre("SECURITE", "MOT_DE_PASSE_A_SIGNALER", "OUI") = "OUI")

        monConfig.IconIcownicCree = Trim(GestionApplication.LectureParametre("APPLICATIONS", "ICONE_CREE", "NON")) = "OUI"

        If GESTION_ADSL Then
            SERVEUR_ADSL = Trim(GestionApplication.LectureParametre("INTERNET", "SERVEUR_ADSL", ";.=0,<4>8=5)fd} #!+|5!"))
            UID_ADSL = Trim(GestionApplication.LectureParametre("INTERNET", "UID_ADSL", "0,|puagd"))
            PWD_ADSL = Trim(GestionApplication.LectureParametre("INTERNET", "PWD_ADSL"))
            BASE_ADSL = Trim(GestionApplication.LectureParametre("INTERNET", "BASE_ADSL", "solvivia_fr_minenix"))

            ' The values stored in the ini are passed through GestionPwd.Krypt before use,
            ' including the defaults supplied above.
            SERVEUR_ADSL = GestionPwd.Krypt(SERVEUR_ADSL)
            UID_ADSL = GestionPwd.Krypt(UID_ADSL)
            PWD_ADSL = GestionPwd.Krypt(PWD_ADSL)
            CONNEXION_ADSL = Trim(GestionApplication.LectureParametre("APPLICATIONS", "CONNEXION_ADSL", "OUI")) = "OUI"

            ' When PATCH_APPLIQUE does not read OUI, the ADSL connection flag is saved as True (if
            ' it was off), and PATCH_APPLIQUE itself is saved as True.
            Dim PATCH_APPLIQUE = Trim(GestionApplication.LectureParametre("APPLICATIONS", "PATCH_APPLIQUE", "NON")) = "OUI"
            If Not PATCH_APPLIQUE Then
                If Not CONNEXION_ADSL Then CONNEXION_ADSL = GestionApplication.SauvegarderValeurRegistre("APPLICATIONS", "CONNEXION_ADSL", True)
                PATCH_APPLIQUE = GestionApplication.SauvegarderValeurRegistre("APPLICATIONS", "PATCH_APPLIQUE", True)
            End If
        Else
            CONNEXION_ADSL = False
        End If

        ECRITURE_FTP = Trim(GestionApplication.LectureParametre("APPLICATIONS", "ECRITURE_FTP", "OUI")) = "OUI"


        ' The default is a date 1000 days before today, formatted in the current culture's short
        ' date format.
        DATE_SIGNALEMENT = GestionApplication.LectureParametre("SECURITE", "DATE_SIGNALEMENT", Date.Now.AddDays(-1000).ToShortDateString)

        COURT_CIRCUIT = True
        CALCUL_AUTOMATIQUE = GestionApplication.LectureParametre("ASPECT", "CALCUL_AUTOMATIQUE", "OUI") = "OUI"
        ARCHIVAGE_CALCUL = GestionApplication.LectureParametre("ASPECT", "ARCHIVAGE_CALCUL", "OUI") = "OUI"
        RATION_MAT = GestionApplication.LectureParametre("ASPECT", "RATION_MAT", "NON") = "OUI"

        URL_APPLI = GestionApplication.LectureParametre("INTERNET", "URL", GestionPwd.Krypt("55>~j} 2/*!$!*i" & Chr(18) & "/*!72 8" & Chr(17) & "r" & Chr(5) & "4'#o:%5382)`" & Chr(34) & "7"), "TOUJOURS", True)
        URL_DATA_FTP = GestionApplication.LectureParametre("INTERNET", "URL_DATA_FTP", GestionPwd.Krypt("55>~j} 2/*!$!*i" & Chr(18) & "/*!72 8" & Chr(17) & "r" & Chr(5) & "4'#o:%5382)`" & Chr(34) & "7"), "TOUJOURS", True)

        NB_URL = 1
        GESTION_MELANGE_CARTE = GestionApplication.LectureParametre("IDENTIFICATION", "MELANGE_CARTE", "NON") = "OUI"
        GESTION_MELANGE_CARTE = False
        NOM_MYRIADE = GestionApplication.LectureParametre("IDENTIFICATION", "NOM_MELANGE_CARTE", "MYRIADE")
        OPTIMISATION_PRIX_REVIENT = GestionApplication.LectureParametre("IDENTIFICATION", "OPTIMISATION_PRIX_REVIENT", "NON") = "OUI"
        ' Val reads the leading number and gives 0 for text that is not numeric. "12abc" gives 12
        ' and "abc" gives 0, so a malformed entry means 0 rather than the default.
        LOT_MINI_MELANGE = Val(GestionApplication.LectureParametre("IDENTIFICATION", "LOT_MINI_MELANGE", "5"))
        RATION_MELANGE_BRUT = GestionApplication.LectureParametre("IDENTIFICATION", "RATION_MELANGE_BRUT", "OUI") = "OUI"
        NB_MAX_CALCULS = Val(GestionApplication.LectureParametre("IDENTIFICATION", "MAX", "200"))

        SQLCE = (GestionApplication.LectureParametre("BASE", "TYPE_BASE", "SQLCE", "ACCESS") = "SQLCE")
        DISQUE_BASE = GestionApplication.LectureParametre("BASE", "DISQUE_BASE", "C:")
        REPERTOIRE_BASE = GestionApplication.LectureParametre("BASE", "REPERTOIRE_BASE", REP_APPLI & "/Bases")
        NOM_BASE = GestionApplication.LectureParametre("BASE", "NOM_BASE")
        NOM_SERVEUR_SQL = GestionApplication.LectureParametre("BASE", "NOM_SERVEUR_SQL", "172.17.1.6\SQLEXPRESS")

        ' A base name ending in MDB, in any case, has its last four characters replaced:
        ' "Data.mdb" becomes "Data.sdf". The folder moves to REP_PROGRAMM\Bases, and both values
        ' are written back so the next read already has the .sdf name.
        If UCase$(Right(NOM_BASE, 3)) = "MDB" Then
            NOM_BASE = Left(NOM_BASE, NOM_BASE.Length - 4) & ".sdf"

            REPERTOIRE_BASE = REP_PROGRAMM & "\Bases"

            Call WritePrivateProfileString("BASE", "REPERTOIRE_BASE", REPERTOIRE_BASE, NOM_FICHIER_INI)
            Call WritePrivateProfileString("BASE", "NOM_BASE", NOM_BASE, NOM_FICHIER_INI)
        End If
        ' Test builds switch to a private copy of the base in REP_APPLI\Bases, overwriting any
        ' earlier copy. That folder is created by ValiderIni.
        If VERSION_TEST And BaseAChanger Then
            System.IO.File.Copy(REPERTOIRE_BASE & "\" & NOM_BASE, REP_APPLI & "\Bases\" & NOM_BASE, True)
            REPERTOIRE_BASE = REP_APPLI & "\Bases"
        End If

        ' &H80000001 is HKEY_CURRENT_USER. The OneDrive folder is looked up in the Environment
        ' value first, then in the older SkyDrive key, then in the OneDrive key.
        Dim OneDrive = LitValeurRegistre(&H80000001, "Environment", "OneDrive")
        If OneDrive = "" Then
            OneDrive = LitValeurRegistre(&H80000001, "Software\Microsoft\SkyDrive", "UserFolder")
            If OneDrive = "" Then OneDrive = LitValeurRegistre(&H80000001, "Software\Microsoft\OneDrive", "UserFolder")
        End If
        If OneDrive = "" Then
            CHEMIN_ONEDRIVE = GestionApplication.LectureParametre("APPLICATIONS", "CHEMIN_ONEDRIVE", OneDrive)
        Else
            CHEMIN_ONEDRIVE = OneDrive
        End If
        GestionApplication.EcritLog(CHEMIN_ONEDRIVE)
        ' SYNC_ONEDRIVE needs a registry value, so a path that comes only from the ini
        ' CHEMIN_ONEDRIVE entry never turns sync on.
        SYNC_ONEDRIVE = (OneDrive <> "") AndAlso Directory.Exists(CHEMIN_ONEDRIVE)

        Dim dropboxDir As String = (REP_USER & "\Dropbox")
        SYNC_DROPBOX = False
        Try

            Dim dropboxInfoJson As String = System.IO.Path.Combine(System.Environment.GetEnvironmentVariable("LocalAppData"), "Dropbox\info.json")
            If Not File.Exists(dropboxInfoJson) Then dropboxInfoJson = System.IO.Path.Combine(System.Environment.GetEnvironmentVariable("AppData"), "Dropbox\info.json")
            If Not File.Exists(dropboxInfoJson) Then
                SYNC_DROPBOX = False
            Else
                ' Splitting the JSON on double quotes puts the first path value at index 5. For
                ' {"personal": {"path": "C:\\Users\\x\\Dropbox"}}, the pieces are "{", "personal",
                ' ": {", "path", ": " and the path itself. Doubled JSON backslashes are then made
                ' single. Any exception, such as a shorter file, is logged and leaves SYNC_DROPBOX
                ' False.
                Dim text As String = File.ReadAllText(dropboxInfoJson).Split(New Char() {""""c})(5)
                CHEMIN_DROPBOX = text.Replace("\\", "\")
                SYNC_DROPBOX = True
            End If
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try

        ' The default is REPERTOIRE_BASE after the MDB and test-copy adjustments above.
        REP_SUNOPSIS = GestionApplication.LectureParametre("APPLICATIONS", "REP_SUNOPSIS", REPERTOIRE_BASE)
        ' This reads the same key as the earlier NOM_SERVEUR_SQL read. When the key is absent,
        ' this default replaces the earlier one.
        NOM_SERVEUR_SQL = GestionApplication.LectureParametre("BASE", "NOM_SERVEUR_SQL", "MINENIX")
        LOGIN_SQL = GestionApplication.LectureParametre("BASE", "LOGIN_SQL", "sa")
        PWD_SQL = GestionApplication.LectureParametre("BASE", "PWD_SQL", "<SQL_PASSWORD>")

        PAYS_DEFAUT = GestionApplication.LectureParametre("PAYS", "PAYS", "FRANCE")
        LANGUE_TXT = GestionApplication.LectureParametre("PAYS", "LANGUE", "FRANCAIS")
        LANGUE_ABBR = "FR"
        ' The date of the last supports update is stored under the APPUIS section, keyed by the
        ' language name read just above.
        DATE_MAJ_APPUIS = GestionApplication.LectureParametre("APPUIS", LANGUE_TXT, "01/01/2010")
        DATE_MAJ_TRADUCTION_INTERNET = GestionApplication.LectureParametre("APPLICATIONS", "DATE_MAJ_TRADUCTION_INTERNET", "01/01/2010")

        LISTE_MODULES = New List(Of Integer)

        If Not GestionInterfaces.ApplicationJalveLio.Icownic Then
            ' The range includes QUANTITE_MODULES + 1. With QUANTITE_MODULES = 3, the keys MODULE1
            ' to MODULE4 are checked, and each one set to OUI adds its number. Under Icownic the
            ' list stays empty.
            For indice = 1 To QUANTITE_MODULES + 1
                If GestionApplication.LectureParametre("MODULE_REGIONAL", "MODULE" & indice, "NON") = "OUI" Then
                    LISTE_MODULES.Add(indice)
                End If
            Next
        End If

        Dim Nettoyage_Appli As Boolean = GestionApplication.LectureParametre("APPLICATIONS", "NETTOYAGE_APPLI", "NON") = "OUI"
        If Not Nettoyage_Appli Then
            UsersManager.GetTechnicienIni()

            ' The stored technician is expected as "name~folder" when no code is known yet. For
            ' "ABC~XYZ", the tilde is at position 4, giving "ABC" and "XYZ". Without a tilde, or
            ' without a db, nothing is resolved. The technician is stored again only when a
            ' nonzero code is found.
            If NOM_TECHNICIEN_INI <> "" And NOM_TECHNICIEN_INI <> "~" And CODE_TECHNICIEN_INI = 0 Then
                intChar = InStr(NOM_TECHNICIEN_INI, "~")
                If intChar Then
                    strIdentificationBase = Left(NOM_TECHNICIEN_INI, intChar - 1)
                    RepSOC = Mid(NOM_TECHNICIEN_INI, intChar + 1)
                    If Not IsNothing(db) Then
                        CODE_TECHNICIEN_INI = TechnicienModel.GetCodeByNomPrenom(strIdentificationBase, RepSOC)
                        Dim monTech As Technicien = TechnicienModel.GetElementByCode(CODE_TECHNICIEN_INI)

                        If CODE_TECHNICIEN_INI <> 0 Then
                            UsersManager.SetTechnicienIni(monTech)
                        End If
                    End If
                End If
            End If
        Else
            ' With NETTOYAGE_APPLI set to OUI, the stored technician is ignored and cleared for
            ' this run.
            NOM_TECHNICIEN_INI = ""
            CODE_TECHNICIEN_INI = 0
        End If
        USINE_PAR_DEFAUT = GestionApplication.LectureParametre("SOCIETE", "USINE_DEFAUT")

        ' These run after all ini values above are in place, ending with the list of last-used
        ' bases.
        MyRegistreManager.ValiderDateProtectionSandifeed()
        CRISTAL_SYSTEM = GestionApplication.LectureStatutCristalSystem()
        MyRegistreManager.ValiderVersionLimite()

        GestionApplication.LectureDerniereBases()

        GestionApplication.EcritLog("Fichier INI lu.")
    End Sub


End Class
