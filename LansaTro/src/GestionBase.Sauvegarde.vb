' Moves a user's rows to the base user codes, reads the database schema from INFORMATION_SCHEMA,
' and backs up the database file by copying it, zipping it or uploading it. ChangeCodeUserBase
' drops the foreign keys, goes through each base table that has CODE_USER and CODE_REGION_USER,
' renames clashing products and rewrites the owner codes. It then forces the regional and national
' update checks and restores the keys. The helpers ExisteTable and ExisteChampDansTable decide
' which tables and columns each step touches. The zip backups call CloseBaseCaltalin before
' CompressFile and OpenBaseCaltalin after it, and SauveBaseInternet also uploads a version file
' through EnregistreVersionFTP.
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Input
Imports iTextSharp.text.pdf
Imports iTextSharp.text
Imports System.IO
Imports Ionic.Zip.ZipFile


Partial Module GestionBase

    ''' <summary>
    ''' Rows owned by (technicienAvant, regionAvant) are rewritten to CODE_TECHNICIEN_BASE /
    ''' CODE_REGION_BASE, and the country code is replaced when paysAvant differs from
    ''' CODE_PAYS_BASE. Foreign keys are removed first and added back at the end, so key columns can
    ''' be updated table by table in any order without breaking constraints part way through.
    ''' </summary>
    Public Sub ChangeCodeUserBase(ByVal technicienAvant As Integer, ByVal regionAvant As Integer, ByVal paysAvant As Integer, Optional ByVal supression As Boolean = False)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        System.Windows.Input.Mouse.OverrideCursor = Cursors.Wait

        SupprimerForeignKeys("", False)

        ' Si tables de travail
        If regionAvant <> CODE_REGION_BASE Then
            ' Only for a region change: regional products (Origine 'R') become technician products
            ' ('T'), lose their origin links and get regional = 0 and statut = 2, as most updates
            ' in this method do.
            ProduitViewModel.ChangerCodeUserBase(technicienAvant, regionAvant)
            Dim requeteInit As String = "UPDATE PRODUIT set ORIGINE = 'T', CODE_PRODUIT_ORIG = NULL, CODE_ENTITE_ORIG = NULL, regional = 0, statut = 2"
            Dim requete As String = requeteInit & " where Code_user = " & technicienAvant & " and Code_region_user = " & regionAvant
            requete = requete & " and Origine = '" & "R" & "'"
            myBaseConnector.LanceRequete(requete)
            ' Products of the old owner that still carry the old region in CODE_REGION are moved
            ' to the base region. This runs before the loop below rewrites their owner codes.
            requete = "UPDATE PRODUIT set CODE_REGION = " & CODE_REGION_BASE & ", statut = 2"
            requete = requete & " where Code_user = " & technicienAvant & " and Code_region_user = " & regionAvant
            requete = requete & " and CODE_REGION = " & regionAvant
            myBaseConnector.LanceRequete(requete)
            ' Nutrient rows of the old owner that were managed by 'R' are switched to 'T',
            ' matching the product conversion above.
            requete = "UPDATE NUTRIMENT_PRODUIT set GERE_PAR = '" & "T" & "', statut = 2"
            requete = requete & " where Code_user = " & technicienAvant & " and Code_region_user = " & regionAvant
            requete = requete & " and Gere_par = '" & "R" & "'"
            myBaseConnector.LanceRequete(requete)
        End If

        ' Every base table in the schema is visited. ETAT_MAJ is skipped entirely, including the
        ' country update further down.
        For Each obj In myBaseConnector.GetAllLignes("Select TABLE_NAME from INFORMATION_SCHEMA.TABLES WHERE table_type = 'table'")
            Dim nomTable As String = obj(0)
            If nomTable = "ETAT_MAJ" Then
                Continue For
            End If
            ' Only tables that have both owner columns are rewritten. Each table is handled inside
            ' its own Try, so a failing table is logged and the loop moves on to the next one.
            If ExisteChampDansTable(nomTable, "CODE_USER") And ExisteChampDansTable(nomTable, "CODE_REGION_USER") Then
                Try
                    ' 3.99 A Vérifier à l'usage => Suppression de tous les Nutriments produit des produits régionaux
                    ' Nécessaire car bug vers 3.95 écrasant les nutriments techniciens dans le cas régional
                    If ExisteChampDansTable(nomTable, "CODE_ELEVEUR") And UCase(nomTable) <> "PRODUIT" Then
                        ' For tables with CODE_ELEVEUR other than PRODUIT, the rows the base owner
                        ' already holds with Code_eleveur = 0 are deleted first. After the UPDATE
                        ' below, only the moved rows remain for that owner.
                        Dim requeteSuppression As String = "Delete from " & nomTable & " where CODE_USER = " & CODE_TECHNICIEN_BASE & " and CODE_REGION_USER = " & CODE_REGION_BASE & " and Code_eleveur = 0"
                        myBaseConnector.LanceRequete(requeteSuppression)
                    End If
                    ' Il faut faire un renommage systématique des produits pour éviter les doublons
                    If UCase(nomTable) = "PRODUIT" Then
                        ' Each product of the old owner gets a name that no base-owner product
                        ' uses yet. This runs before the owner codes change, while both sets can
                        ' still be told apart.
                        Dim requete2 As String = "SELECT * from " & nomTable & " where CODE_USER = " & technicienAvant & " and CODE_REGION_USER = " & regionAvant

                        For Each l In myBaseConnector.GetAllLignes(requete2)
                            Dim nomProduit As String = l("NOM")
                            Dim codeProduit As String = l("CODE_PRODUIT")
                            Dim trouve As Boolean = False
                            Dim i As Integer = 1
                            Dim nomTrouve As String = nomProduit
                            ' The original name is tried first, then a suffix "~i" is added to a
                            ' shortened name. For example, if "Orge" is taken, "Orge~1" is tried,
                            ' then "Orge~2". For i = 10 the name is Left(name, 46) & "~10", so a
                            ' result is at most 49 characters.
                            Do While Not trouve
                                Dim requete3 As String = "Select * from PRODUIT where nom = '" & Replace(nomTrouve, "'", "''") & "' and Code_user = " & CODE_TECHNICIEN_BASE & " and Code_region_user = " & CODE_REGION_BASE
                                If myBaseConnector.IsLigneExists(requete3) Then
                                    nomTrouve = Left(nomProduit, 48 - i.ToString.Length) & "~" & i
                                    i = i + 1
                                Else
                                    trouve = True
                                    If nomTrouve <> "" Then
                                        ' The product is updated once a free name is found, even
                                        ' when that is its original name. A product whose name is
                                        ' empty is left unchanged.
                                        myBaseConnector.LanceRequete("UPDATE PRODUIT set NOM = '" & Replace(nomTrouve, "'", "''") & "', statut = 2 where CODE_USER = " & technicienAvant & " and CODE_REGION_USER = " & regionAvant & " and Code_produit = " & codeProduit)
                                    End If
                                End If
                            Loop
                        Next
                    End If

                    ' This moves all the table's rows from the old owner to the base owner. statut
                    ' = 2 is added only when the table has a statut column.
                    Dim requete As String = "UPDATE " & nomTable & " set CODE_USER = " & CODE_TECHNICIEN_BASE & ", CODE_REGION_USER = " & CODE_REGION_BASE
                    If ExisteChampDansTable(nomTable, "statut") Then
                        requete = requete & ", statut = 2"
                    End If
                    requete = requete & " where Code_user = " & technicienAvant & " And Code_region_user = " & regionAvant
                    myBaseConnector.LanceRequete(requete)
                Catch ex As Exception
                    ' On error the cursor goes back to the arrow and the loop continues with the
                    ' next table. The cursor is not set back to wait afterwards.
                    Mouse.OverrideCursor = Cursors.Arrow
                    Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod())
                End Try
            End If
            ' For a country change, every table with CODE_PAYS has its old country code replaced
            ' by CODE_PAYS_BASE, except the listed reference tables. This update is not filtered
            ' by owner, so it covers all users' rows.
            If paysAvant <> CODE_PAYS_BASE Then
                If ExisteChampDansTable(nomTable, "CODE_PAYS") Then
                    Try
                        If nomTable <> "PAYS" And nomTable <> "PAYS_REGION" And nomTable <> "TECHNICIEN" And nomTable <> "USINE" And nomTable <> "MAXIMUM" Then
                            Dim requete As String = "UPDATE " & nomTable & " set CODE_PAYS = " & CODE_PAYS_BASE
                            requete = requete & " where Code_pays = " & paysAvant
                            myBaseConnector.LanceRequete(requete)
                        End If
                    Catch ex As Exception
                        Mouse.OverrideCursor = Cursors.Arrow
                        Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod())
                    End Try
                End If
            End If
        Next
        Dim gestionDonnees As GestionMAJDonnees = New GestionMAJDonnees
        ' Passage en transfert total pour les produits techniciens dont le produit d'origine sous numéro - Product n°
        If regionAvant <> CODE_REGION_BASE Then
            ' After a region change, the regional update check for the base region is forced. The
            ' national check below is forced only after a country change.
            Dim verificationMAJRegionaux As VerifierMAJRegionaux = New VerifierMAJRegionaux(CODE_REGION_BASE)
            verificationMAJRegionaux.ForcerMaj()
        End If
        If paysAvant <> CODE_PAYS_BASE Then
            Dim verificationMAJNationaux As VerifierMAJNationaux = New VerifierMAJNationaux
            verificationMAJNationaux.ForcerMaj()
        End If

        If ExisteTable("CALCUL_CARTE") Then
            ' The technician code in CALCUL_CARTE is aligned with the new owner, but only for rows
            ' that are now owned by the base codes.
            myBaseConnector.LanceRequete("UPDATE CALCUL_CARTE set Code_technicien = " & CODE_TECHNICIEN_BASE & " where CODE_USER = " & CODE_TECHNICIEN_BASE & " And CODE_REGION_USER = " & CODE_REGION_BASE)
        End If

        If ExisteChampDansTable("ELEVEUR", "CODE_TECHNICIEN") Then
            ' ELEVEUR rows now owned by the base codes get the base technician. The next statement
            ' gives them the base region, each only if the column exists.
            myBaseConnector.LanceRequete("UPDATE ELEVEUR set Code_technicien = " & CODE_TECHNICIEN_BASE & " where CODE_USER = " & CODE_TECHNICIEN_BASE & " And CODE_REGION_USER = " & CODE_REGION_BASE)
        End If
        If ExisteChampDansTable("ELEVEUR", "CODE_REGION") Then
            myBaseConnector.LanceRequete("UPDATE ELEVEUR set Code_region = " & CODE_REGION_BASE & " where CODE_USER = " & CODE_TECHNICIEN_BASE & " And CODE_REGION_USER = " & CODE_REGION_BASE)
        End If

        If ExisteTable("PARAM") And CODE_TECHNICIEN_BASE <> technicienAvant Then
            ' PARAM rows of the old technician are deleted only when the technician actually
            ' changed. Otherwise the current user's parameters would be lost.
            myBaseConnector.LanceRequete("DELETE from PARAM where Code_technicien = " & technicienAvant)
        End If

        AjouterForeignKeys("")
        System.Windows.Input.Mouse.OverrideCursor = Cursors.Arrow

    End Sub


    Public Sub SupprimerCodeUserBase(ByVal technicienASupprimer As Integer, ByVal regionASupprimer As Integer)

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())

        System.Windows.Input.Mouse.OverrideCursor = Cursors.Wait

    End Sub

    ''' <summary>
    ''' Returns True if a base table with exactly this name exists. Quotes in the name are doubled
    ''' for the SQL literal, and any query failure is logged and reported as False.
    ''' </summary>
    Public Function ExisteTable(ByVal nomTable As String) As Boolean

        Try
            Dim requete As String = "Select * from INFORMATION_SCHEMA.TABLES WHERE table_type = 'table' and TABLE_NAME = '" & Replace(nomTable, "'", "''") & "'"
            Return myBaseConnector.IsLigneExists(requete)
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodInfo.GetCurrentMethod())
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The table's column names are read on every call and compared case-insensitively, stopping at
    ''' the first match. Returns False when the table has no such column, does not exist, or the
    ''' query fails.
    ''' </summary>
    Public Function ExisteChampDansTable(ByVal nomTable As String, ByVal nomChamp As String) As Boolean
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try
            Dim requete As String = "Select COLUMN_NAME from INFORMATION_SCHEMA.COLUMNS WHERE table_name = '" & Replace(nomTable, "'", "''") & "'"
            Dim lignes As IList = myBaseConnector.GetAllLignes(requete)
            Dim champCourant As String
            For Each temp As Object In lignes

                champCourant = temp(0)
                If UCase(champCourant) = UCase(nomChamp) Then
                    Return True
                End If
            Next
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodInfo.GetCurrentMethod())
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the table's column names in upper case. The list is empty for an unknown table, and
    ''' holds whatever was gathered so far if the query fails.
    ''' </summary>
    Public Function RenvoieChampsTable(ByVal nomTable As String) As List(Of String)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Dim retourString As New List(Of String)
        Try
            Dim requete As String = "Select COLUMN_NAME from INFORMATION_SCHEMA.COLUMNS WHERE table_name = '" & Replace(nomTable, "'", "''") & "'"
            Dim lignes As IList = myBaseConnector.GetAllLignes(requete)
            For Each temp As Object In lignes
                retourString.Add(UCase(temp(0)))
            Next
            Return retourString
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodInfo.GetCurrentMethod())
            Return retourString
        End Try
    End Function

    ''' <summary>
    ''' Returns True as soon as one TABLE_DEFINITION row with this Nom has maj_maxi false, and False
    ''' when no row matches. There is no Try here, so query errors reach the caller.
    ''' </summary>
    Public Function EstUneTableMaitre(ByVal nom As String) As Boolean
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Dim requete As String = "Select maj_maxi from TABLE_DEFINITION where Nom = '" & Replace(nom, "'", "''") & "'"
        Dim lignes As IList = myBaseConnector.GetAllLignes(requete)
        For Each leTemp As Object In lignes
            If Not leTemp(0) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Copies the .sdf database to the chosen path, overwriting any file already there. It refuses
    ''' when both name and folder are unchanged. Every path returns False, and a copy error is only
    ''' logged.
    ''' </summary>
    Public Function SauvegargerBaseSous()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Dim enregistrefichier As New Microsoft.Win32.SaveFileDialog

        enregistrefichier.Filter = "Bases (*.sdf)|*.sdf"
        enregistrefichier.FilterIndex = 0
        enregistrefichier.Title = Traduire("Enregistrer la base sous un autre nom", False, False, "")
        enregistrefichier.RestoreDirectory = True

        If REPERTOIRE_BASE <> "" Then
            enregistrefichier.InitialDirectory = System.IO.Path.GetFullPath(REPERTOIRE_BASE)
        End If

        If enregistrefichier.ShowDialog() Then

            If enregistrefichier.CheckPathExists Then
                Dim nomChoisi = enregistrefichier.SafeFileName
                ' The folder is found by removing the file name and its separator from the full
                ' path. For example, "C:\B\x.sdf" minus "x.sdf" and one more character gives
                ' "C:\B".
                Dim repertoireChoisi = Left(enregistrefichier.FileName, enregistrefichier.FileName.Length - enregistrefichier.SafeFileName.Length - 1)
                ' This comparison is an exact string match. A folder that differs only in case or
                ' spelling counts as a new destination.
                If nomChoisi = NOM_BASE And repertoireChoisi = REPERTOIRE_BASE Then
                    FunctionsApplication.MsgBox(Traduire("Vous n'avez changé ni le nom ni le chemin de la base !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                Else
                    Try
                        System.IO.File.Copy(REPERTOIRE_BASE & "\" & NOM_BASE, repertoireChoisi & "\" & nomChoisi, True)
                    Catch ex As Exception
                        Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod())
                    End Try
                End If
            End If

        End If

        Return False

    End Function

    ''' <summary>
    ''' Zips the database to a place the user picks. The suggested name replaces the last four
    ''' characters of NOM_BASE, so "base.sdf" becomes "base.zip". Returns False in every case.
    ''' </summary>
    Public Function SauvegargerBaseLocal()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Dim enregistrefichier As New Microsoft.Win32.SaveFileDialog

        enregistrefichier.Filter = "Bases (*.zip)|*.zip"
        enregistrefichier.FilterIndex = 0
        enregistrefichier.Title = Traduire("Enregistrer la base sous un autre nom", False, False, "")
        enregistrefichier.FileName = Left(NOM_BASE, NOM_BASE.Length - 4) & ".zip"
        enregistrefichier.RestoreDirectory = True

        Try


            If REPERTOIRE_BASE <> "" Then
                enregistrefichier.InitialDirectory = System.IO.Path.GetFullPath(REPERTOIRE_BASE)
            End If

            If enregistrefichier.ShowDialog() Then

                If enregistrefichier.CheckPathExists Then
                    Dim nomChoisi = enregistrefichier.SafeFileName
                    Dim repertoireChoisi = Left(enregistrefichier.FileName, enregistrefichier.FileName.Length - enregistrefichier.SafeFileName.Length - 1)
                    ' The database is closed so the file can be read for compression, and reopened
                    ' afterwards. Compression exceptions are swallowed by the inner Catch, so the
                    ' reopen always runs.
                    CloseBaseCaltalin()
                    Try
                        ' CompressFile logs its own errors and reports them by returning False.
                        If Not CompressFile(REPERTOIRE_BASE & "\" & NOM_BASE, repertoireChoisi & "\" & nomChoisi, "", True) Then
                            FunctionsApplication.MsgBox(Traduire("Erreur lors de la compression de la base !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                        End If
                    Catch ex As Exception

                    End Try
                    OpenBaseCaltalin(False)
                End If
            End If

        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod())
        End Try

        Return False

    End Function


    ''' <summary>
    ''' Uploads a zip of the database to the clients folder on the write server. Returns True only
    ''' after a successful upload. It returns False in developer mode, without an open connection
    ''' and FTP writing, when the base and licence technician names differ, or when the server or
    ''' upload fails. The visualiser parameter only controls the messages.
    ''' </summary>
    Public Function SauveBaseInternet(Optional ByVal visualiser As Boolean = False) As Boolean
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())

        Dim rep As Boolean = True

        If DEVELOPPEUR Then
            Return False
        End If
        If CONNEXION_ADSL_OUVERTE And ECRITURE_FTP Then
            If NOM_TECHNICIEN_BASE = NOM_TECHNICIEN_INI Then
                Mouse.OverrideCursor = Cursors.Wait
                ' The remote folder is the technician name in lower case with "~" and spaces
                ' removed. For example, "Ab Cd~2" becomes "abcd2".
                Dim Dossier As String = LCase(NOM_TECHNICIEN_BASE)
                Dossier = Replace(Dossier, "~", "")
                Dossier = Replace(Dossier, " ", "")

                CloseBaseCaltalin()

                ' Lecture de l'adresse du serveur ftp Clients

                Dim Fcourt As String = Left(Declarations.NOM_BASE, Len(Declarations.NOM_BASE) - 4)

                ' The zip is written next to the database as name + ".ZIP", with the last four
                ' characters of the name removed. The upload below reads the same file through its
                ' ".zip" spelling, and the remote name has its accents removed.
                CompressFile(Declarations.REPERTOIRE_BASE & "\" & Declarations.NOM_BASE, Declarations.REPERTOIRE_BASE & "\" & Fcourt & ".ZIP", "", True)

                ' The version file is sent before the backup. It runs its own checks and never
                ' changes the result here.
                EnregistreVersionFTP()

                Dim adr = ControleURLAccessibleEcriture(URLEcriture.SolviviaNouveau)
                If adr <> "" Then
                    If EcritureFichier(Declarations.REPERTOIRE_BASE & "\" & Fcourt & ".zip", TraitementChaines.SansAccents(Fcourt) & ".ZIP", adr & "/clients/" & Dossier & "/", False) Then
                        ' On success the cursor is reset here. Failures reach the shared block
                        ' below, which resets it and shows the generic message.
                        Mouse.OverrideCursor = Cursors.Arrow
                        If visualiser Then
                            FunctionsApplication.MsgBox(Traduire("Sauvegarde effectuée sur Internet !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                        End If
                    Else
                        rep = False
                    End If
                Else
                    rep = False
                End If
                ' The database is reopened whether the upload succeeded or not. The name-mismatch
                ' branch never closed it.
                OpenBaseCaltalin(False)
            Else
                If visualiser Then
                    FunctionsApplication.MsgBox(Traduire("Les noms de l'utilisateur de la base et du propriétaire du logiciel ne correspondent pas, la sauvegarde ne peut se faire.", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                End If
                ' This return skips the shared failure block, so only the name-mismatch message is
                ' shown.
                Return False
            End If
        Else
            rep = False
        End If
        If Not rep Then
            Mouse.OverrideCursor = Cursors.Arrow
            If visualiser Then
                FunctionsApplication.MsgBox(Traduire("Impossible de sauvegarder sur Internet pour le moment !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            End If
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' With inet set, the backup is delegated to SauveBaseInternet, and BaseViewModel is told only
    ''' when that succeeds. Otherwise a local zip is written next to the database.
    ''' </summary>
    Public Function SauvegardeAutomatiqueBase(Optional ByVal inet As Boolean = False) As Boolean
        Dim test As Boolean = False
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        If DEVELOPPEUR And test Then
            Return False
        End If
        Try
            If inet Then
                If SauveBaseInternet(False) Then
                    BaseViewModel.MettreAJourSauvegardeInet()
                    Return True
                Else
                    Return False
                End If
            End If
            ' Close, compress and reopen follow the same order as SauvegargerBaseLocal. The Catch
            ' below reopens the database too, so an error during compression does not leave it
            ' closed.
            CloseBaseCaltalin()
            CompressFile(REPERTOIRE_BASE & "\" & NOM_BASE, REPERTOIRE_BASE & "\" & Left(NOM_BASE, Len(NOM_BASE) - 4) & ".ZIP", "", True)
            OpenBaseCaltalin(False)
            BaseViewModel.MettreAJourSauvegarde()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod())
            OpenBaseCaltalin(False)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Writes the application version and the current time to a temporary file and uploads it as
    ''' "&lt;technician name without spaces&gt;.ver". It does nothing unless the base and licence
    ''' names match, the connection and FTP writing are enabled, and this is not developer mode.
    ''' </summary>
    Public Sub EnregistreVersionFTP()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try
            If NOM_TECHNICIEN_BASE <> NOM_TECHNICIEN_INI Then
                Exit Sub
            End If
            If Not CONNEXION_ADSL_OUVERTE Or Not ECRITURE_FTP Or DEVELOPPEUR Then
                Exit Sub
            End If
            Dim adresseConnexion = ControleURLAccessibleEcriture(URLEcriture.SolviviaNouveau)
            VersionApplicationTxt = RenvoieVersionApplication()
            If adresseConnexion <> "" Then
                Dim nomFichier As String = Replace(NOM_TECHNICIEN_BASE, " ", "") & ".ver"
                ' The temporary file is overwritten on each call. It is closed before
                ' EcritureFichier so both lines are flushed to disk before the upload reads it.
                Using f As New StreamWriter(REP_TEMP & "TOTO.TXT", False)
                    f.WriteLine(VersionApplicationTxt & " (.Net)")
                    f.WriteLine(DateTime.Now.ToString())
                    f.Close()
                    EcritureFichier(REP_TEMP & "TOTO.TXT", nomFichier, adresseConnexion & "/clients/versions/", False)
                End Using
            Else
                Exit Sub
            End If
        Catch ex As Exception
            ' Errors are logged without a message, so a failed version upload never interrupts the
            ' backup that called it.
            Logger.ErrorWithoutMessage(ex, MethodInfo.GetCurrentMethod())
        End Try
    End Sub


End Module
