''' <summary>
''' Runs the startup sequence and tells the view what to show only through its events, so it never
''' touches the UI itself.
''' </summary>
Public Class DemarrageModel

#Region "Events"
    ''' <summary>
    ''' Demande de chargement du logo
    ''' </summary>
    ''' <remarks></remarks>
    Event LogoChanged()
    ''' <summary>
    ''' Demande de l'affichage d'un message
    ''' </summary>
    ''' <remarks></remarks>
    Event MessageChanged()
    ''' <summary>
    ''' Demande de cacher le message
    ''' </summary>
    ''' <remarks></remarks>
    Event MessageClosed()
    ''' <summary>
    ''' Demande a fermer le message
    ''' </summary>
    ''' <remarks></remarks>
    Event FermetureDemande()
#End Region


#Region "Declarations"
    ''' <summary>
    ''' Installation et verifcation de la version
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents installationManager As New InstallationManager
    ''' <summary>
    ''' Must be assigned before MessageChanged is raised, because the handler reads it straight away
    ''' through MessageAAfficher.
    ''' </summary>
    Private _messageAAfficher As String
#End Region

#Region "Fonctions"
    Public ReadOnly Property MessageAAfficher As String
        Get
            Return _messageAAfficher
        End Get
    End Property

#End Region

#Region "Methodes"

    ''' <summary>
    ''' Order matters: InitDossiers sets REP_INI and creates REP_INI\Log, which InitLog opens, and
    ''' VerifierInstallationApplication needs REP_EXECUTABLE from InitDossiers.
    ''' </summary>
    Friend Sub InitAppli()
        ''Appel de la fonction qui va définir la version de SandiFeed a lancer
        '----------------------------------------------------------------------
        InitVersionTest()
        ''Initialisation des differents repertoires, par ex C:\SandiFeed
        '----------------------------------------------------------------
        InitDossiers()
        ''Parametrage du logger ( EcritLog )
        '-------------------------------------------
        InitLog()
        ''Verification de la presence d'un dossier ApplicationTEMP
        '---------------------------------------------------------

        VerifierInstallationApplication()
    End Sub

    ''' <summary>
    ''' Crée l'objet Trace pour l'enregistrement dans un fichier de log
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitLog()
        ' Until this listener is added, trace output is not written to the TraceLog file.
        LoggerManager.Instance.StartLogger()
    End Sub

    Private Sub InitDossiers()
        PathManager.Instance.InitDossiers()
    End Sub
    ''' <summary>
    ''' Initialise la version qui sera lancée, version production ou version test
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitVersionTest()

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' Any assembly name containing "test" selects the test version, and VERSION_TEST mirrors
        ' that choice for code that checks the flag.
        If GestionInterface.RenvoieNomAsseblyLower.Contains("test") Then
            VersionApplication = New JalveLioTest
            VERSION_TEST = True
        Else
            VersionApplication = New VersionProduction
            VERSION_TEST = False

        End If

    End Sub


    ''' <summary>
    ''' Charge l'interface de SandiFeed en lisant les données du fichier INI
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub ChargerIni()

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        GestionInterfaces.ValiderVersionLancee()

        Using _lanceManager As New LancementApplicationManager

            _lanceManager.ChargerINI()

        End Using

        ' The update check runs after the INI is loaded and before DemarrerApplication. Each step
        ' uses its own manager, which is disposed at End Using.
        installationManager.VerifierMAJAppli()

        Using _lanceManager As New LancementApplicationManager
            _lanceManager.DemarrerApplication()
        End Using


    End Sub

    ''' <summary>
    ''' Demarre la Base de donnees ainsi que la release notes
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub StartApplication()

        ' Runs before any database step. On a failed check the process ends here, so nothing below
        ' runs.
        ValiderPWD()
        Using _lanceManager As New LancementApplicationManager

            _lanceManager.ChargerBase()

            EcritLog("AfficherLogoApplication")
            ' Raised after ChargerBase. The view model handles it by running
            ' AfficherLogoApplication again.
            RaiseEvent LogoChanged()
            _lanceManager.ChargerDocumentation()

            ' The backup step runs before the automatic backup, and that backup runs before
            ' VerifierBaseManager.
            _lanceManager.ChargerSauvegardeBase()
            SauvegardeBaseAutomatique()
            _lanceManager.VerifierBaseManager()

            VerifierMAJAppuis()

            _lanceManager.VerifierCoherenceDonnees()

            GestionBase.OpenBaseSandifeed(False)


        End Using


        ' The menu becomes visible only if every loading step above returned normally. An
        ' exception leaves it hidden.
        MenuIcownicView.Instance.MenuView = Windows.Visibility.Visible
        '' On affiche le menu de Sandifeed une fois que tous les elements sont charges


        ''Indique que l'application est lancee
        '------------------------------------------------
        APPLICATION_LANCEE = True
        ' The timer starts only once APPLICATION_LANCEE is True.
        GestionMAJEcranPrincipal.SetupTimer()

    End Sub
    ''' <summary>
    ''' When SERVICE_RUMINANT is True, both the password check and the date check are skipped. End
    ''' stops the process at once.
    ''' </summary>
    Private Sub ValiderPWD()

        EcritLog("VerifiePasswordSdifeed")
        ' AndAlso means VerifiePasswordSdifeed is not called at all when SERVICE_RUMINANT is True.
        If SERVICE_RUMINANT = False AndAlso VerifiePasswordSdifeed() = False Then
            End
        End If

        If SERVICE_RUMINANT = False Then
            Me.VerifieDateSdifeed()
        End If

        EcritLog("Contrôle si base présente.")
    End Sub

    ''' <summary>
    ''' On vérifie que la date système n'est pas antérieure à la date du mot de passe
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub VerifieDateSdifeed()

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' A clock set even one second before DATE_PASSWORD blocks startup. The same instant or any
        ' later time passes.
        If Date.Now < CType(DATE_PASSWORD, DateTime) Then
            MsgBox(TradSansBase("Vous ne devez pas changer la date système si vous voulez pouvoir lancer cette application!"))
            Cause_password_errone = 3
            Dim DateSandifeedRecupere As New DateSandifeed
            Dim windown As New WindowVide
            windown.Content = DateSandifeedRecupere
            ' ShowDialog blocks until the window closes. The End that follows stops the process
            ' whatever the user did in it.
            windown.ShowDialog()
            End
        End If
    End Sub

    Private Sub VerifierMAJAppuis()

        EcritLog("VerifierMAJAppuis")
        ' Reset first, so only a value set during this check can trigger the download.
        AppuisARecuperer = False
        Dim MessageLog As String

        MessageLog = GestionMAJAppuis.VerifierMAJAppuis(False)
        ' MessageClosed is raised only if RecupererMAJAppuis returns normally. If it throws, the
        ' message stays visible.
        If AppuisARecuperer Then
            _messageAAfficher = Traduire("RECUPERATION DES APPUIS SUR INTERNET, PATIENTEZ SVP...", False)
            RaiseEvent MessageChanged()
            GestionMAJAppuis.RecupererMAJAppuis(MessageLog)
            RaiseEvent MessageClosed()
        End If


    End Sub

    ''' <summary>
    ''' Cette fonction sauvegarde automatiquement la base si une sauvegarde est necessaire
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SauvegardeBaseAutomatique()
        ' Same pattern as the reference-data fetch: the message is shown, the work runs, and the
        ' message is hidden only after a normal return.
        If GestionBaseSDF.IsSauvegardeNecessaire() = True Then
            _messageAAfficher = Traduire("SAUVEGARDE AUTOMATIQUE DE LA BASE EN COURS, PATIENTEZ SVP...", False)
            RaiseEvent MessageChanged()

            Call GestionBaseSDF.SauvegardeBaseAutomatique()

            RaiseEvent MessageClosed()
        End If


    End Sub

    ''' <summary>
    ''' On verifie si tous les fichiers ont bien ete installes
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub VerifierInstallationApplication()
        ' Finishes a pending self-update by moving folders from ApplicationTemp into the
        ' executable folder, then removes ApplicationTemp.
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' Any exception ends the method silently, so startup continues even if the update was only
        ' partly applied.
        Try

            Dim correctlyInstalled As Boolean = True

            ''si le dossier de mise à jour existe
            If System.IO.Directory.Exists(REP_EXECUTABLE + "/ApplicationTemp") Then

                ''on teste les dossiers a mettre à jour
                For Each dirName As String In {"/Images", "/RenommerApplication", "/Ressources"}
                    ''Si on trouve un dossier à mettre à jour dans le dossier executable actuel et un dossier a mettre à jour dans l'application temp
                    If Not System.IO.Directory.Exists(REP_EXECUTABLE + dirName) AndAlso System.IO.Directory.Exists(REP_EXECUTABLE + "/ApplicationTemp" + dirName) Then
                        ' Reached only when the folder is missing from the executable folder but
                        ' present in ApplicationTemp. An existing folder is never overwritten.
                        System.IO.Directory.CreateDirectory(REP_EXECUTABLE + dirName)


                        ''on deplace les fichiers dans les dossiers de la version executable
                        If Not MoveFolder(REP_EXECUTABLE + "/ApplicationTemp" + dirName, REP_EXECUTABLE + dirName) Then
                            ' Keeping correctlyInstalled False skips the cleanup below, so
                            ' ApplicationTemp stays for the next start. MoveFolder also returns
                            ' False for a source with no files and no folders at its top level.
                            correctlyInstalled = False
                        End If
                    End If

                Next

            End If

            ''si l'installation s'est bien passée
            If correctlyInstalled Then

                ''on supprimes les sous répertoires de la version test
                For Each directory In System.IO.Directory.GetDirectories(REP_EXECUTABLE + "/ApplicationTemp", "*.*", System.IO.SearchOption.TopDirectoryOnly)
                    ' With no ApplicationTemp folder, GetDirectories throws and the empty Catch
                    ' ends the method. This is the normal path when no update is pending.
                    System.IO.Directory.Delete(directory, True)
                Next
                ''on supprimes les fichiers de la version test
                For Each file In System.IO.Directory.GetFiles(REP_EXECUTABLE + "/ApplicationTemp", "*.*", System.IO.SearchOption.AllDirectories)
                    System.IO.File.Delete(file)
                Next
                ''on vire le dossier ApplciationTemp
                System.IO.Directory.Delete(REP_EXECUTABLE + "/ApplicationTemp", True)

            End If


        Catch ex As Exception
            ''c'est pas grave
        End Try


    End Sub
#End Region


#Region "Fonctions"

    ''' <summary>
    ''' Move the folders and files in a directory
    ''' </summary>
    ''' <param name="source"></param>
    ''' <param name="destination"></param>
    ''' <remarks></remarks>
    Private Shared Function MoveFolder(source As String, destination As String) As Boolean
        ' Returns True once the loops finish, or False if any subfolder failed inside its own Try.
        ' A File.Move onto an existing file throws into the outer Catch, which leaves the
        ' remaining files and all subfolders in place.
        Try

            ''liste du nom de dossiers à ne pas copier
            Dim excludeDirectories As String() = {"app.publish", "application", "applicationold", "temp", "applicationtemp"}
            ''liste de fichiers à ne pas copier
            Dim excludeelements As String() = {"sandifeedrenommer.exe", "majadelortest.zip", "InstallationHelper.CA.dll", "AssistantInstallation.exe", "AssistantInstallation.exe.config", "AssistantInstallation.InstallState", "Ionic.Zip.dll"}

            ''liste de tous les fichiers a deplacer
            Dim files As String() = System.IO.Directory.GetFiles(source)

            ''si le dossier ne contient rien, alors on sort
            If files.Count = 0 AndAlso System.IO.Directory.GetDirectories(source).Count = 0 Then Return False

            ''liste de tous les dossiers a deplacer
            Dim directories As String() = System.IO.Directory.GetDirectories(source)

            ''copie de fichier
            ''on copie tous les fichiers à l'exception de ceux qui sont à ne pas copier
            For Each file As String In files
                ' Dir without an attribute argument skips hidden and system files, so those stay
                ' in the source.
                If Dir(file) <> "" Then
                    ''si le fichier n'est pas à ne pas copier
                    Dim copie As Boolean = True
                    For Each leelement As String In excludeelements
                        ' The match is a case-insensitive substring of the whole path. For
                        ' example, "...\Images\Ionic.Zip.dll" and "...\ionic.zip.dll.bak" are both
                        ' excluded and left in the source.
                        If file.ToLowerInvariant().Contains(leelement.ToLowerInvariant) Or file.Contains(leelement) Then
                            copie = False
                        End If
                    Next

                    ''si le fichier n'est pas parmis ceux à ne pas copier là
                    If copie = True Then
                        ''on le copie
                        System.IO.File.Move(file, destination + "/" + System.IO.Path.GetFileName(file))
                    End If


                End If

            Next

            ''copie des dossiers
            Dim allMoved As Boolean = True
            For Each directory As String In directories
                ''recuperer le chemin relatif du directory
                Dim relativeDirectory As String = Right(directory, directory.Length - source.Length())
                ''si le dossier n'est pas dans la liste des dossiers a ne pas copier
                If Not excludeDirectories.Contains(relativeDirectory.TrimStart("\"c, "/"c).ToLowerInvariant()) Then


                    ' A failure on one subfolder is shown and logged, then the loop moves on to
                    ' the next one.
                    Try
                        ''on plance le dossier dans le nouveua repertoire
                        My.Computer.FileSystem.CopyDirectory(source + relativeDirectory, destination + "/" + relativeDirectory, True)
                        Threading.Thread.Sleep(5)
                        ''et on efface les fichiers et dossiers
                        DeleteFilesAndFoldersRecursively(source + relativeDirectory)
                    Catch ex As Exception
                        allMoved = False
                        ''elles seront effacées au redemarrage
                        FunctionsApplication.MsgBox(ex.ToString())
                        EcritLog(ex.Message())
                    End Try

                End If
            Next

            Return allMoved


        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message)
            EcritLog(ex.Message)

        End Try
        Return False
    End Function
    ''' <summary>
    ''' Leaves in place any file it cannot delete, and any folder that still holds such a file.
    ''' </summary>
    Public Shared Sub DeleteFilesAndFoldersRecursively(ByVal path As String)
        Dim files As String() = System.IO.Directory.GetFiles(path)
        For i As Integer = 0 To files.Count - 1

            ' The loop runs 0 To x, which gives six attempts 1000 ms apart. A file that stays
            ' locked costs about 6 seconds before it is given up.
            Dim x As Integer = 5
            Dim delayTime As Integer = 1000
            For index = 0 To x

                Try
                    ' File.Delete refuses read-only files, so the attribute is reset first.
                    System.IO.File.SetAttributes(files(i), IO.FileAttributes.Normal)
                    System.IO.File.Delete(files(i))
                    ' Setting the counter to x makes Next leave the loop after a successful
                    ' delete.
                    index = x
                Catch ex As Exception
                    Threading.Thread.Sleep(delayTime)
                End Try

            Next
        Next

        For Each directoryPath As String In System.IO.Directory.GetDirectories(path)

            ' Children are emptied before this folder's own delete.
            DeleteFilesAndFoldersRecursively(directoryPath)

        Next

        Threading.Thread.Sleep(1)

        Try
            ' A non-recursive Delete succeeds only on an empty folder. A surviving file keeps this
            ' folder, and so its parents, on disk, and the error is only logged.
            System.IO.Directory.Delete(path)
        Catch ex As Exception
            EcritLog(ex.Message)
        End Try

    End Sub
#End Region


End Class
