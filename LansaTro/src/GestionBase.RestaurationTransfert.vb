' Restores a database from a zip archive, opens a second .sdf base as a transfer source, reapplies
' the schema to the current base, and drops column defaults, indexes and foreign keys found
' through catalog queries. The restore and transfer paths work by repointing the shared globals
' NOM_BASE, REPERTOIRE_BASE and DISQUE_BASE and by closing and reopening the base through
' CloseBaseSandifeed and OpenBaseSandifeed. The transfer path puts the saved values back before it
' reopens the current base. The dropping helpers all go through myBaseConnector, choose SQL Server
' Compact or SQL Server syntax from the SQLCE flag, and return False when a step fails.
Imports LansaTro.GestionApplication
Imports Ionic.Zip
Imports System.Windows.Input
Imports VB = Microsoft.VisualBasic

Partial Module GestionBase


#Region "RestaurerBase"
    ''' <summary>
    ''' Lets the user pick a zip backup and extracts it into the folder that holds it. A first
    ''' extraction that refuses to overwrite separates a plain restore from one onto existing files.
    ''' Only in the second case is the user asked. Restoring over the current base closes it first,
    ''' then reopens, backs up and checks it.
    ''' </summary>
    Public Sub RestaurerBase()

        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim dialog As New Microsoft.Win32.OpenFileDialog()


        dialog.Filter = "ZIP files (*.zip)|*.zip"

        dialog.FilterIndex = 0

        dialog.Multiselect = False

        dialog.Title = Traduire("Sélectionner la base des données", False, False, "")

        ' The dialog starts in the current base folder only when one is set, and GetFullPath turns
        ' a relative setting into an absolute path.
        If REPERTOIRE_BASE <> "" Then
            dialog.InitialDirectory = System.IO.Path.GetFullPath(REPERTOIRE_BASE)
        End If

        If dialog.ShowDialog() Then
            ' CheckPathExists and CheckFileExists are the dialog's validation settings, read here
            ' as Booleans rather than tests run on the chosen file.
            If dialog.CheckPathExists Then
                If dialog.CheckFileExists Then

                    ' Strips the file name and its backslash from the full path to get the folder,
                    ' uppercased for comparison: for C:\Bases\Demo.zip, 17 minus 8 minus 1 keeps 8
                    ' characters, C:\Bases, which becomes C:\BASES.
                    Dim repertoireBase As String = UCase(VB.Left(dialog.FileName, dialog.FileName.Length - dialog.SafeFileName.Length - 1))

                    ' Extracting with ExtractExistingFileAction.Throw acts as a probe: an Occupied
                    ' result leads to the overwrite questions, and any other result means the
                    ' archive was extracted or could not be used.
                    Dim retour As Integer = ExtractArchive(dialog.FileName, repertoireBase, ExtractExistingFileAction.Throw)

                    If retour = EtatArchive.Occupied Then

                        ' The current base is the target when the folder equals the uppercased
                        ' REPERTOIRE_BASE and the archive name from RenvoieNomFichierArchive
                        ' contains the uppercased NOM_BASE.
                        If repertoireBase = UCase(REPERTOIRE_BASE) And RenvoieNomFichierArchive(dialog.FileName).Contains(UCase(NOM_BASE)) Then

                            'si la restauration est sur la base courante
                            If MsgBox(Traduire("Etes-vous sûr de vouloir restaurer sur la base courante ?", False, False, ""), MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.Yes Then

                                ' The current base is closed before the second extraction so its
                                ' files can be replaced.
                                CloseBaseSandifeed()

                                'On copie avec écrasement
                                Dim retourExtract As Integer = ExtractArchive(dialog.FileName, repertoireBase, ExtractExistingFileAction.OverwriteSilently)

                                If retourExtract = EtatArchive.ExtractionOk Then
                                    ' Drops the last four characters of NOM_BASE, its extension,
                                    ' so Demo.sdf is shown as Demo.
                                    MsgBox(Traduire("Base " & VB.Left(NOM_BASE, NOM_BASE.Length - 4) & " restaurée !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)

                                Else
                                    MsgBox(Traduire("Impossible de restaurer sur la base courante, elle est occupée", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                                End If

                                ' The base is reopened, backed up and checked whether or not the
                                ' overwrite succeeded.
                                OpenBaseSandifeed(False)

                                CreerBackup()

                                Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait

                                ' When SetParamBase returns False, AjouterParamBase is called
                                ' instead; the wait cursor covers this and the base check.
                                If Not BaseViewModel.SetParamBase() Then
                                    BaseViewModel.AjouterParamBase()
                                End If
                                VerifierBase(False, False)

                                MyMainWindow.ChangerTitle()

                                Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow

                            End If

                        Else

                            ' Files already exist in another folder or under another name, so they
                            ' are overwritten only after the user agrees.
                            If MsgBox(Traduire("La base de destination existe déjà, voulez-vous l'écraser ?", False, False, ""), MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.Yes Then

                                Dim retourExtract As Integer = ExtractArchive(dialog.FileName, repertoireBase, ExtractExistingFileAction.OverwriteSilently)

                                Select Case retourExtract
                                    Case EtatArchive.ExtractionOk
                                        MsgBox(Traduire("Base " & VB.Left(dialog.SafeFileName, dialog.SafeFileName.Length - 4) & " restaurée !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)

                                    Case EtatArchive.Damaged
                                        MsgBox(Traduire("Impossible de restaurer cette sauvegarde, elle est endommagée", False, False, ""), MsgBoxStyle.OkOnly, Nothing)

                                    Case EtatArchive.Occupied
                                        MsgBox(Traduire("Impossible de restaurer sur cette base, elle est occupée", False, False, ""), MsgBoxStyle.OkOnly, Nothing)

                                End Select

                            End If

                        End If

                    Else

                        ' Nothing was in the way: success shows the archive name without .zip, and
                        ' any other result is reported as an invalid zip.
                        If retour = EtatArchive.ExtractionOk Then
                            MsgBox(Traduire("Base " & VB.Left(dialog.SafeFileName, dialog.SafeFileName.Length - 4) & " restaurée !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)

                        Else
                            MsgBox(Traduire("Attention, le fichier n'est pas un zip valide !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                        End If

                    End If

                End If
            End If
        End If

    End Sub
#End Region

#Region "Transfert BASE"


    ''' <summary>
    ''' Opens another .sdf base chosen by the user, reads its region, technician and application
    ''' codes, then reopens the current base and shows the transfer window when the source matches.
    ''' The window only appears if the source belongs to the same application and region and its
    ''' transfer connection opened. The transfer connection is closed at the end in every branch
    ''' that gets past the first checks.
    ''' </summary>
    Public Sub TransfererBase()

        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim lNumUser As Integer
        Dim lCodeRegion As Integer
        Dim codeTechnicien As Integer
        Dim codeAppliBase As Integer

        Dim dialog As New Microsoft.Win32.OpenFileDialog()

        dialog.Filter = "Bases (*.sdf)|*.sdf"

        dialog.FilterIndex = 0

        dialog.Multiselect = False

        dialog.Title = Traduire("Sélectionner la base des données", False, False, "")

        If REPERTOIRE_BASE <> "" Then
            dialog.InitialDirectory = System.IO.Path.GetFullPath(REPERTOIRE_BASE)
        End If

        If dialog.ShowDialog() Then
            If dialog.CheckPathExists Then
                If dialog.CheckFileExists Then

                    Dim repertoireBase As String = UCase(VB.Left(dialog.FileName, dialog.FileName.Length - dialog.SafeFileName.Length - 1))

                    ' Picking the current base itself is refused, and both the folder and the file
                    ' name are compared uppercased.
                    If repertoireBase = UCase(REPERTOIRE_BASE) And UCase(dialog.SafeFileName) = UCase(NOM_BASE) Then
                        MsgBox(Traduire("Impossible!", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                    Else

                        ' The globals are pointed at the chosen file so that OpenBaseSandifeed and
                        ' the calls after it work on that base. The old values are kept in
                        ' ANCIEN_NOM_BASE and in the two locals below so they can be put back.
                        ANCIEN_NOM_BASE = NOM_BASE
                        NOM_BASE = dialog.SafeFileName

                        Dim sREPERTOIRE_BASE = REPERTOIRE_BASE
                        REPERTOIRE_BASE = VB.Left(dialog.FileName, dialog.FileName.Length - dialog.SafeFileName.Length - 1)
                        Dim sDISQUE_BASE = DISQUE_BASE
                        ' The drive is the first three characters of the full path, for instance
                        ' C:\ from C:\Bases\Autre.sdf.
                        DISQUE_BASE = VB.Left(dialog.FileName, 3)

                        db = Nothing

                        ' The region of the current base is noted before the other base is opened,
                        ' so both regions can be compared later.
                        Dim CodeRegionCourant As Integer = CODE_REGION_BASE

                        Try

                            OpenBaseSandifeed(False)
                            ' RenvoieInfoUserBase is called again until it returns a positive
                            ' value. A result of 2 stops the transfer: the globals are restored
                            ' and the current base is reopened before leaving.
                            Do
                                lNumUser = RenvoieInfoUserBase(True, True)
                            Loop Until lNumUser > 0
                            If lNumUser = 2 Then
                                MsgBox(Traduire("!", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                                NOM_BASE = ANCIEN_NOM_BASE
                                REPERTOIRE_BASE = sREPERTOIRE_BASE
                                DISQUE_BASE = sDISQUE_BASE
                                CloseBaseSandifeed()
                                OpenBaseSandifeed(False)
                                RenvoieInfoUserBase(True, False)
                                Exit Sub
                            End If

                            Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait

                            ' The region and technician codes now come from the chosen base and
                            ' are later passed to the transfer window.
                            lCodeRegion = CODE_REGION_BASE
                            codeTechnicien = CODE_TECHNICIEN_BASE

                            If Not BaseViewModel.SetParamBase() Then
                                BaseViewModel.AjouterParamBase()
                            End If

                            ' The application code stored in the base parameters is used when
                            ' present; otherwise the JalveLio application code is assumed.
                            If Not IsNothing(BaseViewModel.GetElement.Code_application_jalvelio) Then
                                codeAppliBase = BaseViewModel.GetElement.Code_application_jalvelio.Value

                            Else
                                codeAppliBase = GestionInterfaces.ApplicationJalveLio.Code_application
                            End If

                            ' The chosen base is verified only when it has the same application
                            ' and region. A different application leads to MessageErreurBaseAppli.
                            If codeAppliBase = GestionInterfaces.ApplicationJalveLio.Code_application Then
                                If lNumUser <> 2 And CodeRegionCourant = lCodeRegion Then
                                    VerifierBase(True, False)
                                End If
                            Else
                                MessageErreurBaseAppli()
                            End If

                            Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow

                        Catch ex As Exception
                            ' Errors are logged without stopping. codeAppliBase and lCodeRegion
                            ' stay 0 if the failure happens before they are set, and the steps
                            ' below still restore the current base.
                            ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
                        End Try

                        ' The transfer connection is opened while NOM_BASE and REPERTOIRE_BASE
                        ' still name the chosen file. Its result decides whether the transfer
                        ' window may be shown.
                        Dim transfertOuvert As Boolean = OpenBaseSandifeedTransfert(NOM_BASE, REPERTOIRE_BASE)

                        ' The saved values are put back so that the reopen below targets the
                        ' current base again.
                        NOM_BASE = ANCIEN_NOM_BASE

                        REPERTOIRE_BASE = sREPERTOIRE_BASE
                        DISQUE_BASE = sDISQUE_BASE

                        CloseBaseSandifeed()

                        ' The current base is opened again, beside the transfer source if it opened.
                        OpenBaseSandifeed(False)
                        RenvoieInfoUserBase(True, False)

                        Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait

                        If Not BaseViewModel.SetParamBase() Then

                            BaseViewModel.AjouterParamBase()
                        End If

                        ' Resetting the cursor here also clears a wait cursor left behind by an
                        ' exception in the Try above.
                        Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow

                        If transfertOuvert Then

                            ' The window is refused when the source has another application code
                            ' or another region than the current base.
                            If codeAppliBase <> GestionInterfaces.ApplicationJalveLio.Code_application Or lCodeRegion <> CodeRegionCourant Then

                                MsgBox(Traduire("Impossible de continuer avec cette base", False, False, ""), MsgBoxStyle.OkOnly, Nothing)

                            Else

                                Dim window As New WindowVide
                                ' TranfertBase receives the technician and region codes read from
                                ' the source base.
                                window.Content = New LansaTro.TranfertBase(codeTechnicien, lCodeRegion)
                                window.Owner = MyMainWindow
                                window.ShowDialog()

                            End If

                        End If

                        ' Reached both after the window closes and when it was not shown.
                        CloseBaseSandifeedTransfert()
                    End If


                End If

            End If

        End If

    End Sub

#End Region

#Region "Verifier base"
    ''' <summary>
    ''' Reapplies the schema named by NOM_SCHEMA to the current base through a newly built SQL
    ''' Server Compact connector. It then ensures the parameters, updates the schema date and
    ''' reopens the base. It returns False only when the connector cannot be created.
    ''' </summary>
    Public Function AppliqueSchema() As Boolean

        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim sConnStr As String

        CloseBaseSandifeed()

        ' Setting SQLCE to True selects the Compact connector, and the helpers below then use
        ' Compact syntax.
        SQLCE = True

        db = New Basesandeasy(REPERTOIRE_BASE & "\" & NOM_BASE)

        ' AutoShrink Threshold is a Compact option giving the percentage of free space allowed in
        ' the file before it shrinks automatically.
        sConnStr = "Persist Security Info=False; Data Source=" & REPERTOIRE_BASE & "\" & NOM_BASE & _
                           ";AutoShrink Threshold='60'"

        Try

            If SQLCE Then
                myBaseConnector = New SqlCeConnector(sConnStr)
            Else
                myBaseConnector = New SqlConnector(sConnStr)
            End If


        Catch ex As Exception

            ' A failure here is reported, the base is reopened and the schema is not applied.
            MsgBox("Can not open connection ! ", MsgBoxStyle.OkOnly, Nothing)
            OpenBaseSandifeed(False)
            Return False
        End Try

        ' The parameters are ensured only after the schema is applied, then the schema date is
        ' updated, and the base is reopened last.
        AppliqueSchemaSQL(NOM_SCHEMA, False)

        If Not BaseViewModel.SetParamBase() Then

            BaseViewModel.AjouterParamBase()
        End If

        BaseViewModel.MettreAJourDateSchema()

        OpenBaseSandifeed(False)

        Return True

    End Function


#End Region

#Region "Index/FK/default"

    ''' <summary>
    ''' Drops the default value of one column. The query lists every column of the table that has a
    ''' default. Under SQL Server, the second field is the default constraint name, dropped with
    ''' DROP CONSTRAINT. Under Compact, both fields hold the column name, because the default is
    ''' dropped with ALTER COLUMN.
    ''' </summary>
    Public Function SupprimerDefaultDuChamp(ByVal nomTable As String, ByVal nomChamp As String) As Boolean

        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim sSQL As String
        Dim bReussi As Boolean = True
        Dim value As Integer

        Dim listeDefault As New List(Of String)

        If (SQLCE) Then
            sSQL = "Select Column_name as CD,Column_name as CC"
            sSQL &= " From INFORMATION_SCHEMA.Columns where Table_Name = '" & Replace(nomTable, "'", "''") & "' and Column_HasDefault = 1"

        Else
            sSQL = "SELECT c.name AS Column_name, so.name as NameDef"
            sSQL &= " FROM sys.columns AS c left join dbo.sysobjects as so on c.default_object_id = so.id"
            sSQL &= " JOIN sys.objects AS o ON o.object_id = c.object_id WHERE o.name = '" & Replace(nomTable, "'", "''") & "' and c.default_object_id <> 0"
        End If

        Try

            Dim myListeIndex As IList = myBaseConnector.GetAllLignes(sSQL)

            For Each myLigneIndex In myListeIndex
                ' The column is matched case-insensitively, so nomChamp "code" matches a column
                ' named CODE.
                If UCase(myLigneIndex.Item(0)) = UCase(nomChamp) Then
                    listeDefault.Add(myLigneIndex.Item(1))
                End If
            Next


            For Each myLigneIndex In listeDefault
                If SQLCE Then
                    sSQL = "ALTER TABLE " & nomTable & " ALTER COLUMN " & myLigneIndex & " DROP DEFAULT"
                Else
                    sSQL = "ALTER TABLE " & nomTable & " DROP CONSTRAINT " & myLigneIndex
                End If
                ' A failed drop sets the result to False, but the loop still goes on to the
                ' remaining entries.
                Try
                    myBaseConnector.LanceRequete(sSQL)
                Catch
                    bReussi = False
                End Try


                EcritLog("SupprimerDefaultDuChamp " & nomTable & " - " & nomChamp & " : " & value.ToString & " ROWS AFFECTED")
            Next

        Catch ex As Exception
            EcritLog("Error:SupprimerDefaultDuChamp " & nomTable & " - " & nomChamp & " : " & ex.Message)
            bReussi = False

        End Try

        Return bReussi

    End Function

    ''' <summary>
    ''' Drops every index that includes the given column. The first failing drop ends the loop, is
    ''' logged twice and makes the result False.
    ''' </summary>
    Public Function SupprimerIndexAvecChamp(ByVal nomTable As String, ByVal nomChamp As String) As Boolean

        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim sSQL As String
        Dim bReussi As Boolean = True
        Dim value As String

        Dim listeIndex As New List(Of String)

        If (SQLCE) Then
            sSQL = "Select Column_name,index_name"
            sSQL &= " From INFORMATION_SCHEMA.Indexes where Table_Name = '" & Replace(nomTable, "'", "''") & "' ORDER BY Column_name"

        Else
            sSQL = "SELECT c.name AS Column_name, i.name as index_name"
            sSQL &= " FROM sys.indexes AS i INNER JOIN sys.index_columns AS ic ON i.object_id = ic.object_id AND i.index_id = ic.index_id"
            sSQL &= " INNER JOIN sys.columns AS c ON ic.object_id = c.object_id AND c.column_id = ic.column_id"
            sSQL &= " JOIN sys.objects AS o ON o.object_id = c.object_id WHERE o.name = '" & Replace(nomTable, "'", "''") & "'"
        End If

        Try

            Dim myListeIndex As IList = myBaseConnector.GetAllLignes(sSQL)

            For Each myLigneIndex In myListeIndex
                value = myLigneIndex.Item(0)
                If UCase(value) = UCase(nomChamp) Then
                    listeIndex.Add(myLigneIndex.Item(1))
                End If
            Next

            Dim index As Integer = listeIndex.Count

            If index > 0 Then

                For i = 0 To listeIndex.Count - 1
                    ' Names starting with PK in any case are treated as primary keys and dropped
                    ' as constraints. Other indexes use the table.index form of DROP INDEX.
                    If UCase(Left(listeIndex(i), 2)) = "PK" Then
                        sSQL = "ALTER TABLE " & nomTable & " DROP CONSTRAINT " & listeIndex(i)

                    Else
                        sSQL = "DROP INDEX " & nomTable & "." & listeIndex(i)

                    End If

                    myBaseConnector.LanceRequete(sSQL)
                    EcritLog("SupprimerIndexAvecChamp " & nomTable & " - " & nomChamp)
                Next

            End If

        Catch ex As Exception
            EcritLog("Error:SupprimerIndexAvecChamp " & nomTable & " - " & nomChamp & " : " & ex.Message)
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            bReussi = False

        End Try

        Return bReussi

    End Function

    ''' <summary>
    ''' Drops key constraints, either all of them or only those tied to one table. Names starting
    ''' with PK are included only when supprPk is True. An empty table name selects every constraint
    ''' the catalog lists.
    ''' </summary>
    Public Function SupprimerForeignKeys(Optional ByVal table As String = "", Optional ByVal supprPk As Boolean = False) As Boolean

        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim sSQL As String
        Dim list As New List(Of String)

        Dim listeASupp As New List(Of String)

        Dim index As Integer
        Dim bReussi As Boolean = True

        EcritLog("Start:SupprimerForeignKeys " & table)
        EcritLog(DateTime.Now.ToLongTimeString)

        If Not table.Equals("") Then

            ' For one table, the union returns the constraints declared on it and those of other
            ' tables that reference it. Each comes with its owning table, because a constraint is
            ' dropped through its owner.
            If SQLCE Then

                sSQL = "SELECT distinct Constraint_name as ForeignKey, table_name as TableName FROM INFORMATION_SCHEMA.KEY_COLUMN_USAGE where Table_Name = '" & Replace(table, "'", "''") & "'"
                sSQL &= " Union"
                sSQL &= " SELECT distinct CONSTRAINT_NAME as ForeignKey, CONSTRAINT_TABLE_NAME as TableName FROM INFORMATION_SCHEMA.referential_constraints where UNIQUE_CONSTRAINT_TABLE_NAME = '" & Replace(table, "'", "''") & "'"

            Else

                sSQL = "SELECT distinct(f.name) AS ForeignKey, OBJECT_NAME(f.parent_object_id) AS TableName"
                sSQL &= " FROM sys.foreign_keys AS f INNER JOIN sys.foreign_key_columns AS fc ON f.OBJECT_ID = fc.constraint_object_id left join sys.objects as o on f.referenced_object_id =o.object_id "
                sSQL &= " where o.name = '" & Replace(table, "'", "''") & "' Union"
                sSQL &= " SELECT distinct(f.name) AS ForeignKey, OBJECT_NAME(f.parent_object_id) AS TableName"
                sSQL &= " FROM sys.foreign_keys AS f INNER JOIN sys.foreign_key_columns AS fc ON f.OBJECT_ID = fc.constraint_object_id left join sys.objects as o on f.parent_object_id =o.object_id "
                sSQL &= " where o.name = '" & Replace(table, "'", "''") & "'"

            End If


        Else

            If SQLCE Then

                ' Under Compact, KEY_COLUMN_USAGE also lists primary keys, which the PK name
                ' filter below skips unless supprPk is set.
                sSQL = "SELECT DISTINCT Constraint_name as ForeignKey, table_name as TableName FROM INFORMATION_SCHEMA.KEY_COLUMN_USAGE"

            Else
                sSQL = "SELECT distinct(f.name) AS ForeignKey,OBJECT_NAME(f.parent_object_id) AS TableName"
                sSQL &= " FROM sys.foreign_keys AS f INNER JOIN sys.foreign_key_columns AS fc ON f.OBJECT_ID = fc.constraint_object_id"

            End If
        End If

        Try

            Dim myListeFK As IList = myBaseConnector.GetAllLignes(sSQL)

            For Each myLigneFK In myListeFK
                ' Rows whose owning table name starts with two underscores are skipped.
                If Left(myLigneFK.Item(1), 2) <> "__" Then
                    If supprPk Or UCase(Left(myLigneFK.Item(0), 2)) <> "PK" Then
                        list.Add(UCase(myLigneFK.Item(0)))
                        listeASupp.Add(UCase(myLigneFK.Item(1)))
                    End If
                End If
            Next

            EcritLog(DateTime.Now.ToLongTimeString)

            ' The two lists are filled together, so position i gives one constraint and the table
            ' it is dropped from.
            index = list.Count

            For i As Integer = 0 To index - 1
                sSQL = "ALTER TABLE " & listeASupp(i) & " DROP CONSTRAINT " & list(i)
                ' The first failing drop ends the loop, leaves later constraints in place and is
                ' logged with the statement that failed.
                myBaseConnector.LanceRequete(sSQL)
            Next

        Catch ex As Exception
            EcritLog("Error : SupprimerForeignKeys " & table & " - " & sSQL & " : " & ex.Message)
            bReussi = False

        End Try

        Return bReussi

    End Function


#End Region

End Module
