' Manages the working SQL Server Compact base and its side bases. It opens and closes the shared
' context Declarations.db and its connector, undoes pending LINQ changes, wraps work in
' transactions, compacts and repairs the file, zips backups, copies them to cloud folders and
' switches to another base file. Most maintenance routines run in the same order:
' CloseBaseSandifeed releases the file, the file is worked on disk, then OpenBaseSandifeed
' rebuilds the context. OpenBaseSandifeed and RepaireBase call each other, and the reparationFait
' flag stops that after one repair. The base location comes from Declarations.REPERTOIRE_BASE and
' NOM_BASE, which ChangerBase rewrites and saves to the ini file.
Imports System.IO
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports LansaTro.GestionFichiers
Imports Ionic.Zip
Imports System.Deployment.Application
Imports All
Imports System.IO.Compression
Imports System.Drawing
Imports System.Drawing.Printing
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Collections.Generic
Imports System.Data.Linq
Imports System.Data.SqlServerCe

Partial Module GestionBase

#Region "Tableaux des tables et fonction d'initialisation"

    ''' <summary>
    ''' Declared without a size, so it stays Nothing until some other code assigns it.
    ''' </summary>
    Public NOM_TABLE() As String

#End Region


#Region "Gestion Javaming"
#End Region

#Region "Gestion liens entre tables"
#End Region

#Region "GESTION_ECRITURES_REAL"

#End Region

#Region "GESTION_BIBLIOTHEQUE"

#End Region

#Region "GESTION_DEPOT"

#End Region

#Region "Gestion des flags"

#End Region

#Region "Gestion des ordres"

#End Region

#Region "Gestion des Tirages"

#End Region

#Region "Gestion Tracks When"

#End Region

#Region "Gestion Résumés Commandes"
#End Region

#Region "GESTION_BASE_INTERNET"

#End Region

#Region "GESTION_BASE_IMPORTATION"
#End Region

#Region "GESTION_BASES_TRANSFERT"
#End Region

#Region "GESTION_EXPORT_COMMANDES"

#Region "Globalisation Publisher"
#End Region

#Region "Raz des index des lignes de commandes"
#End Region

#Region "Exportation des commandes"
#End Region

#Region "Exportation des remises par trimestre"

#End Region

#End Region

#Region "GESTION_EXPORT"

#End Region

#Region "FONCTIONS DIVERSES SUR LA BASE"

    ''' <summary>
    ''' Undoes pending inserts and deletes on the shared context without touching pending updates.
    ''' Each object is routed to the table of its own runtime type, so one change set can span
    ''' several tables. On any failure the base is reopened, which throws away the context and
    ''' everything it was tracking.
    ''' </summary>
    Public Sub DiscardInsertsAndDeletes()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Dim changements As ChangeSet
        Try
            changements = Declarations.db.GetChangeSet()
            ' Each pending insert is handed to DeleteOnSubmit and each pending delete to
            ' InsertOnSubmit, so the two kinds of operation are swapped before the single
            ' SubmitChanges below.
            For Each insertion As Object In changements.Inserts
                Declarations.db.GetTable(insertion.GetType()).DeleteOnSubmit(insertion)
            Next
            For Each suppression As Object In changements.Deletes
                Declarations.db.GetTable(suppression.GetType()).InsertOnSubmit(suppression)
            Next
            Declarations.db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod())
            ' Reopening with False still allows one repair attempt inside OpenBaseSandifeed if
            ' opening fails.
            OpenBaseSandifeed(False)
        End Try
    End Sub

    ''' <summary>
    ''' Undoes pending updates by reloading stored values over the tracked objects, one table at a
    ''' time. Unlike DiscardInsertsAndDeletes, a failure here is not logged; the base is simply
    ''' reopened.
    ''' </summary>
    Public Sub DiscardUpdates()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Dim changements As ChangeSet
        Dim tables As List(Of ITable)
        Try
            changements = Declarations.db.GetChangeSet()
            tables = New List(Of ITable)
            For Each modification As Object In changements.Updates
                Dim table As ITable = Declarations.db.GetTable(modification.GetType())
                ' The list makes sure each table is refreshed once. For example, three modified
                ' rows of the same entity type give one Refresh call, not three.
                If Not tables.Contains(table) Then
                    tables.Add(table)
                    ' OverwriteCurrentValues replaces in-memory values with database values, so
                    ' the tracked changes on that table are lost.
                    Declarations.db.Refresh(RefreshMode.OverwriteCurrentValues, table)
                End If
            Next
            ' Submits whatever is still pending after the refresh, against the same context.
            Declarations.db.SubmitChanges()
        Catch ex As Exception
            OpenBaseSandifeed(False)
        End Try
    End Sub

    ''' <summary>
    ''' Starts a transaction on the shared context, opening its connection when it is closed.
    ''' Returns whether it was opened here, which FinirTransaction is given back.
    ''' </summary>
    Public Function DebuterTransaction() As Boolean
        ' Only a connection that was closed is opened here. A caller that already had it open
        ' keeps it open after FinirTransaction, because this flag comes back as False.
        Dim connexionOuverteIci As Boolean = Declarations.db.Connection.State <> ConnectionState.Open
        If connexionOuverteIci Then Declarations.db.Connection.Open()
        ' Assigning the transaction to the context makes the context's commands run inside it
        ' until FinirTransaction clears it.
        Declarations.db.Transaction = Declarations.db.Connection.BeginTransaction()
        Return connexionOuverteIci
    End Function

    ''' <summary>
    ''' Releases the transaction that DebuterTransaction started, which rolls it back unless it was
    ''' committed, and closes the connection when DebuterTransaction opened it.
    ''' </summary>
    Public Sub FinirTransaction(connexionOuverteIci As Boolean)
        ' Setting Transaction back to Nothing after Dispose keeps later commands on the context
        ' from using a finished transaction.
        If Declarations.db.Transaction IsNot Nothing Then Declarations.db.Transaction.Dispose()
        Declarations.db.Transaction = Nothing
        If connexionOuverteIci Then Declarations.db.Connection.Close()
    End Sub

    ''' <summary>
    ''' Compacts the base file into a sibling .tmp file, then swaps it in under the original name.
    ''' The base must be closed first so that the engine has the file to itself. The base is
    ''' reopened at the end, with the repair fallback still allowed.
    ''' </summary>
    Public Sub CompacterBase(Optional visualiserStatut As Boolean = False)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        CloseBaseSandifeed()
        Dim message As String
        Dim tailleAvant, tailleApres As Long
        Dim cheminBase As String = Declarations.REPERTOIRE_BASE & "\" & Declarations.NOM_BASE
        Dim cheminTemp As String = Declarations.REPERTOIRE_BASE & "\" & Declarations.NOM_BASE & ".tmp"
        Using moteur As New SqlCeEngine("Data Source = " & cheminBase)
            ' Measured before compaction so that the optional message can show both sizes.
            tailleAvant = New FileInfo(cheminBase).Length
            Try
                ' Any leftover .tmp from an earlier run is removed, because Compact writes a new
                ' file at that path.
                File.Delete(cheminTemp)
                Mouse.OverrideCursor = Cursors.Wait
                moteur.Compact("Data Source = " & cheminTemp)
                moteur.Dispose()
                Mouse.OverrideCursor = Cursors.Arrow
                File.Delete(cheminBase)
                File.Move(cheminTemp, cheminBase)
                tailleApres = New FileInfo(cheminBase).Length
                If visualiserStatut Then
                    message = TraitementChaines.Traduire("Réparation et compactage terminés !", False, False, "") & vbCr
                    ' Sizes are shown in thousands of bytes, truncated by Int. For example,
                    ' 2,345,678 bytes shows as 2345ko.
                    message = message & TraitementChaines.Traduire("Taille avant compactage", False, False, "") & " : " & Int(tailleAvant / 1000) & "ko" & vbCr
                    message = message & TraitementChaines.Traduire("Taille après compactage", False, False, "") & " : " & Int(tailleApres / 1000) & "ko" & vbCr
                    FunctionsApplication.MsgBox(message, MsgBoxStyle.OkOnly, Nothing)
                End If
            Catch ex As SqlCeException
                Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod())
                Mouse.OverrideCursor = Cursors.Arrow
            End Try
        End Using
        OpenBaseSandifeed(False)
    End Sub

    ''' <summary>
    ''' Rebuilds the base through the engine's repair, keeping corrupted rows that can be recovered.
    ''' The result goes to .tmp. The current file is renamed to .temp and kept as a fallback copy,
    ''' then .tmp takes the original name.
    ''' </summary>
    Public Sub RepaireBase()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        CloseBaseSandifeed()
        Dim cheminBase As String = Declarations.REPERTOIRE_BASE & "\" & Declarations.NOM_BASE
        Dim cheminTemp As String = Declarations.REPERTOIRE_BASE & "\" & Declarations.NOM_BASE & ".tmp"
        Using moteur As New SqlCeEngine("Data Source = " & cheminBase)
            Try
                File.Delete(cheminTemp)
                Mouse.OverrideCursor = Cursors.Wait
                moteur.Repair("Data Source = " & cheminTemp, RepairOption.RecoverCorruptedRows)
                Mouse.OverrideCursor = Cursors.Arrow
                ' Only one .temp copy is kept, so one left by an earlier repair is deleted before
                ' the current base is renamed to that path.
                If File.Exists(Declarations.REPERTOIRE_BASE & "\" & Declarations.NOM_BASE & ".temp") Then File.Delete(Declarations.REPERTOIRE_BASE & "\" & Declarations.NOM_BASE & ".temp")
                File.Move(cheminBase, Declarations.REPERTOIRE_BASE & "\" & Declarations.NOM_BASE & ".temp")
                File.Move(cheminTemp, cheminBase)
            Catch ex As SqlCeException
                Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod())
                Mouse.OverrideCursor = Cursors.Arrow
            End Try
        End Using
        ' True tells OpenBaseSandifeed that a repair has already been done, so a second failure
        ' returns False instead of repairing again.
        OpenBaseSandifeed(True)
    End Sub

    ''' <summary>
    ''' Opens the working base context and connector. Returns False when opening still fails
    ''' after a repair.
    ''' </summary>
    Public Function OpenBaseSandifeed(Optional reparationFait As Boolean = False) As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            CloseBaseSandifeed()
            GestionApplication.EcritLog(Declarations.REPERTOIRE_BASE)
            GestionApplication.EcritLog(Declarations.NOM_BASE)
            ' The LINQ context and the connector are built from the same path, one for entity
            ' access and one for the code that goes through a connector.
            Declarations.db = New Basesandeasy(Declarations.REPERTOIRE_BASE & "\" & Declarations.NOM_BASE)
            Dim chaineConnexion As String = "Persist Security Info=False; Data Source=" & Declarations.REPERTOIRE_BASE & "\" & Declarations.NOM_BASE & ";"
            ' Declarations.SQLCE chooses the connector type. ChangerBase sets it to True for .sdf
            ' and .mdf files.
            If Declarations.SQLCE Then
                Declarations.myBaseConnector = New SqlCeConnector(chaineConnexion)
            Else
                Declarations.myBaseConnector = New SqlConnector(chaineConnexion)
            End If
            ' A successful first open returns here, before the .temp cleanup below.
            Return True
        Catch ex As Exception
            FunctionsApplication.MsgBox(TraitementChaines.TradSansBase("Base endommagée") & ex.Message, MsgBoxStyle.OkOnly, Nothing)
            If Not reparationFait Then
                ' RepaireBase reopens the base itself with reparationFait True. A connector still
                ' missing afterwards means that reopen failed too.
                RepaireBase()
                If IsNothing(Declarations.myBaseConnector) Then Return False
            Else
                FunctionsApplication.MsgBox(TraitementChaines.TradSansBase("Base endommagée") & ex.Message, MsgBoxStyle.OkOnly, Nothing)
                Return False
            End If
        End Try
        ' Reached only after a repair whose reopen gave a connector. The pre-repair copy that
        ' RepaireBase left as .temp is deleted at this point.
        If File.Exists(Declarations.REPERTOIRE_BASE & "\" & Declarations.NOM_BASE & ".temp") Then File.Delete(Declarations.REPERTOIRE_BASE & "\" & Declarations.NOM_BASE & ".temp")
        Return True
    End Function

    ''' <summary>
    ''' Zips the base into a dated file in the base folder. The base is closed during compression
    ''' and reopened afterwards, whether or not compression succeeds.
    ''' </summary>
    Public Sub CreerBackupMaj()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            ' The upper-cased name loses ".SDF" and gains "_maj_", the date as yyyy-MM-dd and
            ' ".zip". A second run on the same day replaces that day's file.
            Dim nomFichier As String = Replace(UCase(Declarations.NOM_BASE), ".SDF", "")
            nomFichier = nomFichier & "_maj_" & Format(DateTime.Now, "yyyy-MM-dd") & ".zip"
            If File.Exists(Declarations.REPERTOIRE_BASE & "\" & nomFichier) Then File.Delete(Declarations.REPERTOIRE_BASE & "\" & nomFichier)
            CloseBaseSandifeed()
            Try
                General.CompressFile(Declarations.REPERTOIRE_BASE & "\" & Declarations.NOM_BASE, Declarations.REPERTOIRE_BASE & "\" & nomFichier, "", True)
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod())
            End Try
            OpenBaseSandifeed(False)
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod())
            CloseBaseSandifeed()
            OpenBaseSandifeed(False)
        End Try
    End Sub

    ''' <summary>
    ''' Zips the base into a single .BAC file next to it, replacing the previous one. ChangerBase
    ''' calls it right after opening a newly chosen base.
    ''' </summary>
    Public Sub CreerBackup()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            Dim nomFichier As String = Replace(UCase(Declarations.NOM_BASE), ".SDF", ".BAC")
            ' Replace leaves the name unchanged when it has no ".SDF", so the suffix is appended
            ' instead. For example, DATA.MDF becomes DATA.MDF.BAC.
            If nomFichier = UCase(Declarations.NOM_BASE) Then nomFichier = nomFichier & ".BAC"
            If File.Exists(Declarations.REPERTOIRE_BASE & "\" & nomFichier) Then File.Delete(Declarations.REPERTOIRE_BASE & "\" & nomFichier)
            ' A directory with the backup's name would block the archive. Errors from deleting it,
            ' such as the directory not being empty, are ignored.
            If Directory.Exists(Declarations.REPERTOIRE_BASE & "\" & nomFichier) Then
                Try
                    Directory.Delete(Declarations.REPERTOIRE_BASE & "\" & nomFichier)
                Catch ex As Exception
                End Try
            End If
            CloseBaseSandifeed()
            Try
                General.CompressFile(Declarations.REPERTOIRE_BASE & "\" & Declarations.NOM_BASE, Declarations.REPERTOIRE_BASE & "\" & nomFichier, "", True)
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod())
            End Try
            OpenBaseSandifeed(False)
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod())
            CloseBaseSandifeed()
            OpenBaseSandifeed(False)
        End Try
    End Sub

    ''' <summary>
    ''' Does the same as CreerBackup with a .ZIP name, then copies the archive into each enabled
    ''' cloud folder. The wait cursor is reset on both the normal path and the error path.
    ''' </summary>
    Public Sub CreerBackupCloud()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            Mouse.OverrideCursor = Cursors.Wait
            Dim nomFichier As String = Replace(UCase(Declarations.NOM_BASE), ".SDF", ".ZIP")
            If nomFichier = UCase(Declarations.NOM_BASE) Then nomFichier = nomFichier & ".ZIP"
            If File.Exists(Declarations.REPERTOIRE_BASE & "\" & nomFichier) Then File.Delete(Declarations.REPERTOIRE_BASE & "\" & nomFichier)
            If Directory.Exists(Declarations.REPERTOIRE_BASE & "\" & nomFichier) Then
                Try
                    Directory.Delete(Declarations.REPERTOIRE_BASE & "\" & nomFichier)
                Catch ex As Exception
                End Try
            End If
            CloseBaseSandifeed()
            Try
                General.CompressFile(Declarations.REPERTOIRE_BASE & "\" & Declarations.NOM_BASE, Declarations.REPERTOIRE_BASE & "\" & nomFichier, "", True)
                ' Cloud copies are skipped in developer mode. OneDrive and Dropbox are handled
                ' separately, so both can receive a copy.
                If Not Declarations.DEVELOPPEUR Then
                    If Declarations.SYNC_ONEDRIVE Then BackupCloud(nomFichier, Declarations.CHEMIN_ONEDRIVE)
                    If Declarations.SYNC_DROPBOX Then BackupCloud(nomFichier, Declarations.CHEMIN_DROPBOX)
                End If
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod())
            End Try
            OpenBaseSandifeed(False)
            Mouse.OverrideCursor = Cursors.Arrow
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod())
            CloseBaseSandifeed()
            OpenBaseSandifeed(False)
            Mouse.OverrideCursor = Cursors.Arrow
        End Try
    End Sub

    ''' <summary>
    ''' Copies the zip from the base folder into a subfolder of the given cloud path, creating the
    ''' subfolder when it is absent. Errors are logged and never reach the caller.
    ''' </summary>
    Private Sub BackupCloud(nomFichierZip As String, chemin As String)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Dim nomFichier As String = nomFichierZip
        Dim dossierSauvegarde As String
        ' The subfolder name depends on the Icownic flag and on VERSION_TEST, so test builds and
        ' the two applications keep their copies apart.
        If Not Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
            dossierSauvegarde = "Sauvegarde sandifeed"
            If Declarations.VERSION_TEST Then dossierSauvegarde = "Sauvegarde sandifeed_test"
        Else
            dossierSauvegarde = "Sauvegarde icownic"
            If Declarations.VERSION_TEST Then dossierSauvegarde = "Sauvegarde icownic_test"
        End If
        Try
            Dim repertoire As String = chemin
            If Directory.Exists(repertoire) Then
                If Not Directory.Exists(repertoire & "/" & dossierSauvegarde) Then Directory.CreateDirectory(repertoire & "/" & dossierSauvegarde)
                ' File.Copy is called without overwrite, so an earlier copy with the same name is
                ' deleted first.
                If File.Exists(repertoire & "/" & dossierSauvegarde & "/" & nomFichierZip) Then File.Delete(repertoire & "/" & dossierSauvegarde & "/" & nomFichierZip)
                File.Copy(Declarations.REPERTOIRE_BASE & "/" & nomFichier, repertoire & "/" & dossierSauvegarde & "/" & nomFichierZip)
            Else
                GestionApplication.EcritLog("Le chemin de OneDrive n'existe pas")
            End If
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' Opens a second base, given by name and folder, into dbTransfert and myTransfertConnector
    ''' while the main base stays open. This always uses the Compact connector, whatever
    ''' Declarations.SQLCE says.
    ''' </summary>
    Public Function OpenBaseSandifeedTransfert(nomBase As String, repertoireBase As String) As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            GestionApplication.EcritLog(Declarations.REPERTOIRE_BASE)
            GestionApplication.EcritLog(Declarations.NOM_BASE)
            Declarations.dbTransfert = New Basesandeasy(repertoireBase & "\" & nomBase)
            Dim chaineConnexion As String = "Persist Security Info=False; Data Source=" & repertoireBase & "\" & nomBase & ";"
            Declarations.myTransfertConnector = New SqlCeConnector(chaineConnexion)
            Return True
        Catch ex As Exception
            FunctionsApplication.MsgBox(TraitementChaines.TradSansBase("Base endommagée") & ex.Message, MsgBoxStyle.OkOnly, Nothing)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Closes the connector, then disposes the context, clearing each shared field. The null checks
    ''' mean a second call finds nothing to close.
    ''' </summary>
    Public Sub CloseBaseSandifeed()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            If Not IsNothing(Declarations.myBaseConnector) Then
                Declarations.myBaseConnector.CloseConnection()
                Declarations.myBaseConnector = Nothing
            End If
            If Not IsNothing(Declarations.db) Then Declarations.db.Dispose()
            Declarations.db = Nothing
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Closes the transfer connector without clearing its field, and drops the transfer context
    ''' without disposing it.
    ''' </summary>
    Public Sub CloseBaseSandifeedTransfert()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            If Not IsNothing(Declarations.myTransfertConnector) Then Declarations.myTransfertConnector.CloseConnection()
            Declarations.dbTransfert = Nothing
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the translation base only when the interface language is not French, or when toujours
    ''' forces it. In every other case it returns False without an error, so False alone does not
    ''' mean a failure.
    ''' </summary>
    Public Function OpenBaseTraduction(Optional toujours As Boolean = False) As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Dim repertoire As String = Declarations.REP_TRADUCTION
        ' In developer mode for Icownic, the path is lower-cased and its "icownic" part becomes
        ' "sandifeed", so that the other application's translation folder is used.
        If Declarations.DEVELOPPEUR And Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then repertoire = Replace(LCase(Declarations.REP_TRADUCTION), "icownic", "sandifeed")
        ' Dir returns an empty string when the file is absent. The file is then requested through
        ' Connexion.LectureFichier and checked again before the user is warned.
        If Dir(repertoire & "/TRADUCTION.SDF", FileAttribute.Normal) = "" And (Declarations.LANGUE_TXT <> "FRANCAIS" Or toujours) Then
            Connexion.LectureFichier("donneesappli", "Traduction.sdf", repertoire, True)
            If Dir(repertoire & "/TRADUCTION.SDF", FileAttribute.Normal) = "" And (Declarations.LANGUE_TXT <> "FRANCAIS" Or toujours) Then
                FunctionsApplication.MsgBox(TraitementChaines.TradSansBase("La base") & " TRADUCTION.SDF " & TraitementChaines.TradSansBase("n'existe pas !") & vbCr & TraitementChaines.TradSansBase("Contactez-nous pour savoir comment l'ajouter à votre application"), MsgBoxStyle.OkOnly, Nothing)
                Return False
            End If
        End If
        If Declarations.LANGUE_TXT <> "FRANCAIS" Or toujours Then
            Dim chaineConnexion As String = "Persist Security Info=False; Data Source=" & repertoire & "\TRADUCTION.SDF"
            Try
                Declarations.myTraductionConnector = New SqlCeConnector(chaineConnexion)
                Return True
            Catch ex As Exception
                FunctionsApplication.MsgBox(TraitementChaines.TradSansBase("Base endommagée"), MsgBoxStyle.OkOnly, Nothing)
                Return False
            End Try
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Closes the translation connector but leaves the field set.
    ''' </summary>
    Public Sub CloseBaseTraduction()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            If Not IsNothing(Declarations.myTraductionConnector) Then Declarations.myTraductionConnector.CloseConnection()
        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Lets the user pick a .sdf file and hands its name, folder and drive to the other
    ''' ChangerBase. The result is a Boolean returned as Object. Cancelling returns False, and so
    ''' does choosing a zip after its warning.
    ''' </summary>
    Public Function ChangerBase(Optional initial As String = "") As Object
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Dim dialogue As New Microsoft.Win32.OpenFileDialog()
        Try
            dialogue.Filter = "Bases (*.sdf)|*.sdf"
            dialogue.FilterIndex = 0
            dialogue.Multiselect = False
            dialogue.Title = TraitementChaines.Traduire("Sélectionner la base des données", False, False, "")
            ' The current base folder wins over the initial argument when it exists.
            If Declarations.REPERTOIRE_BASE <> "" And Directory.Exists(Declarations.REPERTOIRE_BASE) Then
                dialogue.InitialDirectory = Path.GetFullPath(Declarations.REPERTOIRE_BASE)
            ElseIf initial <> "" Then
                dialogue.InitialDirectory = Path.GetFullPath(initial)
            End If
            Do
                If dialogue.ShowDialog().GetValueOrDefault() Then
                    GestionApplication.EcritLog("   La base de données choisie est " & dialogue.FileName)
                    If dialogue.CheckPathExists Then
                        If dialogue.CheckFileExists Then
                            If Right(dialogue.SafeFileName.ToUpper(), 3) = "ZIP" Then
                                FunctionsApplication.MsgBox(TraitementChaines.Traduire("Veuillez sélectionner la base des données *.SDF !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                            ElseIf dialogue.SafeFileName.ToUpper() <> "TRADUCTION.SDF" Then
                                ' The folder is the full path minus the file name and its
                                ' separator, and the drive is the first three characters. For
                                ' example, D:\Data\base.sdf gives D:\Data and D:\.
                                Return ChangerBase(dialogue.SafeFileName, Left(dialogue.FileName, dialogue.FileName.Length - dialogue.SafeFileName.Length - 1), Left(dialogue.FileName, 3))
                            Else
                                FunctionsApplication.MsgBox(TraitementChaines.Traduire("Vous n'êtes pas autorisé à choisir la base Traduction !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                            End If
                        End If
                    End If
                End If
            Loop While dialogue.SafeFileName.ToUpper() = "TRADUCTION.SDF"
            Return False
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod())
            If initial <> "" Then
                Return False
            End If
            ' One retry from the desktop folder. On that retry initial is set, so a second failure
            ' returns False instead of recursing again.
            Return ChangerBase(Declarations.REP_BUREAU)
        End Try
    End Function

    ''' <summary>
    ''' Switches the application to another base. The new location is stored in the shared fields
    ''' and the ini file before the base is opened, backed up and checked. A failed check or an
    ''' exception calls ReappliquerBase with the previous folder and drive.
    ''' </summary>
    Public Function ChangerBase(nomBase As String, repertoireBase As String, disqueBase As String) As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Mouse.OverrideCursor = Cursors.Wait
        Declarations.ANCIEN_NOM_BASE = Declarations.NOM_BASE
        Declarations.NOM_BASE = nomBase
        Dim reponse As Integer
        Dim ancienRepertoire As String = Declarations.REPERTOIRE_BASE
        Declarations.REPERTOIRE_BASE = repertoireBase
        Dim ancienDisque As String = Declarations.DISQUE_BASE
        Declarations.DISQUE_BASE = disqueBase
        General.WritePrivateProfileString("BASE", "DISQUE_BASE", Declarations.DISQUE_BASE, Declarations.NOM_FICHIER_INI)
        General.WritePrivateProfileString("BASE", "REPERTOIRE_BASE", Declarations.REPERTOIRE_BASE, Declarations.NOM_FICHIER_INI)
        General.WritePrivateProfileString("BASE", "NOM_BASE", Declarations.NOM_BASE, Declarations.NOM_FICHIER_INI)
        ' Only .sdf and .mdf names set SQLCE to True and write TYPE_BASE. Any other extension
        ' leaves both as they were.
        If UCase(Right(Declarations.NOM_BASE, 3)) = "SDF" Or UCase(Right(Declarations.NOM_BASE, 3)) = "MDF" Then
            General.WritePrivateProfileString("BASE", "TYPE_BASE", "SQLCE", Declarations.NOM_FICHIER_INI)
            Declarations.SQLCE = True
        End If
        Declarations.db = Nothing
        Try
            OpenBaseSandifeed(False)
            ' The backup is taken of the newly chosen base, since NOM_BASE already points at it.
            CreerBackup()
            Declarations.PARAM_BASE = Nothing
            ' The recent list holds the previous base as folder/name. When it already has ten
            ' entries, the oldest at index 0 is dropped first. An entry already in the list is
            ' moved to the end instead of being added twice.
            If Not Declarations.ListeDernieresBases.Contains(ancienRepertoire & "/" & Declarations.ANCIEN_NOM_BASE) Then
                If Declarations.ListeDernieresBases.Count > 9 Then Declarations.ListeDernieresBases.RemoveAt(0)
                Declarations.ListeDernieresBases.Add(ancienRepertoire & "/" & Declarations.ANCIEN_NOM_BASE)
            Else
                Declarations.ListeDernieresBases.Remove(ancienRepertoire & "/" & Declarations.ANCIEN_NOM_BASE)
                Declarations.ListeDernieresBases.Add(ancienRepertoire & "/" & Declarations.ANCIEN_NOM_BASE)
            End If
            GestionApplication.EcritureDernieresBases()
            ' The call is repeated until it answers above zero. An answer of 2 ends the switch
            ' with False, without restoring the previous base.
            Do
                reponse = RenvoieInfoUserBase(True, False)
            Loop Until reponse > 0
            If reponse = 2 Then
                Mouse.OverrideCursor = Cursors.Arrow
                Return False
            End If
            BaseViewModel.ValiderBase()
            ' A base that fails verification is not kept. ReappliquerBase gets the old folder and
            ' drive.
            If Not VerifierBase(False, False) Then
                ReappliquerBase(ancienRepertoire, ancienDisque)
                Return False
            Else
                Declarations.MyMainWindow.ChangerTitle()
                Mouse.OverrideCursor = Cursors.Arrow
                FunctionsApplication.MsgBox(TraitementChaines.Traduire("Changement de base effectué !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            End If
            Return True
        Catch ex As Exception
            Mouse.OverrideCursor = Cursors.Arrow
            Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod())
            ReappliquerBase(ancienRepertoire, ancienDisque)
            Return False
        End Try
    End Function

#End Region

#Region "GESTION_CONDITIONS_VENTES"

#End Region

#Region "Base.sdf"

#Region "Gestion Orthodéfauts"
#End Region

#Region "Gestion des maquettes"
#End Region

#Region "Gestion Imprimantes"
#End Region

#Region "Gestion Codes Imprimantes"
#End Region

#Region "Gestion des données utilisateurs"
#End Region

#Region "Gestion tables de valeurs"

#End Region
#End Region

#Region "Traduction.sdf"

#Region "Gestion Traductions"
#End Region

#End Region


#Region "Import des données dans les tables de données"

#End Region


#Region "Gestion Plages Import"
#End Region


#Region "Synchronisation des bases"
#End Region

#Region "Import Export Plages"
#End Region

#Region "Gestion des infos client et prestations données utilisateurs"
#End Region

#Region "GESTION_CATALOGUES_OEUVRES"
#End Region

#Region "GESTION_BODIES_COLORS"
#End Region

#Region "GESTION_CATALOGUES_MATERIELS"
#End Region

#Region "GESTION_GROUPE_TOPS"

#End Region

#Region "Groupes Coups d'ouvrage"
#End Region

#Region "TiragesTracksWhens"
#End Region

    ''' <summary>
    ''' The same base under the names its callers use.
    ''' </summary>
    Public Function OpenBaseCaltalin(Optional reparationFait As Boolean = False) As Boolean
        Return OpenBaseSandifeed(reparationFait)
    End Function

    ''' <summary>
    ''' Forwards the repair flag to OpenBaseSandifeed unchanged, as OpenBaseCaltalin does.
    ''' </summary>
    Public Function OpenBaseDeDonnees(Optional reparationFait As Boolean = False) As Boolean
        Return OpenBaseSandifeed(reparationFait)
    End Function

    ''' <summary>
    ''' Closes the same shared context and connector as CloseBaseSandifeed.
    ''' </summary>
    Public Sub CloseBaseCaltalin()
        CloseBaseSandifeed()
    End Sub

End Module
