' Base for preparing an update export: it dumps a set of database tables to text files in a
' working folder under REP_TEMP and zips them for an IEnvoieMaj to send. Subclasses choose the
' table set through RenvoieCodeTable, the archive and control-file names, the remote subfolder and
' how the update date is saved. PrepareMaj without arguments fills typesMAJ and runs the per-type
' export for each entry, stopping at the first False. The public fields carry options that the
' senders read afterwards.
Imports System.IO
Imports System.Text
Imports Ionic.Zip

Public MustInherit Class PreparationMaj
    ''' <summary>
    ''' Pwd is read by the mail sender; Silencieux, ListeCategories, Ecrase, MessageInformatif and
    ''' Commentaire are read by the Internet sender; MajVersionProduction is read by PrepareMaj.
    ''' </summary>
    Public Pwd As Boolean = False
    Public Silencieux As Boolean = True
    Public ListeCategories As List(Of Categorie) = Nothing
    Public MessageInformatif As Boolean = False
    Public Commentaire As String = ""
    Public RepDestination As String = ""
    Public Ecrase As Boolean = False
    Public MajVersionProduction As Boolean = False
    Private _typesMAJ As List(Of ITypeMAJ)
    Private _listeLocations As IList = Nothing
    Public Overridable Function GetNomArchive(typeMAJ As ITypeMAJ) As String
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Return typeMAJ.RenvoieNomFichierMAJ
    End Function

    Public Overridable Function GetChemin() As String
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Return ""
    End Function


    Public Overridable Function GetNomFichierMAJ(typeMAJ As ITypeMAJ) As String
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        GetNomFichierMAJ = typeMAJ.RenvoieNomFichierDate

    End Function
    Public Function RenvoieListeTables() As List(Of TableDefinition)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Return BaseViewModel.RenvoieListeTables(RenvoieCodeTable)

    End Function

    Public Property typesMAJ As List(Of ITypeMAJ)
        Set(value As List(Of ITypeMAJ))
            _typesMAJ = value
        End Set
        Get
            Return _typesMAJ
        End Get
    End Property

    Public Property ListeLocations As IList
        Set(value As IList)
            Me._listeLocations = value
        End Set
        Get
            Return Me._listeLocations
        End Get
    End Property

    ''' <summary>
    ''' REP_TEMP and the folder name are joined without a separator. The parameter is untyped, so
    ''' RenvoieNomDossier is called late-bound.
    ''' </summary>
    Public Function RenvoieRepInter(typeMAJ) As String
        Return REP_TEMP & typeMAJ.RenvoieNomDossier
    End Function

    Public MustOverride Function GetNomArchiveDestination(typeMaj As ITypeMAJ) As String
    Public MustOverride Function RenvoieCodeTable() As Integer
    Public MustOverride Sub SauvegarderEtatMaj()

    Public Overridable Function PrepareMaj() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        typesMAJ = New List(Of ITypeMAJ)

        ' Outside test mode only the production type is prepared. In test mode the test type comes
        ' first, and the production type follows when MajVersionProduction is set, so typesMAJ
        ' holds one or two entries.
        If Not VERSION_TEST Then
            typesMAJ.Add(New TypeMAJProduction())
        Else
            typesMAJ.Add(New TypeMAJTest())
            If MajVersionProduction Then
                typesMAJ.Add(New TypeMAJProduction())
            End If

        End If

        For Each typeMAJ In typesMAJ
            If Not PrepareMaj(typeMAJ) Then
                Return False
            End If
        Next

        Return True

    End Function

    Public Function PrepareMaj(typeMAJ As ITypeMAJ) As Boolean
        Dim definition As TableDefinition
        Dim tables As List(Of TableDefinition)
        Dim nomArchive As String
        Dim versionSandifeed As System.Version
        Dim repDestinationInter As String
        Dim limiteMemoire As Boolean

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        nomArchive = GetNomArchive(typeMAJ)

        repDestinationInter = RenvoieRepInter(typeMAJ)
        ChangerCultureInfo()
        'Verifie que le repertoire destination existe bien
        If Dir(repDestinationInter, FileAttribute.Directory) = "" Then
            ' Dir returns an empty string for a missing path, so the folder is created only when
            ' absent; an earlier archive of the same name is then deleted.
            MkDir(repDestinationInter)
        End If

        If Dir(repDestinationInter & "\" & nomArchive & ".zip", FileAttribute.Normal) <> "" Then
            System.IO.File.Delete(repDestinationInter & "\" & nomArchive & ".zip")
        End If

        versionSandifeed = System.Reflection.Assembly.GetExecutingAssembly.GetName().Version

        ' Records the preparation time and the running assembly version, overwriting any earlier
        ' copy.
        Using outputWriter = New StreamWriter(repDestinationInter & "\" & "DATESDIF.TXT", False)
            outputWriter.WriteLine(Date.Now.ToString)
            outputWriter.WriteLine(versionSandifeed)
        End Using
        tables = RenvoieListeTables()


        'Pour chaque definition table
        For Each definition In tables

            ' Tables missing from the database are skipped without error. limiteMemoire is reset
            ' for each table; when it is True at the check, a second UTF-8 file _2.TXT is written,
            ' while the main file uses the system default encoding.
            If ExisteTable(definition.Nom) Then
                limiteMemoire = False

                GenerationFichier.EcritEnteteTableDansFichier(definition.Nom, repDestinationInter & "\" & definition.Nom & ".TXT", Encoding.Default)

                GenerationFichier.EcritTableDansFichier(definition.Nom, repDestinationInter & "\" & definition.Nom & ".TXT", Encoding.Default, False, False, limiteMemoire, "")

                If limiteMemoire Then
                    GenerationFichier.EcritEnteteTableDansFichier(definition.Nom, repDestinationInter & "\" & definition.Nom & "_2.TXT", Encoding.UTF8)
                    GenerationFichier.EcritTableDansFichier(definition.Nom, repDestinationInter & "\" & definition.Nom & "_2.TXT", Encoding.UTF8, False, False, False, "")
                End If

                ' Each exported table is marked in ETAT_MAJ for the base user and region. ETAT_MAJ
                ' itself is exported only after this loop, so the archived state includes these
                ' marks.
                EcritEtatMAJTable(definition.Nom, CODE_TECHNICIEN_BASE, CODE_REGION_BASE, FileDateTime(repDestinationInter & "\" & definition.Nom & ".TXT"))
            End If

        Next

        'On ajoute dans le zip
        Using zip1 As ZipFile = New ZipFile()
            zip1.Comment = "Contoso Logiciels - Paul Martin"
            For Each definition In tables
                If Dir(repDestinationInter & "\" & definition.Nom & ".TXT", FileAttribute.Normal) <> "" Then

                    ' Only table files found in the folder are added, placed at the archive root.
                    zip1.AddFile(repDestinationInter & "\" & definition.Nom & ".TXT", String.Empty)

                End If
                If Dir(repDestinationInter & "\" & definition.Nom & "_2.TXT", FileAttribute.Normal) <> "" Then

                    zip1.AddFile(repDestinationInter & "\" & definition.Nom & "_2.TXT", String.Empty)

                End If
            Next

            GenerationFichier.EcritEnteteTableDansFichier("ETAT_MAJ", repDestinationInter & "\" & "ETAT_MAJ.TXT", Encoding.Default)
            GenerationFichier.EcritTableDansFichier("ETAT_MAJ", repDestinationInter & "\" & "ETAT_MAJ.TXT", Encoding.Default, False, False, False, "")
            If Dir(repDestinationInter & "\" & "ETAT_MAJ.TXT", FileAttribute.Normal) <> "" Then
                zip1.AddFile(repDestinationInter & "\" & "ETAT_MAJ.TXT", String.Empty)
            End If
            zip1.Save(repDestinationInter & "\" & nomArchive & ".zip")
        End Using

        ' Returns True on every path that completes; failures surface as exceptions from the file,
        ' export or zip calls.
        Return True

    End Function

    ''' <summary>
    ''' Records in ETAT_MAJ that the table was exported for this user and region and is not yet
    ''' synchronised. ETAT_MAJ has no date column in this program, so dateFichier is not stored.
    ''' </summary>
    Private Sub EcritEtatMAJTable(nomTable As String, codeUser As Integer, codeRegion As Integer, dateFichier As Date)
        If db.ExecuteCommand("UPDATE ETAT_MAJ SET Synchronise = 0 WHERE Nom_table = {0} AND Code_user = {1} AND Code_region_user = {2}", nomTable, codeUser, codeRegion) = 0 Then
            db.ExecuteCommand("INSERT INTO ETAT_MAJ (Code_region_user, Code_user, Nom_table, Synchronise) VALUES ({0}, {1}, {2}, 0)", codeRegion, codeUser, nomTable)
        End If
    End Sub
End Class
