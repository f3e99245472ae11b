' Gathers the start-up and housekeeping routines of the application in one module that works
' mostly on shared globals (the REP_* folders, NOM_FICHIER_INI, and flags such as VERSION_TEST,
' ADMINISTRATEUR or DEVELOPPEUR) rather than on parameters. It detects earlier installations and
' checks the licence password against values computed from the disk serial. It reads and writes
' INI keys through LectureParametre, stores values in the registry, and copies resources, images,
' translation and database files from the executable folder into REP_APPLI. It also imports the
' DOSPR_LIBRA.TXT and DOSPF_LIBRA.TXT exchange files, translates WPF windows by walking their
' logical tree, maintains desktop and start-menu shortcuts, and zips and uploads log files.
Imports System.IO
Imports System.Deployment.Application
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Globalization
Imports System.Threading
Imports System.Xaml
Imports Ionic.Zip


Module GestionApplication

    Private WithEvents _ad As ApplicationDeployment

    ''' <summary>
    ''' Shell32 notification entry point. CreateNewShortcut and CreateShortCut call it with the
    ''' association-changed event so the shell refreshes cached icons after shortcuts are deleted or
    ''' created; the two item arguments are passed as 0 because that event takes no item.
    ''' </summary>
    Private Declare Function SHChangeNotify Lib "Shell32.dll" (ByVal wEventID As Integer, ByVal uFlags As Integer, ByVal dwItem1 As Integer, ByVal dwItem2 As Integer) As Integer
    ' Shell32's event and flag values for SHChangeNotify.
    Private Const SHCNE_ASSOCCHANGED As Integer = &H8000000
    Private Const SHCNF_IDLIST As Integer = 0

    ''' <summary>
    ''' Returns True only when the current SANDIFEED.INI is missing from REP_INI and an older
    ''' SANDEASY.INI is found. If SANDIFEED.INI exists, the search is skipped and the result is
    ''' False.
    ''' </summary>
    Function AncienSandifeedPresent() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim ancienSandifeed As String = ""

        ' REP_PROGRAMM is a shared global, so this call also updates it for every later user of
        ' that variable.
        REP_PROGRAMM = RenvoieDossierProgramme()
        'Vérifie si le fichier sandifeed.ini existe
        If Dir(REP_INI & "\SANDIFEED.INI") = "" Then
            EcritLog("Je recherche un fichier ini...")
            ancienSandifeed = ""
            ' Locations are tried in a fixed order (program folder, then common documents, then
            ' the user's documents), and the first hit wins.
            If Dir(REP_PROGRAMM & "\SDIFEED\SANDEASY.INI") <> "" Then
                ancienSandifeed = REP_PROGRAMM & "\SDIFEED\SANDEASY.INI"
            Else
                If Dir(REP_COMMONDOC & "\SDIFEED\SANDEASY.INI") <> "" Then
                    ancienSandifeed = REP_COMMONDOC & "\SDIFEED\SANDEASY.INI"
                Else
                    If Dir(REP_MESDOCS & "\SDIFEED\SANDEASY.INI") <> "" Then
                        ancienSandifeed = REP_MESDOCS & "\SDIFEED\SANDEASY.INI"

                    End If
                End If
            End If
        End If
        ' ancienSandifeed stays empty both when nothing is found and when SANDIFEED.INI already
        ' exists, so both cases log "no ini" and return False.
        If Not ancienSandifeed = "" Then
            EcritLog("Fichier ini trouvé : " & ancienSandifeed)
            Return True
        Else
            EcritLog("Pas de fichier ini")
            Return False
        End If

    End Function
    ''' <summary>
    ''' Looks for an older executable, first SDIFEED2.exe and then SandEasy2.exe, in an ordered set
    ''' of folders, and judges the switch from its size. A file of at most one mebibyte gives True;
    ''' a larger file, or no file at all, gives False.
    ''' </summary>
    Function BasculeEffectuee() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)


        REP_PROGRAMM = RenvoieDossierProgramme()

        Dim ancienSandifeed As String
        Dim tailleVersionExistante As Long
        Dim informationFichierSdifeed As FileInfo
        ' fileName carries its leading backslash so it can be appended directly to each folder
        ' path.
        Dim fileName As String = "\SDIFEED2.exe"

        ancienSandifeed = ""
        ' The program folder is checked under both SANDIFEED and SDIFEED, while the document
        ' folders are checked only under SDIFEED.
        If Dir(REP_PROGRAMM & "\SANDIFEED" & fileName) <> "" Then
            ancienSandifeed = REP_PROGRAMM & "\SANDIFEED" & fileName
        Else
            If Dir(REP_PROGRAMM & "\SDIFEED" & fileName) <> "" Then
                ancienSandifeed = REP_PROGRAMM & "\SDIFEED" & fileName
            Else
                If Dir(REP_COMMONDOC & "\SDIFEED" & fileName) <> "" Then
                    ancienSandifeed = REP_COMMONDOC & "\SDIFEED" & fileName
                Else
                    If Dir(REP_MESDOCS & "\SDIFEED" & fileName) <> "" Then
                        ancienSandifeed = REP_MESDOCS & "\SDIFEED" & fileName

                    End If
                End If
            End If
        End If
        ' The second name is searched only when no folder held the first one, so SDIFEED2.exe
        ' anywhere takes priority over SandEasy2.exe.
        If ancienSandifeed = "" Then
            fileName = "\SandEasy2.exe"
            If Dir(REP_PROGRAMM & "\SANDIFEED" & fileName) <> "" Then
                ancienSandifeed = REP_PROGRAMM & "\SANDIFEED" & fileName
            Else
                If Dir(REP_PROGRAMM & "\SDIFEED" & fileName) <> "" Then
                    ancienSandifeed = REP_PROGRAMM & "\SDIFEED" & fileName
                Else
                    If Dir(REP_COMMONDOC & "\SDIFEED" & fileName) <> "" Then
                        ancienSandifeed = REP_COMMONDOC & "\SDIFEED" & fileName
                    Else
                        If Dir(REP_MESDOCS & "\SDIFEED" & fileName) <> "" Then
                            ancienSandifeed = REP_MESDOCS & "\SDIFEED" & fileName

                        End If
                    End If
                End If
            End If

        End If

        If Not ancienSandifeed = "" Then
            informationFichierSdifeed = New FileInfo(ancienSandifeed)
            tailleVersionExistante = informationFichierSdifeed.Length

            ' The size is divided by 1024^2 to get mebibytes. 819,200 bytes gives 0.78 and returns
            ' True, and 2,000,000 bytes gives about 1.91 and returns False. Exactly 1,048,576
            ' bytes gives 1, which is not greater than 1, so it returns True.
            If (tailleVersionExistante / 1024 ^ 2) > 1 Then
                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Decides whether the password should be reported. This happens only from February 15th to the
    ''' end of February, never for SERVICE_RUMINANT, and only when DATE_SIGNALEMENT is more than 300
    ''' days old; in that case MOT_DE_PASSE_A_SIGNALER=OUI is stored in the INI before returning
    ''' True.
    ''' </summary>
    Function SignalerPwd() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Month = 2 combined with Day >= 15 limits the window to the second half of February,
        ' which runs to the 29th in a leap year.
        If DateTime.Now.Month = 2 And DateTime.Now.Day >= 15 And Not SERVICE_RUMINANT Then
            If DATE_SIGNALEMENT < DateTime.Now.AddDays(-300) Or MOT_DE_PASSE_A_SIGNALER Then
                ' Only the date condition leads to True. When MOT_DE_PASSE_A_SIGNALER alone is
                ' set, the function falls through to False.
                If DATE_SIGNALEMENT < DateTime.Now.AddDays(-300) Then
                    WritePrivateProfileString("SECURITE", "MOT_DE_PASSE_A_SIGNALER", "OUI", NOM_FICHIER_INI)
                    Return True
                End If
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Returns True when the file REPERTOIRE_BASE\NOM_BASE does not exist, after logging it and
    ''' telling the user the database must be located. Asking for the new location is left to the
    ''' caller.
    ''' </summary>
    Function BaseAbsente() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        If Not File.Exists(REPERTOIRE_BASE & "\" & NOM_BASE) Then
            EcritLog("La base " & REPERTOIRE_BASE & "\" & NOM_BASE & " n'existe pas.")
            MsgBox(TradSansBase("La base") & " " & REPERTOIRE_BASE & "\" & NOM_BASE & " " & TradSansBase("n'existe pas, il va falloir indiquer où se trouve cette base !"))

            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Picks the version string in order of preference: the network deployment's current version
    ''' when the application was installed that way, then the assembly version, then a fixed
    ''' fallback. EnvoieLog puts this value at the start of uploaded log archive names.
    ''' </summary>
    Function RenvoieVersionApplication() As String
        Dim versionApplication As String

        versionApplication = Date.Now.ToOADate.ToString
        If ApplicationDeployment.IsNetworkDeployed Then
            versionApplication = ApplicationDeployment.CurrentDeployment.CurrentVersion.ToString
        Else
            If Not My.Application.Info.Version Is Nothing Then
                versionApplication = My.Application.Info.Version.ToString
            Else
                versionApplication = "1.2.12.0"
            End If
        End If


        Return versionApplication
    End Function
    ''' <summary>
    ''' Checks the licence password held in MOT_DE_PASSE and sets Cause_password_errone: 0 for
    ''' accepted, 1 for wrong, 2 for expired and 3 for a clock set back. Accepted values are
    ''' CreePassword applied to the disk serial from RenvoieNoSerieDd, either for this application
    ''' or for one of four listed application names, or MOT_DE_PASSE_SUIVANT, which is then promoted
    ''' to the current password.
    ''' </summary>
    Function VerifiePasswordSdifeed() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        'Vérifie que la date système n'a pas été changée depuis les dernières connexions
        If Date.Now < DATE_PASSWORD Then
            ' A current date earlier than DATE_PASSWORD is treated as the system clock having been
            ' set back, and gives cause 3.
            MsgBox(TradSansBase("Vous ne devez pas changer la date système si vous voulez pouvoir lancer cette application!"))
            Cause_password_errone = 3
        Else
            ' Before a fixed cut-off date, every start is accepted without comparing any password.
            If Now < #3/1/2016# Then
                EnregistreDateProtectionSdifeed()
                Cause_password_errone = 0
                EcritLog("mot de passe = pwd calcule (< 01/03/2016)")
                Return True
            Else
                ' This computed value is reused further down for the MOT_DE_PASSE_SUIVANT test, so
                ' it is calculated only once per check.
                Dim mot_de_passe_calcule As String = CreePassword(RenvoieNoSerieDd())
                If mot_de_passe_calcule = MOT_DE_PASSE Then
                    EnregistreDateProtectionSdifeed()
                    Cause_password_errone = 0
                    EcritLog("mot de passe = pwd calcule")
                    Return True
                Else
                    ' Passwords generated for other application names are also accepted, so a key
                    ' issued for any of these four names unlocks this application too.
                    Dim listeApplications(3) As String
                    listeApplications(0) = "SANDIFEED"
                    listeApplications(1) = "VIGAFEED"
                    listeApplications(2) = "ICOWNIC"
                    listeApplications(3) = "SYVATRO"

                    ' Each candidate calls RenvoieNoSerieDd again. The first matching name returns
                    ' True and is logged.
                    For Each appli In listeApplications
                        Dim mot_de_passe_appli As String = CreePassword(RenvoieNoSerieDd(), , , appli)
                        If mot_de_passe_appli = MOT_DE_PASSE Then
                            EnregistreDateProtectionSdifeed()
                            Cause_password_errone = 0
                            EcritLog("mot de passe = pwd calcule, appli = " & appli)
                            Return True
                        End If
                    Next

                End If


                ' Reached only when no current password matched. A match on the pending next
                ' password makes it current: PWD takes its value, NEXTPWD is cleared and the
                ' report flag is reset to NON in the INI, so the next start checks against the new
                ' value.
                If mot_de_passe_calcule = MOT_DE_PASSE_SUIVANT Then
                    EcritLog("Mot de passe suivant correct...")
                    MOT_DE_PASSE = MOT_DE_PASSE_SUIVANT
                    MOT_DE_PASSE_SUIVANT = ""
                    WritePrivateProfileString("SECURITE", "PWD", MOT_DE_PASSE, NOM_FICHIER_INI)
                    WritePrivateProfileString("SECURITE", "NEXTPWD", "", NOM_FICHIER_INI)
                    WritePrivateProfileString("SECURITE", "MOT_DE_PASSE_A_SIGNALER", "NON", NOM_FICHIER_INI)
                    EnregistreDateProtectionSdifeed()
                    Cause_password_errone = 0

                    Return True

                Else
                    'Test mot de passe expiré
                    If CreePassword(RenvoieNoSerieDd(), DateTime.Now.AddMonths(-6)) = MOT_DE_PASSE Then
                        ' A password computed with a date six months back that still equals
                        ' MOT_DE_PASSE counts as expired (2) rather than wrong (1). Only the wrong
                        ' case refreshes the protection date, and both cases then call ProposeCle.
                        EcritLog("Le mot de passe vient d'expirer")
                        Cause_password_errone = 2
                    Else
                        EcritLog("Le mot de passe n'est pas bon")
                        EnregistreDateProtectionSdifeed()
                        Cause_password_errone = 1
                    End If
                    ProposeCle()
                End If
                Return False

            End If
        End If
        Return True

    End Function

    ''' <summary>
    ''' Reads the default printer name from a fresh PrinterSettings object, which starts out
    ''' pointing at the system default. Any failure gives an empty string, which is logged like a
    ''' real name.
    ''' </summary>
    Function DefaultPrinterName() As String


        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Dim defaultPrinter As String
        Dim settings2 As New System.Drawing.Printing.PrinterSettings()

        Try
            defaultPrinter = settings2.PrinterName
        Catch ex As Exception
            defaultPrinter = ""
        End Try

        EcritLog("Imprimante par défaut :" & defaultPrinter)

        Return defaultPrinter
    End Function
    ''' <summary>
    ''' Stores ListeDernieresBases under DERNIERES_BASES with keys numbered from 1, in list order.
    ''' Keys numbered above the list count are left untouched in the INI.
    ''' </summary>
    Public Sub EcritureDernieresBases()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        For i As Integer = 0 To ListeDernieresBases.Count - 1
            ' i + 1 is an Integer passed where the key name is a String, so VB converts it; list
            ' index 0 becomes key "1".
            WritePrivateProfileString("DERNIERES_BASES", i + 1, ListeDernieresBases(i), NOM_FICHIER_INI)
        Next i

    End Sub
    ''' <summary>
    ''' Rebuilds ListeDernieresBases from keys 1 to 10, skipping empty entries and paths whose file
    ''' no longer exists, so the list never holds more than ten entries.
    ''' </summary>
    Public Sub LectureDerniereBases()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim baseLue As String = ""

        ListeDernieresBases = New List(Of String)

        For i As Integer = 1 To 10
            ' LectureParametre writes the empty default back when a key is missing, so reading
            ' also creates any absent keys 1 to 10 with empty values.
            baseLue = LectureParametre("DERNIERES_BASES", i, "")
            If Not baseLue = "" Then
                If File.Exists(baseLue) Then
                    ListeDernieresBases.Add(baseLue)
                End If

            End If
        Next i

    End Sub
    ''' <summary>
    ''' Returns the application name to start. In Icownic mode it returns "Icownic". Otherwise it
    ''' returns the registry value named WallobeeName (WallobeeNameTest for test builds), except
    ''' that a stored icownic or polaris, in any letter case, becomes "Sandifeed".
    ''' </summary>
    Public Function StartupName() As String
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim nom As String
        Dim valeurICOWNIC As String

        nom = "WallobeeName"
        Dim configApp As ConfigApplication

        If VERSION_TEST Then
            nom = nom & "Test"
        End If

        configApp = ConfigApplication.Instance

        If configApp.Icownic Then
            Return "Icownic"
        Else
            ' The value name read here never carries the Icownic suffix that
            ' EnregistreNomAppliSandifeed adds in Icownic mode, because that mode returns before
            ' this read.
            valeurICOWNIC = LitValeurRegistre(&H80000001, "Software\Microsoft\Windows\CurrentVersion\WallobeeS2", nom)
            If (LCase(valeurICOWNIC) = "icownic" Or LCase(valeurICOWNIC) = "polaris") Then
                Return "Sandifeed"
            Else
                Return valeurICOWNIC
            End If

        End If

    End Function

    ''' <summary>
    ''' Reads the WallobeeCS flag from the registry. An empty or absent value is handled as a first
    ''' run: OUI is written and True is returned, even when the write fails and only a message is
    ''' shown. Otherwise the result is True only for the exact string OUI.
    ''' </summary>
    Public Function LectureStatutCristalSystem() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim valeurCRISTALSYSTEM As String
        Dim nom As String
        Dim regmachine As Integer

        'Si la clé crystal-system existe :

        regmachine = &H80000001
        nom = "WallobeeCS"

        valeurCRISTALSYSTEM = LitValeurRegistre(regmachine, "Software\Microsoft\Windows\CurrentVersion\WallobeeS2", nom)
        If valeurCRISTALSYSTEM = "" Then
            If Not EcritValeurRegistre(regmachine, "Software\Microsoft\Windows\CurrentVersion\WallobeeS2", nom, "OUI") Then
                MsgBox(Traduire("Impossible d'écrire ce statut Cristal-System dans la base de registre !"))
            End If
            Return True
        Else
            Return (valeurCRISTALSYSTEM = "OUI")
        End If
    End Function


    ''' <summary>
    ''' Recreates the shortcuts through CreateNewShortcut, then reapplies the current application's
    ''' colours. The colour step is skipped when GestionInterfaces or its application object is not
    ''' set.
    ''' </summary>
    Public Sub ModifieIcone()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        CreateNewShortcut()

        EcritLog("modif couleurs")

        If Not IsNothing(GestionInterfaces) Then
            If Not IsNothing(GestionInterfaces.ApplicationJalveLio) Then
                GestionInterfaces.ApplicationJalveLio.ModifierCouleurs()

            End If
        End If
    End Sub
    Private Sub LectureFichierIniHerakles()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        HERACLES_PRESENT = False

    End Sub
    ''' <summary>
    ''' Writes NOM_APPLI to the registry under a value name built from parts: WallobeeName, plus
    ''' Test for test builds, plus Icownic in Icownic mode. A test Icownic build therefore writes
    ''' WallobeeNameTestIcownic, and each combination keeps its own value.
    ''' </summary>
    Sub EnregistreNomAppliSandifeed()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim nom_cle As String

        nom_cle = "WallobeeName"

        If VERSION_TEST Then
            nom_cle = nom_cle & "Test"
        End If

        Dim configApp As ConfigApplication
        configApp = ConfigApplication.Instance

        If configApp.Icownic Then
            nom_cle = nom_cle & "Icownic"
        End If
        If Not EcritValeurRegistre(&H80000001, "Software\Microsoft\Windows\CurrentVersion\WallobeeS2", nom_cle, NOM_APPLI) Then
            MsgBox(Traduire("Impossible d'écrire le nom d'application dans la base de registre !"))

        End If
    End Sub
    ''' <summary>
    ''' Writes to the INI file NOM_FICHIER_INI, not the registry, storing True as OUI and False as
    ''' NON. The input is returned unchanged so the call can sit inside an expression.
    ''' </summary>
    Function SauvegarderValeurRegistre(ByVal nomTypeParametre As String, ByVal nomParametre As String, ByVal valeur As Boolean) As Boolean
        Dim valeurAEcrire As String

        If valeur Then
            valeurAEcrire = "OUI"
            WritePrivateProfileString(nomTypeParametre, nomParametre, valeurAEcrire, Declarations.NOM_FICHIER_INI)
        Else
            valeurAEcrire = "NON"
            WritePrivateProfileString(nomTypeParametre, nomParametre, valeurAEcrire, Declarations.NOM_FICHIER_INI)
        End If

        Return valeur
    End Function
    ''' <summary>
    ''' Reads one INI value, creating it with valeurParDefaut when it is missing. valeurAChanger
    ''' lets a stored value be replaced by the default: the default is written back and returned
    ''' when the stored value starts with valeurAChanger (ignoring case), or when valeurAChanger is
    ''' TOUJOURS and the stored value differs from the default. With isKrypt, writes store
    ''' Krypt(default) and reads return Krypt of the stored text. An empty fileName means
    ''' NOM_FICHIER_INI.
    ''' </summary>
    Function LectureParametre(ByVal nomTypeParametre As String, ByVal nomParametre As String, Optional ByVal valeurParDefaut As String = "", _
                              Optional ByVal valeurAChanger As String = "", Optional ByVal isKrypt As Boolean = False, Optional ByVal fileName As String = "") As String
        Dim valeurRecup As String
        Dim nbcar As Integer
        Dim valeurAEcrire As String = ""

        If fileName = "" Then
            fileName = NOM_FICHIER_INI
        End If
        ' The buffer holds 255 characters, so longer stored values come back truncated to that
        ' length.
        valeurRecup = Space(255)

        ' valeurAEcrire is still empty here, so a missing key returns 0 characters. An existing
        ' key with an empty value also returns 0 and is therefore rewritten with the default.
        nbcar = GetPrivateProfileString(nomTypeParametre, nomParametre, valeurAEcrire, valeurRecup, 255, fileName)
        If nbcar = 0 Then
            'Pas trouvé la valeur
            If valeurAChanger = "" Then
                WritePrivateProfileString(nomTypeParametre, nomParametre, valeurParDefaut, fileName)
                Return valeurParDefaut
            Else
                If (isKrypt) Then
                    ' Only the encoded form is written, while the plain default is returned to the
                    ' caller.
                    valeurAEcrire = Krypt(valeurParDefaut)
                    WritePrivateProfileString(nomTypeParametre, nomParametre, valeurAEcrire, fileName)
                    Return valeurParDefaut

                Else
                    WritePrivateProfileString(nomTypeParametre, nomParametre, valeurParDefaut, fileName)
                    Return valeurParDefaut
                End If

            End If
        Else
            If valeurAChanger = "" Then
                Return Left(valeurRecup, nbcar)
            Else
                If (isKrypt) Then
                    ' In this encoded branch, the prefix test compares the stored, encoded text
                    ' with valeurAChanger as given, while the TOUJOURS test compares it with
                    ' Krypt(valeurParDefaut).
                    If UCase(Left(Left(valeurRecup, nbcar), valeurAChanger.Length)) = UCase(valeurAChanger) Or (valeurAChanger = "TOUJOURS" And Not Left(valeurRecup, nbcar) = Krypt(valeurParDefaut)) Then
                        valeurAEcrire = Krypt(valeurParDefaut)
                        WritePrivateProfileString(nomTypeParametre, nomParametre, valeurAEcrire, fileName)
                        Return valeurParDefaut
                    Else
                        Return Krypt(Left(valeurRecup, nbcar))
                    End If
                Else
                    ' Example: the stored value is ANCIEN_X, valeurAChanger is ancien and the
                    ' default is NOUVEAU. The first six stored characters are ANCIEN, which equals
                    ' the uppercased ancien, so NOUVEAU is written and returned. With
                    ' valeurAChanger TOUJOURS, any stored value other than NOUVEAU would be
                    ' replaced.
                    If UCase(Left(Left(valeurRecup, nbcar), valeurAChanger.Length)) = UCase(valeurAChanger) Or (valeurAChanger = "TOUJOURS" And Not Left(valeurRecup, nbcar) = valeurParDefaut) Then
                        WritePrivateProfileString(nomTypeParametre, nomParametre, valeurParDefaut, fileName)
                        Return valeurParDefaut
                    Else
                        Return Left(valeurRecup, nbcar)
                    End If
                End If
            End If

        End If


    End Function
    ''' <summary>
    ''' After a Yes confirmation, creates the folder tree
    ''' appuis\&lt;Langue.Nom&gt;\&lt;Marque.Nom&gt;\&lt;AtelierX.Nom&gt;\&lt;Production.Nom&gt;,
    ''' plus \&lt;Phase.Nom&gt; for each phase in use, under REP_TRADUCTION for every brand with a
    ''' non-zero code. CreateSubdirectory creates missing intermediate folders and leaves existing
    ''' ones alone, so repeated runs only add what is missing.
    ''' </summary>
    Public Sub CreerArbreAppuis()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim cheminReel As String

        If MsgBox(TraitementChaines.Traduire("Voulez-vous mettre à jour l'arborescence des fichiers d'appui ?"), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            Mouse.OverrideCursor = Cursors.Wait
            Dim listeMarques As List(Of Marque)

            listeMarques = (From mrq In db.Marque
                            Where mrq.Code_marque <> 0
                            Select mrq).ToList
            For Each marque In listeMarques
                Dim listeLangues As List(Of Langue)

                ' Languages and productions are reloaded for every brand, and they do not depend
                ' on it, so every brand gets the same set of sub-folders.
                listeLangues = LangueViewModel.GetListeElements

                Dim listeProduction As List(Of Production)

                listeProduction = ProductionViewModel.GetListeElements

                For Each production In listeProduction
                    Dim listePhases As List(Of Phase)

                    ' A production with no phase in use still gets its own folder, through the
                    ' Else branch below.
                    listePhases = PhaseRepository.GetPhaseUtiliseByProduction(production.Code_production)

                    For Each langue In listeLangues
                        If listePhases.Count > 0 Then
                            For Each phase In listePhases
                                cheminReel = "appuis\" & langue.Nom & "\" & marque.Nom & "\" & production.AtelierX.Nom & "\" & production.Nom & "\" & phase.Nom

                                Dim dirD = New IO.DirectoryInfo(REP_TRADUCTION)
                                dirD.CreateSubdirectory(cheminReel)

                            Next
                        Else
                            cheminReel = "appuis\" & langue.Nom & "\" & marque.Nom & "\" & production.AtelierX.Nom & "\" & production.Nom
                            Dim dirD = New IO.DirectoryInfo(REP_TRADUCTION)
                            dirD.CreateSubdirectory(cheminReel)

                        End If
                    Next
                Next
            Next
            Mouse.OverrideCursor = Cursors.Arrow
            MsgBox(Traduire("Arborescence mise à jour !"))
        End If
    End Sub


    ''' <summary>
    ''' Sets the Icon of the late-bound sender from the current application's icon file. The
    ''' AppIcons folder is first copied from APP_PATH into REP_APPLI when REP_APPLI lacks it.
    ''' Nothing happens when the icon file is absent, and a load failure is logged and sent as an
    ''' error report through EnvoieLog.
    ''' </summary>
    Public Sub ChangerIconeApplication(ByVal sender As Object)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        If Not IsNothing(REP_APPLI) Then
            If Not Directory.Exists(REP_APPLI & "/Images/AppIcons") Then
                If Directory.Exists(APP_PATH & "/Images/AppIcons") Then
                    My.Computer.FileSystem.CopyDirectory(APP_PATH & "/Images/AppIcons", REP_APPLI & "/Images/AppIcons/", True)
                End If
            End If

            If Dir(GestionInterfaces.ApplicationJalveLio.GetIcon) <> "" Then
                EcritLog(GestionInterfaces.ApplicationJalveLio.GetIcon)
                Try
                    sender.Icon = LoadImageFromFile(GestionInterfaces.ApplicationJalveLio.GetIcon)
                    ' DoEvents lets the message loop handle pending messages so the new icon is
                    ' drawn at once.
                    System.Windows.Forms.Application.DoEvents()
                Catch ex As Exception
                    EcritLog(ex.Message)
                    EnvoieLog(True)
                End Try
            End If

        End If

    End Sub
    ''' <summary>
    ''' Deletes entries in REP_LOG whose last access is more than a month old. The single Try around
    ''' the loop means the first entry that cannot be deleted silently stops the sweep for the rest,
    ''' while a failure listing REP_LOG reaches the caller.
    ''' </summary>
    Sub ClearLog()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim tousLesFichiers() As String

        tousLesFichiers = Directory.GetFileSystemEntries(REP_LOG)
        Try
            For Each fichier As String In tousLesFichiers
                If File.GetLastAccessTime(fichier) < Date.Now.AddMonths(-1) Then
                    File.Delete(fichier)
                End If

            Next
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Deletes update files matching maj_&lt;translated "produits"&gt;*.txt in REP_TEMP whose last
    ''' access is more than a month old. Because the pattern goes through Traduire, only files named
    ''' in the current language match, and as in ClearLog the first failing delete ends the loop.
    ''' </summary>
    Sub ClearFichiersMAJ()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim tousLesFichiers() As String
        Dim fichierAExclure As String

        fichierAExclure = REP_TEMP & "/maj_" & Traduire("produits") & "_" & Replace(Date.Now.ToShortDateString, "/", "_") & ".txt"
        tousLesFichiers = Directory.GetFileSystemEntries(REP_TEMP, "maj_" & Traduire("produits") & "*" & ".txt")
        Try
            For Each fichier As String In tousLesFichiers
                If File.GetLastAccessTime(fichier) < Date.Now.AddMonths(-1) Then
                    File.Delete(fichier)
                End If

            Next
        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Imports DOSPR_LIBRA.TXT, then handles DOSPF_LIBRA.TXT. Each DOSPR line is tab-separated:
    ''' column 0 is a formulation code, 1 a minimum incorporation, 2 a nutrient code and 3 a
    ''' nutrient value. Column 1 updates Mini_incorporation of the matching regional products, and
    ''' columns 2 and 3 set NutrimentProduitRegional values for CODE_REGION_BASE. Unknown codes are
    ''' written to ERR_RECUP.TXT and keep the input file for another run.
    ''' </summary>
    Sub RecuperationLibra()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Dim i As Integer
        Dim chaineItem As String
        Dim chaineLue As String
        Dim listeChaines As List(Of String)

        Dim listeproduitsRegionaux As New List(Of ProduitRegional)
        Dim listenutriments As New List(Of Nutriment)

        Dim codeFormCourant As String
        Dim produitRegLibra As ProduitRegional
        Dim nutrLibra As NutrimentProduitRegional
        Dim missinCode As Boolean

        Dim nomFichierLog As String

        ' A DOSPR file left on the desktop is moved into the database folder only when none is
        ' there already. An existing file in REPERTOIRE_BASE takes priority, and the desktop copy
        ' stays where it is.
        If Dir(REPERTOIRE_BASE & "\DOSPR_LIBRA.TXT") = "" Then
            If Not Dir(REP_BUREAU & "\DOSPR_LIBRA.TXT") = "" Then
                FileCopy(REP_BUREAU & "\DOSPR_LIBRA.TXT", REPERTOIRE_BASE & "\DOSPR_LIBRA.TXT")
                Kill(REP_BUREAU & "\DOSPR_LIBRA.TXT")
            End If

        End If

        If Not Dir(REPERTOIRE_BASE & "\DOSPR_LIBRA.TXT") = "" Then
            ' REP_TEMP is joined without a separator here and elsewhere in the module, so it must
            ' end with one.
            nomFichierLog = REP_TEMP & "ERR_RECUP.TXT"
            codeFormCourant = ""
            missinCode = False

            Using LectureCSV As New StreamReader(REPERTOIRE_BASE & "\DOSPR_LIBRA.TXT")

                ' Opening without append truncates the error log, so each import starts a fresh
                ' file headed by the current date and time.
                Using LogErreur As New StreamWriter(REP_TEMP & "ERR_RECUP.TXT")
                    LogErreur.WriteLine(Date.Now.ToString)

                End Using

                While Not LectureCSV.EndOfStream()

                    listeChaines = New List(Of String)
                    chaineLue = LectureCSV.ReadLine()

                    If Not chaineLue = "" Then
                        i = 1
                        ' Manual tab split: consecutive tabs give empty fields, while a trailing
                        ' tab adds none because the loop ends once i passes the length. For
                        ' example, F12<tab>3.5<tab>N7<tab>0.42 gives F12, 3.5, N7 and 0.42.
                        While i <= Len(chaineLue)
                            chaineItem = ""

                            While Not Mid(chaineLue, i, 1) = Chr(9) And i <= Len(chaineLue)
                                chaineItem = chaineItem & Mid(chaineLue, i, 1)
                                i = i + 1
                            End While

                            listeChaines.Add(chaineItem)

                            i = i + 1
                        End While


                        If listeChaines.Count > 0 Then
                            'Récuperation du code formulation
                            If Not codeFormCourant = listeChaines(0) Then
                                ' Products are looked up only when the formulation code changes,
                                ' so consecutive lines with the same code reuse
                                ' listeproduitsRegionaux and apply column 1 again. An unknown code
                                ' leaves that list empty, which also skips the nutrient step for
                                ' its lines.
                                codeFormCourant = listeChaines(0)
                                listeproduitsRegionaux = ProduitRegionalRepository.GetElementByCodeFormulation(listeChaines(0))
                                If listeproduitsRegionaux.Count = 0 Then
                                    'Le code de formulation n'existe pas, on notera les infos dans un fichier log, mais on ne le traite pas
                                    Using LogErreur As New StreamWriter(nomFichierLog, True)
                                        LogErreur.WriteLine(Traduire("Attention, le code formulation ") & listeChaines(0) & Traduire(" n'est pas connu dans ") & NOM_APPLI_AFFICHAGE & " !")

                                    End Using
                                    missinCode = True
                                Else
                                    For Each produitRegLibra In listeproduitsRegionaux
                                        If listeChaines.Count > 1 Then
                                            ' Val reads the leading number with a dot as decimal
                                            ' separator whatever the culture. A zero or
                                            ' non-numeric value leaves Mini_incorporation
                                            ' untouched.
                                            If Not Val(listeChaines(1)) = 0 Then
                                                Dim codeProduitRegional As Integer
                                                Dim elt As ProduitRegional

                                                codeProduitRegional = produitRegLibra.Code_produit_regional
                                                ' The element is fetched again by code before it is
                                                ' changed, and each change is submitted at once.
                                                ' Updated rows get status 2, as modified nutrient
                                                ' rows do, while created nutrient rows get 1.
                                                elt = ProduitRegionalRepository.GetElementByCode(codeProduitRegional, -1)
                                                elt.Mini_incorporation = CSng(Val(listeChaines(1)))
                                                elt.Statut = 2
                                                db.SubmitChanges()
                                            End If
                                        End If
                                    Next
                                End If

                            End If

                            ' listenutriments is reloaded only on lines with at least three
                            ' columns. On shorter lines the previous list stays, but the Count > 3
                            ' test below prevents its use.
                            If listeChaines.Count > 2 Then
                                'Récuperation du code nutriment
                                listenutriments = NutrimentRepository.GetElementByCodeFormulation(listeChaines(2))
                                If listenutriments.Count = 0 Then
                                    'Le code nutriment n'existe pas, on notera les infos dans un fichier log, mais on ne le traite pas
                                    Dim logErreur3 As New StreamWriter(nomFichierLog, True)
                                    logErreur3.WriteLine(Traduire("Attention, le code nutriment ") & listeChaines(2) & Traduire(" n'est pas connu dans ") & NOM_APPLI_AFFICHAGE & " !")
                                    logErreur3.Close()
                                    missinCode = True
                                End If
                            End If
                            If listenutriments.Count > 0 Then
                                If listeChaines.Count > 3 Then
                                    'Récuperation de la valeur nutritionnelle de chaque nutriment
                                    For Each produitRegLibra In listeproduitsRegionaux
                                        For Each nutriment In listenutriments
                                            If Not IsNothing(nutriment.ParametreNutriment) Then
                                                ' SingleOrDefault expects at most one row per
                                                ' product, base region and nutrient; finding none
                                                ' leads to an insert.
                                                Dim nutrtimentSearch As NutrimentProduitRegional = (From nutr In db.NutrimentProduitRegional
                                                                                                    Where nutr.Code_produit_regional = produitRegLibra.Code_produit_regional And nutr.Code_region = CODE_REGION_BASE And nutr.Code_nutriment = nutriment.Code_nutriment
                                                                                                    Select nutr).SingleOrDefault
                                                ' An existing row keeps its old value in
                                                ' Valeur_precedente before being overwritten. The
                                                ' new value is column 3 times the nutrient's
                                                ' Coeff_formulation, so 0.42 with a coefficient of
                                                ' 10 gives 4.2.
                                                If Not IsNothing(nutrtimentSearch) Then
                                                    'On le modifie
                                                    nutrtimentSearch.Valeur_precedente = nutrtimentSearch.Valeur
                                                    nutrtimentSearch.Valeur = CType(Val(listeChaines(3)) * nutriment.ParametreNutriment.Coeff_formulation, Single?)
                                                    nutrtimentSearch.Statut = 2
                                                Else
                                                    'On le crée
                                                    nutrLibra = New NutrimentProduitRegional With {
                                                        .Code_produit_regional = produitRegLibra.Code_produit_regional,
                                                        .Code_region = CODE_REGION_BASE,
                                                        .Code_nutriment = nutriment.Code_nutriment,
                                                        .Valeur = CType(Val(listeChaines(3)) * nutriment.ParametreNutriment.Coeff_formulation, Single?),
                                                        .Statut = 1
                                                    }

                                                    db.NutrimentProduitRegional.InsertOnSubmit(nutrLibra)

                                                End If
                                                ' Changes are submitted per nutrient and product, so
                                                ' an exception partway through the file leaves
                                                ' earlier lines saved.
                                                db.SubmitChanges()
                                            End If

                                        Next
                                    Next
                                End If
                            End If

                        End If
                    End If

                End While
            End Using

            ' The input is deleted only when every code was known. Otherwise it stays and the next
            ' run imports it again, recomputing the same values and setting Valeur_precedente to
            ' the value just written.
            If Not missinCode Then
                ' Le traitement a bien été réalisé, on efface le fichier DOSPR_LIBRA.TXT
                File.Delete(REPERTOIRE_BASE & "\DOSPR_LIBRA.TXT")

            Else
                MsgBox(Traduire("Il y a des problèmes, vous devez saisir les codes de formulation manquants pour régler ces problèmes !"))
                Dim erreurRecup As New ErreurRecuperation

                erreurRecup.ShowDialog()
            End If
        End If

        ' When the database folder already holds a DOSPF file, the desktop one is moved in only if
        ' the user agrees to discard the old one. The question is not asked when both folders are
        ' the same.
        If Not Dir(REP_BUREAU & "\DOSPF_LIBRA.TXT") = "" Then
            If Dir(REPERTOIRE_BASE & "\DOSPF_LIBRA.TXT") = "" Then
                FileCopy(REP_BUREAU & "\DOSPF_LIBRA.TXT", REPERTOIRE_BASE & "\DOSPF_LIBRA.TXT")
                Kill(REP_BUREAU & "\DOSPF_LIBRA.TXT")
            Else
                If Not REPERTOIRE_BASE = REP_BUREAU Then
                    MsgBox(Traduire("Un fichier en provenance de LIBRA a été déposé sur le bureau.") & vbCrLf &
                           Traduire("Je ne peux pas le traiter car l'ancien fichier est toujours là !") & vbCrLf & "(" &
                           REPERTOIRE_BASE & "\DOSPF_LIBRA.TXT)")
                    If MsgBox(Traduire("Voulez-vous que je supprime l'ancien ?"), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        Kill(REPERTOIRE_BASE & "\DOSPF_LIBRA.TXT")
                        FileCopy(REP_BUREAU & "\DOSPF_LIBRA.TXT", REPERTOIRE_BASE & "\DOSPF_LIBRA.TXT")
                        Kill(REP_BUREAU & "\DOSPF_LIBRA.TXT")
                    End If

                End If
            End If
        End If

        If Not Dir(REPERTOIRE_BASE & "\DOSPF_LIBRA.TXT") = "" Then
            ' Unless ADMINISTRATEUR, EST_RESPONSABLE_NATION or EST_RESPONSABLE_REGION is set, the
            ' file is deleted. A No answer to the question leaves it in place, so the question
            ' comes back on the next call.
            If Not ADMINISTRATEUR And Not EST_RESPONSABLE_NATION And Not EST_RESPONSABLE_REGION Then
                MsgBox(Traduire("Vous n'êtes pas responsable client, il est impossible de récupérer un fichier DOSPFlibra, je l'efface"))
                Kill(REPERTOIRE_BASE & "\DOSPF_LIBRA.TXT")
            ElseIf MsgBox(Traduire("Un fichier en provenance de la formulation est présent, voulez-vous le traiter ?"), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                Dim convFormul As New FormulesLIBRA

                convFormul.ShowDialog()

            End If


        End If


    End Sub
    ''' <summary>
    ''' Copies files shipped beside the executable into REP_APPLI, but only when REP_EXECUTABLE and
    ''' REP_APPLI differ. The files are Ressources, Images, the translation database, the empty
    ''' database, the creation script and the data update archive. Existing files are mostly
    ''' replaced only when the shipped copy is newer or, for images, differs in size.
    ''' </summary>
    Public Sub CopierRessources()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim listeAppName() As String


        If Not IsNothing(REP_APPLI) Then
            If REP_EXECUTABLE <> REP_APPLI Then
                Try
                    ' A missing Ressources folder is copied, and the block below then copies it
                    ' again with overwrite, so Ressources is refreshed from REP_EXECUTABLE on
                    ' every call. Failures in this block are ignored.
                    If Not Directory.Exists(REP_APPLI & "/Ressources") Then
                        If Directory.Exists(REP_EXECUTABLE & "/Ressources") Then
                            My.Computer.FileSystem.CopyDirectory(REP_EXECUTABLE & "/Ressources", REP_APPLI & "/Ressources/", True)
                        End If

                    End If
                    If Directory.Exists(REP_EXECUTABLE & "/Ressources") Then
                        ' The helper executable is placed on the desktop once, and an existing
                        ' desktop copy is never replaced.
                        If Not File.Exists(REP_BUREAU & "/TeamviewerQS.exe") Then
                            If File.Exists(REP_EXECUTABLE & "/Ressources/TeamviewerQS.exe") Then
                                File.Copy(REP_EXECUTABLE & "/Ressources/TeamviewerQS.exe", REP_BUREAU & "/TeamviewerQS.exe")
                            End If


                        End If

                        My.Computer.FileSystem.CopyDirectory(REP_EXECUTABLE & "/Ressources", REP_APPLI & "/Ressources/", True)

                    End If
                Catch ex As Exception

                End Try

                'copie du répertoire Images
                If Not Directory.Exists(REP_APPLI & "/Images") Or Not Directory.Exists(REP_APPLI & "/Images/imagesmamelles") Or Not Directory.Exists(REP_APPLI & "/Images/Logos") Or Not Directory.Exists(REP_APPLI & "/Images/Evremex") Then
                    ' If any of the four key image folders is missing, the whole Images tree is
                    ' copied with overwrite. Otherwise the listed sub-folders and the top-level
                    ' files are synchronised one by one.
                    If Directory.Exists(REP_EXECUTABLE & "/Images") Then
                        My.Computer.FileSystem.CopyDirectory(REP_EXECUTABLE & "/Images", REP_APPLI & "/Images/", True)
                    End If
                Else
                    If Directory.Exists(REP_EXECUTABLE & "/Images") Then
                        'vérification également de quel dossier a ete copié ou etait deja present.
                        Dim listeDossierToCopyOrUpdate() As String
                        Dim listeFiles() As String
                        Dim listeFilesExe() As String

                        ' Only these sub-folders are synchronised; other folders under Images are
                        ' refreshed only by the full copy above.
                        listeDossierToCopyOrUpdate = {"Logos", "Indicateurs", "imagesmamelles", "Objets", "Picto", "Evremex", "IndicateursIcownic", "Icownic", "AppIcons"}

                        For Each dossier In listeDossierToCopyOrUpdate
                            Dim fileName As String

                            If Directory.Exists(REP_EXECUTABLE & "/Images/" & dossier) Then
                                listeFilesExe = Directory.GetFileSystemEntries(REP_EXECUTABLE & "/Images/" & dossier)
                                For Each filenEx In listeFilesExe
                                    If Not Directory.Exists(REP_APPLI & "/Images/" & dossier) Then
                                        Directory.CreateDirectory(REP_APPLI & "/Images/" & dossier)
                                    End If
                                    ' The file name is recovered by stripping the folder prefix
                                    ' followed by a backslash. This relies on each returned entry
                                    ' ending in \<name> after the forward-slash path passed in.
                                    fileName = filenEx.Replace(REP_EXECUTABLE & "/Images/" & dossier & "\", "")
                                    If Not File.Exists(REP_APPLI & "/Images/" & dossier & "/" & fileName) Then
                                        File.Copy(REP_EXECUTABLE & "/Images/" & dossier & "/" & fileName, REP_APPLI & "/Images/" & dossier & "/" & fileName)
                                    Else
                                        'vérifier si le fichier a la meme taille
                                        Dim fi As New IO.FileInfo(REP_APPLI & "/Images/" & dossier & "/" & fileName)
                                        Dim fi2 As New IO.FileInfo(REP_EXECUTABLE & "/Images/" & dossier & "/" & fileName)
                                        ' Files are compared by size only. A shipped file of a
                                        ' different size replaces the local one, while a changed
                                        ' file of identical size is kept.
                                        If fi.Length <> fi2.Length Then
                                            File.Delete(REP_APPLI & "/Images/" & dossier & "/" & fileName)
                                            File.Copy(REP_EXECUTABLE & "/Images/" & dossier & "/" & fileName, REP_APPLI & "/Images/" & dossier & "/" & fileName)
                                        End If

                                    End If

                                Next
                            End If

                        Next
                        ' Top-level files of Images follow the same rule: copy when missing,
                        ' replace when the size differs.
                        listeFiles = Directory.GetFiles(REP_EXECUTABLE & "/Images")
                        For Each fichierCourant In listeFiles
                            Dim fileName As String

                            fileName = fichierCourant.Replace(REP_EXECUTABLE & "/Images\", "")

                            If Not File.Exists(REP_APPLI & "/Images/" & fileName) Then
                                File.Copy(REP_EXECUTABLE & "/Images/" & fileName, REP_APPLI & "/Images/" & fileName)
                            Else
                                'vérifier si le fichier a la meme taille
                                Dim fi As New IO.FileInfo(REP_APPLI & "/Images/" & fileName)
                                Dim fi2 As New IO.FileInfo(REP_EXECUTABLE & "/Images/" & fileName)
                                If fi.Length <> fi2.Length Then
                                    File.Delete(REP_APPLI & "/Images/" & fileName)
                                    File.Copy(REP_EXECUTABLE & "/Images/" & fileName, REP_APPLI & "/Images/" & fileName)
                                End If


                            End If
                        Next
                    End If
                End If

                ' Icon cleanup depends on the mode. Icownic mode deletes the Cynobex, Syvatro and
                ' Ration icons, and every other mode deletes the Icownic icon.
                If GestionInterfaces.ApplicationJalveLio.Icownic Then
                    listeAppName = {REP_APPLI & "/Images/AppIcons/Cynobex.ico", REP_APPLI & "/Images/AppIcons/Syvatro.ico", REP_APPLI & "/Images/AppIcons/Ration.ico"}

                    For Each name In listeAppName
                        If File.Exists(name) Then
                            File.Delete(name)
                        End If
                    Next
                Else
                    If File.Exists(REP_APPLI & "/Images/AppIcons/Icownic.ico") Then
                        File.Delete(REP_APPLI & "/Images/AppIcons/Icownic.ico")
                    End If
                End If


                'Récupération de la traduction (en retirant des fichiers sdf qui traînent dans le répertoire executable)...
                If File.Exists(REP_TRADUCTION & "/Traduction.sdf") Then
                    Try
                        ' The executable's translation database replaces the one in REP_TRADUCTION
                        ' only when its last write time is later. Any copy in REP_COMMONDOC is
                        ' then deleted, and failures here are ignored.
                        If File.Exists(REP_EXECUTABLE & "/Traduction.sdf") Then
                            If File.GetLastWriteTime(REP_EXECUTABLE & "/Traduction.sdf") > File.GetLastWriteTime(REP_TRADUCTION & "/Traduction.sdf") Then
                                My.Computer.FileSystem.CopyFile(REP_EXECUTABLE & "/Traduction.sdf", REP_TRADUCTION & "/Traduction.sdf", True)
                            End If
                        End If
                        File.Delete(REP_COMMONDOC & "/Traduction.sdf")

                    Catch ex As Exception

                    End Try

                Else
                    'Si il n'y avait pas de fichier sdf dans le repertoire de traduction et qu'il y en avait un dans l'exe, on le copie
                    If File.Exists(REP_EXECUTABLE & "/Traduction.sdf") Then
                        My.Computer.FileSystem.CopyFile(REP_EXECUTABLE & "/Traduction.sdf", REP_TRADUCTION & "/Traduction.sdf", True)
                    End If
                End If

                ' A translation database dropped on the desktop always overrides REP_TRADUCTION
                ' and is then removed from the desktop.
                If File.Exists(REP_BUREAU & "/Traduction.sdf") Then
                    Try
                        If File.Exists(REP_BUREAU & "/Traduction.sdf") Then
                            My.Computer.FileSystem.CopyFile(REP_BUREAU & "/Traduction.sdf", REP_TRADUCTION & "/Traduction.sdf", True)
                        End If
                        File.Delete(REP_BUREAU & "/Traduction.sdf")

                    Catch ex As Exception

                    End Try

                End If


                EcritLog(REP_APPLI)

                EcritLog(File.Exists(REP_EXECUTABLE & "/BaseVide.sdf"))
                EcritLog(REP_EXECUTABLE)


                'Une base vide est disponible
                If File.Exists(REP_EXECUTABLE & "/BaseVide.sdf") Then

                    ' The empty database is copied only when it is absent from REP_APPLI\Bases; an
                    ' existing one is never refreshed.
                    If Not File.Exists(REP_APPLI & "/Bases/BaseVide.sdf") Then
                        Try
                            EcritLog("Je copie la base vide")
                            My.Computer.FileSystem.CopyFile(REP_EXECUTABLE & "/BaseVide.sdf", REP_APPLI & "/Bases/BaseVide.sdf", True)
                        Catch ex As Exception
                            EcritLog(ex.Message)
                        End Try


                    End If

                End If

                ' The script named by VersionApplication.GetNomScriptCreation is replaced when the
                ' executable's copy has a later write time, and is copied outright when REP_APPLI
                ' has none.
                If File.Exists(REP_APPLI & "/" & VersionApplication.GetNomScriptCreation) Then
                    'Si le script de création du rep_appli est plus ancien que celui de l'exécutable, on le remplace
                    If File.Exists(REP_EXECUTABLE & "/" & VersionApplication.GetNomScriptCreation) Then
                        If File.GetLastWriteTime(REP_EXECUTABLE & "/" & VersionApplication.GetNomScriptCreation) > File.GetLastWriteTime(REP_APPLI & "/" & VersionApplication.GetNomScriptCreation) Then
                            My.Computer.FileSystem.CopyFile(REP_EXECUTABLE & "/" & VersionApplication.GetNomScriptCreation, REP_APPLI & "/" & VersionApplication.GetNomScriptCreation, True)

                        End If
                    End If

                Else
                    My.Computer.FileSystem.CopyFile(REP_EXECUTABLE & "/" & VersionApplication.GetNomScriptCreation, REP_APPLI & "/" & VersionApplication.GetNomScriptCreation, True)
                End If

                ' date_maj_donnees.txt acts as a marker: its last write time records when
                ' maj_donnees.zip was last copied. A shipped archive newer than the marker is
                ' copied again and the marker is rewritten with the current time.
                If Not File.Exists(REP_APPLI & "\date_maj_donnees.txt") Then
                    If File.Exists(REP_EXECUTABLE & "/maj_donnees.zip") Then
                        My.Computer.FileSystem.CopyFile(REP_EXECUTABLE & "/maj_donnees.zip", REP_APPLI & "\maj_donnees.zip", True)
                        Using ecritureFichier As New StreamWriter(REP_APPLI & "\date_maj_donnees.txt")
                            ecritureFichier.Write(DateTime.Now)

                        End Using
                    End If

                Else
                    If File.Exists(REP_EXECUTABLE & "/maj_donnees.zip") Then
                        If File.GetLastWriteTime(REP_EXECUTABLE & "/maj_donnees.zip") > File.GetLastWriteTime(REP_APPLI & "/date_maj_donnees.txt") Then
                            My.Computer.FileSystem.CopyFile(REP_EXECUTABLE & "/maj_donnees.zip", REP_APPLI & "\maj_donnees.zip", True)
                            Using ecritureFichier As New StreamWriter(REP_APPLI & "\date_maj_donnees.txt")
                                ecritureFichier.Write(DateTime.Now)
                            End Using

                        End If
                    End If

                End If

            End If

        End If

    End Sub
    ''' <summary>
    ''' Removes every top-level "AT - *.pdf" file in REP_APPLI. Finding at least one also deletes
    ''' the Cynobex, Syvatro and Jallator folders recursively. Errors are logged, not raised.
    ''' </summary>
    Public Sub NettoyerAppuis()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            If Not IsNothing(REP_APPLI) Then
                Dim fichiersRep() As String
                Dim erreurTrouvee As Boolean

                erreurTrouvee = False

                fichiersRep = Directory.GetFiles(REP_APPLI, "AT - *.pdf", SearchOption.TopDirectoryOnly)

                If fichiersRep.Any Then
                    erreurTrouvee = True
                End If
                'Supprimer tous les fichiers "AT - *.pdf" dans le rep_appli
                For Each fichierADetruire In fichiersRep
                    File.Delete(fichierADetruire)
                Next
                'si une erreur a été trouvée, on supprime les répertoires de traduction du client afin de les laisser se re-synchroniser...
                If erreurTrouvee Then
                    If Directory.Exists(REP_APPLI & "\Cynobex") Then
                        Directory.Delete(REP_APPLI & "\Cynobex", True)

                    End If
                    If Directory.Exists(REP_APPLI & "\Syvatro") Then
                        Directory.Delete(REP_APPLI & "\Syvatro", True)

                    End If
                    If Directory.Exists(REP_APPLI & "\Jallator") Then
                        Directory.Delete(REP_APPLI & "\Jallator", True)

                    End If
                End If

            End If

        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)
        End Try

    End Sub
    ''' <summary>
    ''' Handles three call modes. erreur alone copies the current log into REP_TEMP\Envoie_log under
    ''' a unique name and stops there, and does nothing at all for DEVELOPPEUR. No flags, or
    ''' plantage, zips every .txt file in that folder and uploads the archive, falling back to mail;
    ''' plantage first closes the trace listeners. Without a connection, only the erreur copy is
    ''' made, keeping logs for a later send.
    ''' </summary>
    Public Sub EnvoieLog(Optional ByVal erreur As Boolean = False, Optional ByVal plantage As Boolean = False)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        Dim reponse As String
        Dim nomFichier As String

        Try
            If erreur Then
                If DEVELOPPEUR Then Exit Sub
            End If

            If Not Directory.Exists(REP_TEMP & "Envoie_log") Then
                Directory.CreateDirectory(REP_TEMP & "Envoie_log")
            End If

            If CONNEXION_ADSL_OUVERTE Then
                If plantage Then
                    ' Closing the trace listeners flushes and releases them before the log is
                    ' copied and zipped, and ends further tracing.
                    Trace.Listeners.Clear()
                    System.Diagnostics.Trace.Close()
                End If

                If erreur Then
                    ' Left(..., Length - 4) strips a four-character extension, and the OLE
                    ' Automation date, fraction included, makes the name unique. For example,
                    ' TECH_trace.txt becomes TECH_trace45123.5625.TXT.
                    nomFichier = Left(NOM_TECHNICIEN_BASE & "_" & NOM_LOG, (NOM_TECHNICIEN_BASE & "_" & NOM_LOG).Length - 4) & Date.Now.ToOADate & ".TXT"
                    File.Copy(REP_LOG & "\" & NOM_LOG, REP_TEMP & "Envoie_log\" & nomFichier, True)
                End If

                If plantage Or Not erreur Then
                    Dim listeFichiersLogs() As String
                    Dim nomLogZip As String

                    listeFichiersLogs = Directory.GetFiles(REP_TEMP & "Envoie_log", "*.txt")
                    ' Exit Sub leaves without building a zip when there is nothing to send.
                    If listeFichiersLogs.Count = 0 Then Exit Sub

                    ' The archive name starts with RenvoieVersionApplication and the technician
                    ' name, followed by the OLE date for uniqueness.
                    nomLogZip = RenvoieVersionApplication() & "-" & NOM_TECHNICIEN_BASE & Date.Now.ToOADate & ".ZIP"

                    Using zipFile As ZipFile = New ZipFile()

                        zipFile.Comment = "SOLVIVIA Innovation - Jean Dupont"

                        For Each fichier In listeFichiersLogs
                            ' AddFile with an empty directory path stores each log at the root of
                            ' the archive.
                            If Not Dir(fichier) = "" Then
                                zipFile.AddFile(fichier, String.Empty)
                            End If
                        Next
                        zipFile.Save(REP_TEMP & "Envoie_log\" & nomLogZip)

                    End Using


                    ' ControleURLAccessibleEcriture returns a base address, or an empty string
                    ' when no site can be written to. A non-empty result sends the archive to its
                    ' clients/Log/ folder.
                    reponse = ControleURLAccessibleEcriture(URLEcriture.SolviviaNouveau)
                    If Not reponse = "" Then
                        'Le site où nous allons écrire est accessible.
                        If EcritureFichier(REP_TEMP & "Envoie_log\" & nomLogZip, nomLogZip, reponse & "/clients/Log/", False) Then
                            ' Local files are deleted only after EcritureFichier reports success.
                            File.Delete(REP_TEMP & "Envoie_log\" & nomLogZip)
                            For Each fichier In listeFichiersLogs
                                File.Delete(fichier)
                            Next
                        End If

                    Else
                        'on essaie d'envoyer le log par mail...
                        If EnvoieMessageParMail("logs@support.example", "Log", NOM_TECHNICIEN_BASE, REP_TEMP & "Envoie_log\" & nomLogZip, False, True) Then
                            File.Delete(REP_TEMP & "Envoie_log\" & nomLogZip)
                            For Each fichier In listeFichiersLogs
                                File.Delete(fichier)
                            Next


                        Else
                            'Si l'envoi du log n'a pas marché... tant pis... on le refera plus tard
                            Dim listeFichiersZip() As String
                            Dim listeFichierTmp() As String

                            ' When both upload and mail fail, the .zip and .tmp files are removed
                            ' but the .txt logs stay, so the next call builds a new archive from
                            ' them.
                            listeFichiersZip = Directory.GetFiles(REP_TEMP & "Envoie_log", "*.zip")
                            If listeFichiersZip.Count = 0 Then
                                Exit Sub
                            End If
                            Try
                                For Each fichier In listeFichiersZip
                                    File.Delete(fichier)
                                Next
                            Catch ex As Exception

                            End Try

                            listeFichierTmp = Directory.GetFiles(REP_TEMP & "Envoie_log", "*.tmp")
                            If listeFichierTmp.Count = 0 Then
                                Exit Sub
                            End If
                            Try
                                For Each fichier In listeFichierTmp
                                    File.Delete(fichier)
                                Next
                            Catch ex As Exception

                            End Try

                        End If

                    End If

                End If

            Else
                'on a pas de connexion internet... On met de coté le log juste sur le pc
                If erreur Then
                    ' Offline, an error copy is kept locally. The forward slash here and the
                    ' backslash in the online branch name the same file on Windows.
                    nomFichier = Left(NOM_TECHNICIEN_BASE & "_" & NOM_LOG, (NOM_TECHNICIEN_BASE & "_" & NOM_LOG).Length - 4) & Date.Now.ToOADate & ".TXT"
                    File.Copy(REP_LOG & "/" & NOM_LOG, REP_TEMP & "Envoie_log\" & nomFichier, True)

                End If
            End If
        Catch ex As Exception

            Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)
        End Try


    End Sub
    ''' <summary>
    ''' Translates a WPF window or page in place, late-bound through Object. When GestionInterfaces
    ''' exists, it first sets the font by mode. It then walks all logical descendants and passes
    ''' each String text, content, tooltip, header, DataGrid column header, tab header and menu
    ''' header through Traduire. Nothing is translated when LANGUE_TXT is FRANCAIS, unless
    ''' DEVELOPPEUR is set.
    ''' </summary>
    Public Sub TraduireForm(ByVal form As Object)
        If Not IsNothing(GestionInterfaces) Then
            If GestionInterfaces.ApplicationJalveLio.Icownic Then
                form.FontFamily = New FontFamily("Calibri")
            Else
                form.FontFamily = New FontFamily("Segoe UI")

            End If


            If LANGUE_TXT = "FRANCAIS" And Not DEVELOPPEUR Then Exit Sub
            EcritLog("Traduction de la forme " & form.Name)
            Dim listeControls As List(Of Object)

            listeControls = FindVisualChildren(form)


            For Each ctrl As Object In listeControls
                If TypeOf (ctrl) Is TextBlock Then
                    If Not ctrl.Text.ToString = "" Then
                        ctrl.Text = TraitementChaines.Traduire(CStr(ctrl.Text), ParcourirProjet)
                    End If

                End If
                ' Content is translated only when it is a plain String; content that is another
                ' element is reached by the tree walk instead.
                If TypeOf (ctrl) Is CheckBox Or TypeOf (ctrl) Is RadioButton Or TypeOf (ctrl) Is Button Then
                    If TypeOf ctrl.Content Is String Then
                        ctrl.Content = TraitementChaines.Traduire(CStr(ctrl.Content), ParcourirProjet)
                    End If

                End If
                ' Button, Image and Grid tooltips are handled here and excluded from the generic
                ' ToolTip step below, so each tooltip is translated only once.
                If TypeOf (ctrl) Is Button Or TypeOf (ctrl) Is Image Or TypeOf (ctrl) Is Grid Then
                    If Not IsNothing(ctrl.ToolTip) Then
                        If TypeOf ctrl.ToolTip Is String AndAlso Not ctrl.Tooltip.ToString = "" Then
                            ctrl.ToolTip = TraitementChaines.Traduire(CStr(ctrl.ToolTip), ParcourirProjet)

                        End If
                    End If

                End If
                If TypeOf (ctrl) Is GroupBox Then
                    If TypeOf ctrl.Header Is String Then
                        ctrl.Header = TraitementChaines.Traduire(CStr(ctrl.Header), ParcourirProjet)
                    End If
                End If
                ' DataGrid columns are not part of the logical tree, so each grid's columns are
                ' visited directly.
                If TypeOf (ctrl) Is DataGrid Then
                    For Each col In ctrl.Columns
                        If TypeOf col.Header Is String Then
                            col.Header = Traduire(CStr(col.Header), ParcourirProjet)
                        End If
                    Next

                End If
                If TypeOf (ctrl) Is TabControl Then
                    ' Only TabItem entries with a String header are changed; other item types are
                    ' left alone.
                    For i As Integer = 0 To CType(ctrl, TabControl).Items.Count - 1
                        If TypeOf CType(ctrl, TabControl).Items(i) Is TabItem AndAlso TypeOf CType(ctrl, TabControl).Items(i).Header Is String Then
                            CType(ctrl, TabControl).Items(i).Header = TraitementChaines.Traduire(CStr(CType(ctrl, TabControl).Items(i).Header), ParcourirProjet)
                        End If

                    Next
                End If
                ' Menu items go through ChangerMenuItem, which recurses into nested sub-menus.
                If TypeOf (ctrl) Is Menu Then
                    For i As Integer = 0 To CType(ctrl, Menu).Items.Count - 1
                        If TypeOf CType(ctrl, Menu).Items(i) Is MenuItem Then
                            ChangerMenuItem(CType(CType(ctrl, Menu).Items(i), MenuItem))
                        End If

                    Next
                End If
                ' Any other element with a ToolTip property gets its tooltip translated here,
                ' whatever its type.
                If HasProperty(ctrl, "ToolTip") And Not (TypeOf (ctrl) Is Button Or TypeOf (ctrl) Is Image Or TypeOf (ctrl) Is Grid) Then
                    If Not IsNothing(ctrl.ToolTip) Then
                        If TypeOf ctrl.ToolTip Is String AndAlso Not ctrl.Tooltip.ToString = "" Then
                            ctrl.ToolTip = TraitementChaines.Traduire(CStr(ctrl.ToolTip), ParcourirProjet)

                        End If
                    End If

                End If



            Next
        End If

    End Sub
    ''' <summary>
    ''' Uses reflection to test for a public property with the given name on the object's runtime
    ''' type. This lets TraduireForm handle ToolTip on elements of any class.
    ''' </summary>
    Public Function HasProperty(ByVal obj As Object, ByVal propertyName As String) As Boolean
        Return Not IsNothing(obj.GetType().GetProperty(propertyName))
    End Function
    ''' <summary>
    ''' Walks the logical tree through LogicalTreeHelper, depth first, listing each child before its
    ''' own descendants. Non-element children such as string content are listed but not descended
    ''' into, and a Nothing argument gives an empty list.
    ''' </summary>
    Public Function FindVisualChildren(ByVal depObj As DependencyObject) As List(Of Object)
        Dim liste As List(Of Object) = New List(Of Object)
        If (Not depObj Is Nothing) Then
            For Each child In LogicalTreeHelper.GetChildren(depObj)
                If child IsNot Nothing Then liste.Add(child)

                If Not IsNothing(TryCast(child, DependencyObject)) Then
                    For Each elt In FindVisualChildren(CType(child, DependencyObject))
                        liste.Add(elt)
                    Next
                End If

            Next
        End If
        Return liste
    End Function
    ''' <summary>
    ''' Translates nested items first and then the item's own header, so the whole sub-menu tree is
    ''' covered. CStr requires each header to be convertible to a string.
    ''' </summary>
    Sub ChangerMenuItem(ByVal item As MenuItem)
        For i As Integer = 0 To item.Items.Count - 1
            If TypeOf item.Items(i) Is MenuItem Then
                ChangerMenuItem(CType(item.Items(i), MenuItem))

            End If
        Next
        item.Header = TraitementChaines.Traduire(CStr(item.Header), ParcourirProjet)

    End Sub
    ''' <summary>
    ''' Maintains the desktop and start-menu shortcuts of the current application. It removes old
    ''' appref-ms links and, for test builds, creates a one-time test shortcut. It then deletes
    ''' other applications' shortcuts from both desktops and the start-menu folder, and creates the
    ''' current one where missing. Everything after the appref-ms cleanup requires an executable
    ''' named after the running assembly in REP_EXECUTABLE; errors are logged.
    ''' </summary>
    Sub CreateNewShortcut()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim commonPath As String
        commonPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory)
        Try
            Dim testVersion As String
            testVersion = ""
            If VERSION_TEST Then testVersion = " - Version de test"
            Try
                If Dir(REP_BUREAU & "\Sandifeed.appref-ms") <> "" Then
                    File.Delete(REP_BUREAU & "\Sandifeed.appref-ms")
                End If
                If Dir(Environment.GetFolderPath(Environment.SpecialFolder.Desktop) & "\Sandifeed.appref-ms") <> "" Then
                    File.Delete(Environment.GetFolderPath(Environment.SpecialFolder.Desktop) & "\Sandifeed.appref-ms")
                End If
            Catch ex As Exception

            End Try
            ' The shell is told that associations changed, so desktop icons refresh after the
            ' removals.
            SHChangeNotify(SHCNE_ASSOCCHANGED, SHCNF_IDLIST, 0, 0)

            Dim chemin As String = REP_EXECUTABLE
            Dim executable As String = "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ".exe"
            Dim configApp As ConfigApplication
            Dim nomshortcut As String
            configApp = ConfigApplication.Instance
            If File.Exists(chemin & executable) Then
                If VERSION_TEST Then

                    ' IconIcownicCree is set after the first test shortcut is created, whichever
                    ' application it was for, so later starts do not create it again.
                    If Not configApp.IconIcownicCree Then
                        If GestionInterfaces.ApplicationJalveLio.Icownic Then
                            Dim appIcownicTest As New ApplicationIcownic
                            CreateShortCut(chemin & executable, REP_BUREAU, "Icownic - Version de test", appIcownicTest.GetIcon)
                        Else
                            Dim appSandifeed As New ApplicationSandifeed
                            CreateShortCut(chemin & executable, REP_BUREAU, "Sandifeed - Version de test", appSandifeed.GetIcon)
                        End If
                        configApp.SetIconIcownicCree(True)

                    End If

                End If

                Dim supprSurBureau As Boolean = False
                Dim listeLocations() As String
                ' Outside Icownic mode, shortcuts of the other applications in this list are
                ' removed from the common and user desktops. A removal from the user desktop is
                ' recorded in supprSurBureau.
                If Not configApp.Icownic Then
                    listeLocations = {commonPath, REP_BUREAU}
                    For Each location In listeLocations
                        Dim isNormalShortCutToBe As Boolean = False
                        Dim listeApp() As Object
                        listeApp = {New ApplicationSandifeed, New ApplicationSyvatro, New ApplicationElvevan, New ApplicationVelvatra}
                        For Each appDico In listeApp
                            Dim ico As IApplicationJalvelio = CType(appDico, IApplicationJalvelio)
                            Dim nomIcon As String = location & "/" & ico.GetNomIcon & ".lnk"
                            If Not ico.Code_presentation = GestionInterfaces.ApplicationJalveLio.Code_presentation Then
                                If File.Exists(nomIcon) Then
                                    File.Delete(nomIcon)
                                    If location = REP_BUREAU Then
                                        supprSurBureau = True

                                    End If

                                End If
                            End If

                        Next

                    Next

                End If

                nomshortcut = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name

                ' An administrator gets a new desktop shortcut only when another application's
                ' shortcut was just removed from their desktop. Other users get one whenever
                ' neither desktop already has it.
                If (ADMINISTRATEUR And supprSurBureau) Or Not ADMINISTRATEUR Then
                    If Not File.Exists(REP_BUREAU & "\" & GestionInterfaces.ApplicationJalveLio.GetNomIcon & ".lnk") And Not File.Exists(commonPath & "\" & GestionInterfaces.ApplicationJalveLio.GetNomIcon & ".lnk") Then
                        CreateShortCut(chemin & executable, REP_BUREAU, GestionInterfaces.ApplicationJalveLio.GetNomIcon, GestionInterfaces.ApplicationJalveLio.GetIcon)
                    End If

                End If

                Dim menudemarrer As String
                Dim dossierImages As String

                ' Start-menu links live under Programs, in a fixed vendor folder, then in a
                ' sub-folder named after the assembly.
                menudemarrer = Environment.GetFolderPath(Environment.SpecialFolder.Programs) & "/SOLVIVIA Innovation/"
                dossierImages = menudemarrer & nomshortcut & "/"

                If Not Directory.Exists(menudemarrer) Then
                    Directory.CreateDirectory(menudemarrer)
                End If
                If Not Directory.Exists(dossierImages) Then
                    Directory.CreateDirectory(dossierImages)
                End If
                Dim listeApps() As Object
                'On supprime tous les icones qui sont dans le menu démarrer de Windows...
                listeApps = {New ApplicationSandifeed, New ApplicationSyvatro, New ApplicationElvevan, New ApplicationVelvatra, New ApplicationIcownic}
                ' This list includes ApplicationIcownic, so, unlike the desktop step, the Icownic
                ' link is also removed from the start menu when it is not the current application.
                For Each appull In listeApps
                    Dim ico As IApplicationJalvelio = CType(appull, IApplicationJalvelio)
                    Dim nomIcon As String = menudemarrer & nomshortcut & "/" & ico.GetNomIcon & ".lnk"
                    If Not ico.Code_presentation = GestionInterfaces.ApplicationJalveLio.Code_presentation Then
                        If File.Exists(nomIcon) Then
                            File.Delete(nomIcon)
                        End If
                    End If

                Next
                'Le seul qu'on recrée est celui de GestionInterfaces.ApplicationJalveLio.Code_presentation
                If Not File.Exists(menudemarrer & nomshortcut & "/" & GestionInterfaces.ApplicationJalveLio.GetNomIcon & ".lnk") Then
                    CreateShortCut(chemin & executable, dossierImages, GestionInterfaces.ApplicationJalveLio.GetNomIcon, GestionInterfaces.ApplicationJalveLio.GetIcon)
                End If

            End If

        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)
        End Try

    End Sub


    ''' <summary>
    ''' Creates a .lnk file through the late-bound WScript.Shell COM object, pointing at TargetName
    ''' with the given icon; WindowStyle 1 opens a normal window. It logs and returns False on any
    ''' failure, and callers in this module ignore the result.
    ''' </summary>
    <STAThread()> _
    Private Function CreateShortCut(ByVal TargetName As String, ByVal ShortCutPath As String, _
                            ByVal ShortCutName As String, ByVal cheminIco As String) As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        SHChangeNotify(SHCNE_ASSOCCHANGED, SHCNF_IDLIST, 0, 0)
        Try
            Dim wsh As Object = CreateObject("WScript.Shell", "")
            Dim shortcut As Object = wsh.CreateShortcut(ShortCutPath & "\" _
                                                        & ShortCutName & ".lnk")
            shortcut.TargetPath = TargetName
            shortcut.WindowStyle = 1
            shortcut.IconLocation = cheminIco
            shortcut.Save()
            Return True
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)
            Return False
        End Try

    End Function

    'Impression du Log
    Sub EcritLog(ByVal texte As String)
        ' Writes a line stamped with the date and time to the Trace listeners, and only when
        ' ECRIT_LOG is set.
        If ECRIT_LOG Then
            Trace.WriteLine(Date.Now.ToShortDateString & " " & Date.Now.ToLongTimeString & " " & texte)

        End If
    End Sub
    ''' <summary>
    ''' Maps the numeric VERSION property of the late-bound object to a label in VERSION_EXCEL.
    ''' Values other than 15, 12, 11 and 10 leave VERSION_EXCEL unchanged.
    ''' </summary>
    Sub ControleVersionExcel(ByVal Excel As Object)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim Ok As Boolean
        Dim CrVersion As Double

        CrVersion = Val(Excel.VERSION)
        'Excel 2010
        Ok = (CrVersion = 15)
        If Ok Then
            VERSION_EXCEL = "2010"
        Else
            'Excel 2007
            Ok = (CrVersion = 12)
            If Ok Then
                VERSION_EXCEL = "2007"
            Else
                'Excel 2003
                Ok = (CrVersion = 11)
                If Ok Then
                    VERSION_EXCEL = "2003"
                Else
                    'Excel XP
                    Ok = (CrVersion = 10)
                    If Ok Then
                        VERSION_EXCEL = "XP"
                    End If

                End If

            End If
        End If

    End Sub
    ''' <summary>
    ''' Returns True only when a connection is open, version.txt exists in REP_TEMP after the
    ''' LectureFichier call, and its first line equals VersionApplicationTxt.
    ''' </summary>
    Function VerifieCentralisationPossible() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim rep As Boolean
        Dim contenu As String = ""

        If CONNEXION_ADSL_OUVERTE Then
            ' Any earlier version.txt is deleted first, so an old file cannot pass for a
            ' successful new read.
            If Not Dir(REP_TEMP & "version.txt") = "" Then
                Kill(REP_TEMP & "version.txt")
            End If

            rep = LectureFichier("", "version.txt", REP_TEMP, True)

            If File.Exists(REP_TEMP & "version.txt") Then

                contenu = ""
                'fichier déja crée, vérifier son contenu :
                Using fichier As New StreamReader(REP_TEMP & "version.txt")
                    contenu = fichier.ReadLine
                End Using

                If contenu = VersionApplicationTxt Then
                    'OK on a bien une connexion centralisation possible...
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If

        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Switches the current thread's UI and formatting cultures to fr-FR, then sets the decimal
    ''' separator to a dot. Dates and other conventions stay French while numbers format and parse
    ''' with a dot. Only the calling thread is affected, and the console lines show the culture
    ''' before and after.
    ''' </summary>
    Sub ChangerCultureInfo()
        Console.WriteLine("system " & CultureInfo.CurrentCulture.IetfLanguageTag)

        Thread.CurrentThread.CurrentUICulture = New CultureInfo("fr-FR")
        Thread.CurrentThread.CurrentCulture = New CultureInfo("fr-FR")

        Console.WriteLine("loc " & CultureInfo.CurrentCulture.IetfLanguageTag)
        [System].Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator = "."
    End Sub
    ''' <summary>
    ''' Counts products of the current technician and region that have origin T, no
    ''' Code_produit_orig, are not obsolete, carry the default brand or brand 0, and have a status
    ''' other than 3. Any hit shows a warning and opens TransfertProduits2015 in a modal WindowVide
    ''' owned by parentPage. Errors are logged.
    ''' </summary>
    Public Sub VerificationProduitsSansOrigine(ByVal parentPage As Object)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim produitsSansOrigine As Integer

            produitsSansOrigine = (From qte In db.Produit
                                   Where qte.Origine = "T" _
                                   And qte.Code_produit_orig Is Nothing _
                                   And qte.Code_user = CODE_TECHNICIEN_BASE _
                                   And qte.Code_region_user = CODE_REGION_BASE _
                                   And qte.Obsolete = False _
                                   And (qte.Code_marque = CODE_MARQUE_DEFAUT _
                                   Or qte.Code_marque = 0) _
                                   And qte.Statut <> 3).Count
            If produitsSansOrigine > 0 Then
                MsgBox(Traduire("Attention, vous avez des produits sans origine !"))
                Dim param_Produit As New TransfertProduits2015(True)
                Dim fenVide As New WindowVide With {.Owner = parentPage, .Content = param_Produit}

                fenVide.ShowDialog()
            End If

        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)
        End Try

    End Sub
    ''' <summary>
    ''' Uses the same filter without the origin tests to count products with category 0. Any hit
    ''' opens Param_Produit, prepared with InitCatInconnu, in a modal WindowVide owned by
    ''' parentPage.
    ''' </summary>
    Public Sub VerificationProduitsCatInconnu(ByVal parentPage As Object)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim produitsSansCategorie As Integer

            produitsSansCategorie = (From qte In db.Produit
                                     Where qte.Code_categorie = 0 _
                                     And qte.Code_user = CODE_TECHNICIEN_BASE _
                                     And qte.Code_region_user = CODE_REGION_BASE _
                                     And qte.Obsolete = False _
                                     And (qte.Code_marque = CODE_MARQUE_DEFAUT Or qte.Code_marque = 0) _
                                     And qte.Statut <> 3).Count
            If produitsSansCategorie > 0 Then
                Dim param_Produit As New Param_Produit
                param_Produit.InitCatInconnu()
                Dim fenVide As New WindowVide With {.Owner = parentPage, .Content = param_Produit}

                fenVide.ShowDialog()

            End If

        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)
        End Try

    End Sub
End Module
