' Reads a tab-separated schema description into a 1-based array of table definitions (fields,
' indexes and follow-up queries), then brings the current database in line with it, on SQL Server
' Compact when SQLCE is set and on full SQL Server otherwise. When the database is not being
' created, foreign keys are removed first so that later drops and alters are not blocked. The
' first pass walks the tables already in the database: it drops columns the schema lacks and drops
' empty tables the schema lacks. The second pass walks the schema tables and creates each missing
' one, or adds, alters and re-indexes an existing one, running its queries. All SQL goes through
' the shared myBaseConnector, and foreign keys are put back through AjouterForeignKeys at the very
' end.
Imports LansaTro.Declarations
Imports System.Data.SqlServerCe
Imports System.IO
Imports System.Text
Imports LansaTro.FunctionsApplication
Imports LansaTro.GestionDonnees
Imports LansaTro.GestionApplication

Partial Module GestionBase

    '/// <summary>Applique le schema décrit dans le fichier sur la base courante
    '/// <param name="fileSchema" Type="String">Fichier de description du schéma</param>
    '/// <param name="creation" Type="bool">Base en cours de création</param>
    '/// </summary>
    Public Sub AppliqueSchemaSQL(ByVal fileSchema As String, ByVal creation As Boolean)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim arrayReq() As String
        Dim Ligne As String

        Dim ChampExist As Boolean
        Dim TableExist As Boolean
        Dim index As Integer
        ' Holds the name of the last index dropped in the "index not in schema" loop. It is
        ' declared once for the whole sub and only changes at that drop, so a name that comes on
        ' consecutive catalog rows (one row per indexed column) is dropped only once.
        Dim pkname As String = ""

        ' Holds the column default as read from the database catalog, with its outer wrapper
        ' characters stripped, so it can be compared with the plain default written in the schema
        ' file.
        Dim ParDefaulOrig As String

        ' Holds the 1-based position in SchemaTables found by the linear search of the first pass;
        ' it stays at NbSchemaTables + 1 when no table matches.
        Dim TableCourante As Integer
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim l As Integer
        Dim longueur As Integer
        Dim nbColonnes As Integer
        Dim intResults As Integer

        Dim TablesSource As New List(Of String)
        ' ChampsSource and the type, length, default, default-name and ChampNotNull lists are
        ' parallel: position k in each describes the same database column. For that reason they
        ' are cleared together and always receive one entry each per column read.
        Dim ChampsSource As New List(Of String)
        Dim ChampsTypeSource As New List(Of String)
        Dim ChampsLengthSource As New List(Of String)
        Dim ChampsDefaultSource As New List(Of String)
        Dim ChampsDefaultName As New List(Of String)
        Dim ChampNotNull As New List(Of Boolean)

        ' IndexSource and IndexChampSource hold one entry per (index, column) catalog row, so a
        ' two-column index name appears twice, once beside each of its columns.
        Dim IndexSource As New List(Of String)
        Dim IndexChampSource As New List(Of String)

        Dim req As String = ""
        Dim sql As String = ""

        ' The loop counter is copied here before the FindIndex and Exists lambdas read it, so each
        ' predicate sees the value of the current iteration.
        Dim indiceRecherche As Integer = 0
        Dim tableRecherche As String

        ' A missing file only logs a message. Nothing in the database is touched, and foreign keys
        ' are not removed, so none need restoring.
        If Not File.Exists(fileSchema) Then
            EcritLog("--- Le fichier schema n'existe pas : " & fileSchema)
            Return
        End If

        '// Vérification de l'existence des entités
        If (Not creation) Then
            ' When updating, foreign keys are removed before any column or table is dropped or
            ' altered. A False result is taken to mean the base is held open elsewhere, and End
            ' then stops the whole application, not just this sub.
            If Not SupprimerForeignKeys("", True) Then
                FunctionsApplication.MsgBox(TraitementChaines.Traduire("La base est ouverte dans une autre application", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                End
            End If
        End If

        EcritLog("Start:AppliqueSchemaSQL ")

        ' SchemaTables is used from index 1 upward and slot 0 is never filled. NbSchemaTables is
        ' always the index of the last TABLE line read, so each following CHAMP, INDEX, CHAMPIND
        ' or REQUETE line attaches to that table.
        Dim NbSchemaTables As Integer = 0
        Dim SchemaTables() As DefTable = Nothing

        ReDim Preserve SchemaTables(NbSchemaTables + 1)
        ' Code page 1252 is used so that accented characters in the file decode as Windows Western
        ' text.
        Dim schemaReader As New StreamReader(fileSchema, Encoding.GetEncoding(1252))

        'Récupération du schema, idéalement en fichier ressource mais pour suivi...
        Using schemaReader
            While Not schemaReader.EndOfStream
                Ligne = schemaReader.ReadLine

                EcritLog(Ligne)

                ' A line whose first non-blank character is an apostrophe is a comment in the
                ' schema file. It has already been logged above, but it is otherwise ignored.
                If Left(Trim(Ligne), 1) <> "'" Then

                    ' Each line is split on tabs: column 0 is the keyword and the rest are its
                    ' arguments. NbVars is the index of the last column, so
                    ' "TABLE<tab>CLIENT<tab>q1<tab>q2" gives NbVars 3.
                    arrayReq = Ligne.Split(Chr(9))
                    Dim NbVars As Integer = arrayReq.Count - 1
                    Select Case UCase(Trim(arrayReq(0)))
                        Case "TABLE"
                            NbSchemaTables = NbSchemaTables + 1
                            ReDim Preserve SchemaTables(NbSchemaTables)
                            SchemaTables(NbSchemaTables) = New DefTable
                            With SchemaTables(NbSchemaTables)
                                .NOM_TABLE = Trim(arrayReq(1))
                                .NbChamps = 0
                                .NbIndex = 0
                                .NbRequetes = 0
                                ' Columns from 2 onward of a TABLE line are table queries,
                                ' uppercased and stored from index 1. In the example above this
                                ' gives NbRequetes 2, with Requete(1) = "Q1" and Requete(2) =
                                ' "Q2". These are kept even in creation mode.
                                If NbVars > 1 Then
                                    .NbRequetes = NbVars - 1
                                    ReDim .Requete(.NbRequetes)
                                    For i = 2 To NbVars
                                        .Requete(i - 1) = UCase(Trim(arrayReq(i)))
                                    Next
                                End If
                            End With

                        ' The CHAMP columns are name, type, then optional NOTNULL flag, default,
                        ' and queries. Each optional column is read only if every earlier one is
                        ' present and is not the literal '', so a '' flag also skips the default
                        ' and the queries.
                        Case "CHAMP"
                            With SchemaTables(NbSchemaTables)

                                .NbChamps = .NbChamps + 1
                                ReDim Preserve .Champ(.NbChamps)
                                .Champ(.NbChamps) = New DefChamp
                                With .Champ(.NbChamps)
                                    .NomChamp = Trim(arrayReq(1))
                                    .TypeDonnee = UCase(Trim(arrayReq(2)))
                                    ' Only the text after "CHAR" is kept. On SQLCE both "CHAR(20)"
                                    ' and "VARCHAR(20)" become "nvarchar(20)", and on SQL Server
                                    ' they become "varchar(20)". The type is lowercase from here
                                    ' on, which the later "char" tests rely on.
                                    If InStr(UCase(.TypeDonnee), "CHAR") Then
                                        If SQLCE Then
                                            .TypeDonnee = "nvarchar" & Mid(.TypeDonnee, InStr(UCase(.TypeDonnee), "CHAR") + 4)
                                        Else
                                            .TypeDonnee = "varchar" & Mid(.TypeDonnee, InStr(UCase(.TypeDonnee), "CHAR") + 4)
                                        End If
                                    End If
                                    ' TINYINT and SMALLINT are folded into one type per engine:
                                    ' tinyint on SQLCE and smallint on SQL Server. Any size suffix
                                    ' is dropped.
                                    If InStr(UCase(.TypeDonnee), "TINYINT") <> 0 Or InStr(UCase(.TypeDonnee), "SMALLINT") <> 0 Then
                                        If SQLCE Then
                                            .TypeDonnee = "tinyint"
                                        Else
                                            .TypeDonnee = "smallint"
                                        End If
                                    End If
                                    If InStr(UCase(.TypeDonnee), "FLOAT") <> 0 Or InStr(UCase(.TypeDonnee), "DOUBLE") <> 0 Then
                                        .TypeDonnee = "real"
                                    End If
                                    If NbVars >= 3 Then
                                        If arrayReq(3) <> "''" Then
                                            ' NotNull is True only for the exact text NOTNULL, in
                                            ' any letter case. Any other non-'' value gives False.
                                            .NotNull = (UCase(arrayReq(3)) = "NOTNULL")
                                            If NbVars >= 4 Then
                                                If arrayReq(4) <> "''" Then
                                                    .Defaut = Trim(arrayReq(4))

                                                    If NbVars >= 5 Then
                                                        If arrayReq(5) <> "''" Then
                                                            ' Field queries start at column 5. Blank columns are
                                                            ' skipped, and in creation mode none are stored, so
                                                            ' NbRequetes stays 0 and the creation loop further
                                                            ' down finds nothing to run.
                                                            .NbRequetes = 0
                                                            ReDim .Requete(1)
                                                            For i = 5 To NbVars
                                                                If (Trim(arrayReq(i)) <> "") And (Not creation) Then
                                                                    .NbRequetes = .NbRequetes + 1
                                                                    ReDim Preserve .Requete(.NbRequetes)
                                                                    .Requete(.NbRequetes) = UCase(Trim(arrayReq(i)))
                                                                End If
                                                            Next
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End With
                            End With

                        Case "INDEX"
                            With SchemaTables(NbSchemaTables)

                                ' INDEX column 2 is the name, and column 1 is not read. PRIMARYKEY
                                ' becomes "PK_" plus the uppercased table name, so table Client
                                ' gives PK_CLIENT. The later code treats any name starting with
                                ' "PK" as a primary-key constraint rather than an index.
                                .NbIndex = .NbIndex + 1
                                Dim pkTable As String = .NOM_TABLE
                                ReDim Preserve .Index(.NbIndex)
                                .Index(.NbIndex) = New DefIndex
                                With .Index(.NbIndex)
                                    If UCase(Trim(arrayReq(2))) = "PRIMARYKEY" Then
                                        .NomIndex = "PK_" & UCase(pkTable)
                                    Else
                                        .NomIndex = Trim(arrayReq(2))
                                    End If
                                    .NbChamps = 0
                                    If NbVars > 2 Then
                                        ' Unique is set only when column 3 is exactly "UNIQUE" in
                                        ' upper case.
                                        .Unique = (arrayReq(3) = "UNIQUE")
                                    End If
                                End With

                            End With

                        ' Each CHAMPIND line appends one uppercased column to the most recent
                        ' INDEX of the current table. The order of these lines is the order of the
                        ' columns in the generated key.
                        Case "CHAMPIND"
                            With SchemaTables(NbSchemaTables)

                                With .Index(.NbIndex)
                                    .NbChamps = .NbChamps + 1
                                    ReDim Preserve .Champ(.NbChamps)
                                    .Champ(.NbChamps) = UCase(Trim(arrayReq(1)))
                                End With

                            End With

                        ' REQUETE lines add table queries, trimmed but not uppercased, only when
                        ' updating. In creation mode they are dropped, unlike the queries written
                        ' on the TABLE line itself.
                        Case "REQUETE"
                            If Not creation Then
                                With SchemaTables(NbSchemaTables)
                                    .NbRequetes = .NbRequetes + 1
                                    ReDim Preserve .Requete(.NbRequetes)
                                    .Requete(.NbRequetes) = Trim(arrayReq(1))
                                End With
                            End If

                        Case Else
                            ' An unknown keyword is shown in a message box only if the line has
                            ' any visible content. Blank lines and tab-only lines pass silently.
                            If Trim(Replace(Ligne, Chr(9), "")) <> "" Then
                                FunctionsApplication.MsgBox(Ligne, MsgBoxStyle.OkOnly, Nothing)
                            End If
                    End Select
                End If
            End While
        End Using
        TablesSource.Clear()

        ' The table list comes from INFORMATION_SCHEMA on SQLCE and from sys.objects user tables
        ' on SQL Server. The first column of each returned row is the table name.
        If SQLCE Then
            req = "SELECT Count(TABLE_NAME) as Count FROM INFORMATION_SCHEMA.Tables WHERE table_type = 'table'"
            sql = "SELECT TABLE_NAME as Name FROM INFORMATION_SCHEMA.Tables WHERE table_type = 'table'"
        Else
            req = "SELECT Count(name) as Count FROM sys.objects where type_desc = 'USER_TABLE'"
            sql = "SELECT name as Name FROM sys.objects where type_desc = 'USER_TABLE' order by Name"
        End If
        Dim TableList As IList

        TableList = myBaseConnector.GetAllLignes(sql)

        For Each ligne1 As Object In TableList
            ' Tables whose names start with an underscore are left alone by both passes, because
            ' they never enter TablesSource.
            If Left(ligne1.Item(0), 1) = "_" Then
                '//On ne traite pas les tables temporaires
            Else
                TablesSource.Add(UCase(ligne1.Item(0)))
            End If
        Next

        '// On vérifie chaque TABLE de la base SQL par rapport au schéma
        For i = 0 To TablesSource.Count - 1
            tableRecherche = UCase(TablesSource(i))

            TableExist = False
            TableCourante = 1
            ' A linear search of the schema tables against the database name. When it ends,
            ' TableExist tells whether a match was found and TableCourante points at it.
            While Not TableExist And TableCourante <= NbSchemaTables
                If SchemaTables(TableCourante).NOM_TABLE = TablesSource(i) Then
                    TableExist = True
                Else
                    TableCourante = TableCourante + 1
                End If
            End While

            '// Table Existante : on supprime les champs absents du schéma
            If TableExist Then

                index = TableCourante

                ' Column names of the matched table are reloaded for each table.
                ' Underscore-prefixed columns are excluded, so they are never dropped.
                ChampsSource.Clear()
                If SQLCE Then
                    req = "Select Count(Column_name) as Count From INFORMATION_SCHEMA.Columns where Table_Name = '" & SchemaTables(index).NOM_TABLE & "'"
                    sql = "Select Column_name AS Name From INFORMATION_SCHEMA.Columns where Table_Name = '" & SchemaTables(index).NOM_TABLE & "' ORDER BY Column_name"
                Else
                    req = "SELECT Count(c.name) AS Count FROM sys.objects AS o"
                    req = req & " JOIN sys.columns AS c ON o.object_id = c.object_id WHERE o.name = '" & SchemaTables(index).NOM_TABLE & "'"
                    sql = "SELECT c.name AS Name, type_name(C.user_type_id) As type_name FROM sys.objects AS o"
                    sql = sql & " JOIN sys.columns AS c ON o.object_id = c.object_id WHERE o.name = '" & SchemaTables(index).NOM_TABLE & "'"
                End If

                Dim ColumnList As IList

                ColumnList = myBaseConnector.GetAllLignes(sql)

                For Each ligne1 As Object In ColumnList
                    If Left(ligne1.Item(0), 1) = "_" Then
                        '//On ne traite pas les champs temporaires
                    Else
                        ChampsSource.Add(UCase(ligne1.Item(0)))
                    End If
                Next

                ' Each database column that no schema field names is removed in three steps: first
                ' its indexes, then its default constraint, then the column itself. The column
                ' cannot be dropped while an index or default still uses it. Each helper's True
                ' result is only logged.
                For iChamp As Integer = 0 To ChampsSource.Count - 1
                    ChampExist = False
                    k = 1
                    While Not ChampExist And k <= SchemaTables(index).NbChamps
                        If UCase(SchemaTables(index).Champ(k).NomChamp) = UCase(ChampsSource(iChamp)) Then
                            ChampExist = True
                        Else
                            k = k + 1
                        End If
                    End While
                    If Not ChampExist Then
                        If SupprimerIndexAvecChamp(SchemaTables(index).NOM_TABLE, ChampsSource(iChamp)) Then
                            EcritLog("SupprimerIndexAvecChamp: " & SchemaTables(index).NOM_TABLE & "-" & ChampsSource(iChamp))
                        End If
                        If SupprimerDefaultDuChamp(SchemaTables(index).NOM_TABLE, ChampsSource(iChamp)) Then
                            EcritLog("SupprimerDefaultDuChamp: " & SchemaTables(index).NOM_TABLE & "-" & ChampsSource(iChamp))
                        End If
                        ' The column count is read the same way on both engines. If several rows
                        ' came back, only the last one's value would be kept.
                        sql = "Select Count(Column_name) as Columns From INFORMATION_SCHEMA.columns where Table_Name = '" & SchemaTables(index).NOM_TABLE & "'"
                        Try
                            nbColonnes = 0
                            Dim CountList As IList
                            CountList = myBaseConnector.GetAllLignes(sql)
                            For Each ligneCompte As Object In CountList
                                nbColonnes = Convert.ToInt32(ligneCompte.Item(0))
                            Next
                            ' A table cannot lose its last column, so the drop happens only when
                            ' more than one column remains. Otherwise an error is logged and the
                            ' column is kept.
                            If nbColonnes > 1 Then
                                sql = "ALTER TABLE " & SchemaTables(index).NOM_TABLE & " DROP COLUMN " & ChampsSource(iChamp)
                                myBaseConnector.LanceRequete(sql)
                            Else
                                EcritLog("ERROR: On supprime le champ : La champ " & ChampsSource(iChamp) & " est derniere!!")
                            End If
                        Catch ex As Exception
                            EcritLog("ERROR : On supprime le champ : " & ex.Message)
                        End Try
                    End If
                Next

            Else
                '// Table absente du schéma : on la supprime si elle est vide
                Try
                    ' A table missing from the schema is a candidate for removal unless it is one
                    ' of the two named tables or starts with ~TMP. It is dropped only when
                    ' Count(*) returns 0, so a table holding rows always survives.
                    If UCase(TablesSource(i)) <> "SOCIETE_HERAKLES" And UCase(TablesSource(i)) <> "ELEVEUR_HERAKLES" And Left(TablesSource(i), 4) <> "~TMP" Then
                        sql = "Select Count(*) from  [" & TablesSource(i) & "]"
                        Dim rowsList As IList

                        rowsList = myBaseConnector.GetAllLignes(sql)

                        For Each rowsCount As Object In rowsList
                            If rowsCount.Item(0) = 0 Then
                                sql = "DROP TABLE [" & TablesSource(i) & "]"

                                myBaseConnector.LanceRequete(sql)
                                EcritLog(sql & " : " & intResults.ToString & " ROWS AFFECTED ")
                            End If
                        Next
                    End If
                Catch ex As Exception
                    ' A failed count or drop, for example a table still referenced elsewhere, is
                    ' logged and the first pass continues with the next table.
                    EcritLog("ATTENTION, TENTATIVE DE SUPPRESSION DE LA TABLE " & TablesSource(i) & " INTERDITE !")
                    EcritLog(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & ":" & System.Reflection.MethodBase.GetCurrentMethod().Name & ": " & ex.Message)
                End Try
            End If
        Next

        '//// Pour chaque table du schéma
        For i = 1 To NbSchemaTables
            tableRecherche = UCase(SchemaTables(i).NOM_TABLE)
            ' TablesSource holds the uppercased database names after the first pass. A result
            ' below 0 means the schema table is not in the database and must be created.
            j = TablesSource.FindIndex(Function(nom) nom = tableRecherche)

            '// Créer la nouvelle table 
            If j < 0 Then
                ' The statement is built in file order. With fields ID int NOTNULL and NOM
                ' char(10) default X on SQLCE, it gives "CREATE TABLE T(ID int NOT NULL,NOM
                ' nvarchar(10) default 'X')". Character defaults are quoted and all others are
                ' inserted as written.
                sql = "CREATE TABLE " & SchemaTables(i).NOM_TABLE & "("
                With SchemaTables(i)
                    For i1 As Integer = 1 To .NbChamps
                        .Champ(i1).TypeDonnee = Trim(.Champ(i1).TypeDonnee)
                        sql = sql & .Champ(i1).NomChamp & " " & .Champ(i1).TypeDonnee
                        If .Champ(i1).NotNull Then
                            sql = sql & " NOT NULL"
                        End If
                        If .Champ(i1).Defaut <> "" Then
                            If InStr(UCase(.Champ(i1).TypeDonnee), "CHAR") Then
                                sql = sql & " default '" & .Champ(i1).Defaut & "'"
                            Else
                                sql = sql & " default " & .Champ(i1).Defaut
                            End If
                        End If
                        If i1 < .NbChamps Then
                            sql = sql & ","
                        Else
                            sql = sql & ")"
                        End If
                    Next
                    myBaseConnector.LanceRequete(sql)
                    ' Field queries run only after the table exists. In creation mode the parser
                    ' stored none, so this loop acts only when an update finds a table that is
                    ' absent.
                    For i1 As Integer = 1 To .NbChamps

                        With .Champ(i1)
                            For i2 As Integer = 1 To .NbRequetes
                                If .Requete(i2) <> "" Then
                                    myBaseConnector.LanceRequete(.Requete(i2))
                                End If
                            Next
                        End With
                    Next

                    For i1 As Integer = 1 To .NbIndex
                        With .Index(i1)
                            ' A name starting with "PK" becomes an ADD CONSTRAINT ... PRIMARY KEY
                            ' statement, and every other index becomes a CREATE UNIQUE INDEX, with
                            ' columns in CHAMPIND order. For example, PK_CLIENT on (ID) gives
                            ' "ALTER TABLE CLIENT ADD CONSTRAINT PK_CLIENT PRIMARY KEY (ID)".
                            If UCase(Left(.NomIndex, 2)) = "PK" Then
                                sql = "ALTER TABLE " & SchemaTables(i).NOM_TABLE
                                sql = sql & " ADD CONSTRAINT " & .NomIndex & " PRIMARY KEY ("
                                For X As Integer = 1 To .NbChamps
                                    sql = sql & .Champ(X)
                                    If X < .NbChamps Then
                                        sql = sql & ","
                                    Else
                                        sql = sql & ")"
                                    End If
                                Next
                            Else
                                sql = "CREATE UNIQUE INDEX " & .NomIndex
                                sql = sql & " ON " & SchemaTables(i).NOM_TABLE & "("
                                For X As Integer = 1 To .NbChamps
                                    sql = sql & .Champ(X)
                                    If X < .NbChamps Then
                                        sql = sql & ","
                                    Else
                                        sql = sql & ")"
                                    End If
                                Next
                            End If
                            myBaseConnector.LanceRequete(sql)
                            EcritLog(sql & " : " & intResults.ToString & " ROWS AFFECTED ")

                        End With
                    Next
                    ' Table queries run after the fields and indexes exist, so inserts can rely on
                    ' them. A ",DATE," or ",DATE)" marker is first replaced by today's date as an
                    ' OLE number.
                    For i1 As Integer = 1 To .NbRequetes
                        If .Requete(i1) <> "" Then
                            k = InStr(UCase(.Requete(i1)), ",DATE,")
                            If k = 0 Then k = InStr(UCase(.Requete(i1)), ",DATE)")

                            If k <> 0 Then
                                ' k points at the comma before DATE. Left keeps that comma and
                                ' Mid resumes after the four letters, so "(1,DATE,2)" becomes
                                ' "(1,n,2)". Date.Today carries no time, so n is
                                ' a whole number and no decimal separator reaches the SQL.
                                .Requete(i1) = Left(.Requete(i1), k) & CStr(Date.Today.ToOADate) & Mid(.Requete(i1), k + 5)
                            End If
                            sql = .Requete(i1)
                            ' A query containing TRADUCTION is not run when the table is newly
                            ' created. It is still run by the update path on later calls.
                            k = InStr(UCase(.Requete(i1)), "TRADUCTION")
                            If k = 0 Then
                                myBaseConnector.LanceRequete(sql)
                                EcritLog(sql & " : " & intResults.ToString & " ROWS AFFECTED ")
                            End If
                        End If
                    Next

                End With

            Else
                Dim MySchemaTable As DefTable = SchemaTables(i)

                ChampsSource.Clear()
                ChampsTypeSource.Clear()
                ChampsLengthSource.Clear()
                ChampNotNull.Clear()
                ChampsDefaultSource.Clear()
                ChampsDefaultName.Clear()

                ' The per-column query reads name, type, length, nullability, default text and
                ' default name, in that column order, which the code below indexes by position. On
                ' SQLCE, COLUMN_FLAGS fills the sixth slot. On SQL Server the default text comes
                ' from syscomments and the name from its sys.objects row.
                If SQLCE Then
                    req = "Select Count(Column_name) as Count From INFORMATION_SCHEMA.Columns where Table_Name = '" & SchemaTables(i).NOM_TABLE & "'"
                    sql = "Select Column_name as Name,DATA_TYPE As type_name,CHARACTER_MAXIMUM_LENGTH as length, IS_NULLABLE as IsNullable, Column_default AS ParDefault, COLUMN_FLAGS as DefaultName From INFORMATION_SCHEMA.Columns where Table_Name = '" & SchemaTables(i).NOM_TABLE & "' ORDER BY Column_name"
                Else
                    req = "SELECT Count(c.name) AS Count FROM sys.objects AS o"
                    req = req & " JOIN sys.columns AS c ON o.object_id = c.object_id WHERE o.name = '" & SchemaTables(i).NOM_TABLE & "'"
                    sql = "SELECT c.name AS Name, type_name(C.user_type_id) As type_name, c.max_length as length, c.is_nullable as IsNullable, d.text as ParDefault, so.name as DefaultName FROM sys.objects AS o"
                    sql = sql & " JOIN sys.columns AS c ON o.object_id = c.object_id LEFT JOIN sys.syscomments AS d ON d.id = c.default_object_id LEFT JOIN sys.objects as so on d.id = so.object_id"
                    sql = sql & " WHERE o.name = '" & SchemaTables(i).NOM_TABLE & "'"
                End If
                Dim ColumnsList As IList

                ColumnsList = myBaseConnector.GetAllLignes(sql)

                For Each ligne1 As Object In ColumnsList

                    If Left(ligne1.Item(0), 1) = "_" Then
                        '//On ne traite pas les champs temporaires
                    Else
                        ChampsSource.Add(UCase(ligne1.Item(0)))
                        ChampsTypeSource.Add(UCase(ligne1.Item(1)))

                        ' A NULL length, as for numeric columns, is stored as 0. On SQL Server
                        ' max_length is a byte count, so an nvarchar column reports twice its
                        ' character length.
                        If IsDBNull(ligne1.Item(2)) Then
                            ChampsLengthSource.Add(0)
                        Else
                            ChampsLengthSource.Add(UCase(ligne1.Item(2)))
                        End If
                        ' ChampNotNull ends up True when the database column accepts NULL on
                        ' either engine: SQLCE "NO" gives False, and SQL Server is_nullable True
                        ' gives True.
                        If SQLCE Then
                            If UCase(ligne1.Item(3)) = "NO" Then
                                ChampNotNull.Add(False)
                            Else
                                ChampNotNull.Add(True)
                            End If
                        Else
                            ChampNotNull.Add(UCase(ligne1.Item(3)) = "TRUE")
                        End If

                        ' A column with no default still receives an empty entry in both default
                        ' lists, which keeps position k aligned across all the parallel lists.
                        If IsDBNull(ligne1.Item(4)) Then
                            ChampsDefaultSource.Add("")
                            ChampsDefaultName.Add("")
                        Else
                            ChampsDefaultSource.Add(UCase(ligne1.Item(4)))
                            ChampsDefaultName.Add(UCase(ligne1.Item(5)))
                        End If

                    End If

                Next

                '// On vérifie que chaque champ existe dans la base source
                For X As Integer = 1 To MySchemaTable.NbChamps

                    indiceRecherche = X
                    ' k becomes the column's position in the parallel lists, or -1 when the
                    ' database lacks the field. Below it is reused as a loop counter, but the
                    ' "field exists" branch reads it before any reuse.
                    k = ChampsSource.FindIndex(Function(nom) nom = UCase(MySchemaTable.Champ(indiceRecherche).NomChamp))

                    If k < 0 Then
                        '// On supprime les index qui contiennent le champ
                        For l = 1 To MySchemaTable.NbIndex
                            With MySchemaTable.Index(l)
                                ChampExist = False
                                k = 1
                                While Not ChampExist And k <= .NbChamps
                                    If UCase(.Champ(k)) = UCase(SchemaTables(i).Champ(X).NomChamp) Then
                                        ChampExist = True
                                    Else
                                        k = k + 1
                                    End If
                                End While
                                If ChampExist Then
                                    If ExisteIndexDansTable(SchemaTables(i).NOM_TABLE, .NomIndex) Then
                                        If UCase(Left(.NomIndex, 2)) = "PK" Then
                                            sql = "ALTER TABLE " & SchemaTables(i).NOM_TABLE & " DROP CONSTRAINT " & .NomIndex
                                        Else
                                            sql = "DROP INDEX " & SchemaTables(i).NOM_TABLE & "." & .NomIndex
                                        End If
                                        Try
                                            myBaseConnector.LanceRequete(sql)
                                        Catch ex As Exception
                                            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                                        End Try
                                    End If
                                End If
                            End With
                        Next

                        ' On créé le champ
                        sql = "ALTER TABLE " & MySchemaTable.NOM_TABLE & " ADD " & MySchemaTable.Champ(X).NomChamp & " " & MySchemaTable.Champ(X).TypeDonnee & " "
                        ' A NOT NULL field is first added as nullable, with a default constraint
                        ' named table + field + "_def" (CLIENT and CODE give CLIENTCODE_def).
                        ' Existing NULLs are then set to '', and only afterwards does the shared
                        ' call below run ALTER COLUMN ... NOT NULL. This order lets the column be
                        ' added to a table that already holds rows.
                        If MySchemaTable.Champ(X).NotNull Then
                            sql = sql + " NULL"
                            If MySchemaTable.Champ(X).Defaut <> "" Then
                                sql = sql & " CONSTRAINT " & MySchemaTable.NOM_TABLE & MySchemaTable.Champ(X).NomChamp & "_def" & " DEFAULT " & MySchemaTable.Champ(X).Defaut
                            End If
                            myBaseConnector.LanceRequete(sql)
                            sql = "UPDATE " & MySchemaTable.NOM_TABLE & " set " & MySchemaTable.Champ(X).NomChamp & " = '' WHERE " & MySchemaTable.Champ(X).NomChamp & " IS NULL"
                            myBaseConnector.LanceRequete(sql)
                            sql = "ALTER TABLE " & MySchemaTable.NOM_TABLE & " ALTER COLUMN " & MySchemaTable.Champ(X).NomChamp & " " & MySchemaTable.Champ(X).TypeDonnee
                            sql = sql + " NOT NULL"
                        Else
                            If MySchemaTable.Champ(X).Defaut <> "" Then
                                sql = sql & " CONSTRAINT " & MySchemaTable.NOM_TABLE & MySchemaTable.Champ(X).NomChamp & "_def" & " DEFAULT " & MySchemaTable.Champ(X).Defaut
                            End If
                        End If
                        myBaseConnector.LanceRequete(sql)

                        ' When a default is given, every row of the table is set to it, including
                        ' rows just set to ''. Types starting with TEXT get the value quoted, and
                        ' all others get it inserted as written.
                        If MySchemaTable.Champ(X).Defaut <> "" Then
                            sql = "UPDATE " & MySchemaTable.NOM_TABLE & " SET " & MySchemaTable.Champ(X).NomChamp & " = "
                            If UCase(Left(MySchemaTable.Champ(X).TypeDonnee, 4)) = "TEXT" Then
                                sql = sql & "'" & MySchemaTable.Champ(X).Defaut & "'"
                            Else
                                sql = sql & " " & MySchemaTable.Champ(X).Defaut
                            End If
                            myBaseConnector.LanceRequete(sql)

                        End If
                        ' The field's own queries run once the new column exists and has its
                        ' values.
                        If MySchemaTable.Champ(X).NbRequetes <> 0 Then
                            With MySchemaTable.Champ(X)

                                For k = 1 To .NbRequetes
                                    myBaseConnector.LanceRequete(.Requete(k))
                                Next

                            End With

                        End If

                    Else
                        ' Le champ existe ... on vérifie tout

                        ' Si le nouveau champ est un BLOB et qu'il ne l'était pas
                        If ((InStr(MySchemaTable.Champ(X).TypeDonnee, "TEXT") <> 0) And InStr(ChampsTypeSource(k), "TEXT") = 0 And (ChampsTypeSource(k) <> "VARCHAR" And ChampsTypeSource(k) <> "NVARCHAR" And ChampsTypeSource(k) <> "CHAR" And ChampsTypeSource(k) <> "NCHAR")) Or (InStr(MySchemaTable.Champ(X).TypeDonnee, "TEXT") = 0 And InStr(MySchemaTable.Champ(X).TypeDonnee, "char") = 0 And (ChampsTypeSource(k) = "VARCHAR" Or ChampsTypeSource(k) = "NVARCHAR" Or ChampsTypeSource(k) = "CHAR" Or ChampsTypeSource(k) = "NCHAR")) Then

                            ' This check triggers when the schema wants a TEXT type but the
                            ' database column is neither text nor a char type, or when the schema
                            ' type is neither TEXT nor char but the database column is a char
                            ' type. ChangerChamp returns the SQL it produced, which is only
                            ' logged, and the field's queries then run again.
                            sql = ChangerChamp(MySchemaTable.NOM_TABLE, MySchemaTable.Champ(X).NomChamp, MySchemaTable.Champ(X).TypeDonnee, MySchemaTable.Champ(X).NotNull, Trim(MySchemaTable.Champ(X).Defaut))
                            EcritLog(sql)
                            If MySchemaTable.Champ(X).NbRequetes <> 0 Then
                                With MySchemaTable.Champ(X)

                                    For l = 1 To .NbRequetes
                                        myBaseConnector.LanceRequete(.Requete(l))
                                    Next

                                End With

                            End If

                        End If

                        ' Type différent
                        If UCase(MySchemaTable.Champ(X).TypeDonnee) <> UCase(ChampsTypeSource(k)) And InStr(MySchemaTable.Champ(X).TypeDonnee, "(") = 0 Then

                            ' This handles a plain type change where the schema type has no size.
                            ' For example, schema "int" against database "SMALLINT" differs after
                            ' uppercasing, while "int" against "INT" does not. Sized types such as
                            ' nvarchar(20) are left to the size check below.
                            sql = ChangerChamp(MySchemaTable.NOM_TABLE, MySchemaTable.Champ(X).NomChamp, MySchemaTable.Champ(X).TypeDonnee, MySchemaTable.Champ(X).NotNull, Trim(MySchemaTable.Champ(X).Defaut))
                            EcritLog(sql)
                            If MySchemaTable.Champ(X).NbRequetes <> 0 Then
                                With MySchemaTable.Champ(X)

                                    For l = 1 To .NbRequetes
                                        myBaseConnector.LanceRequete(.Requete(l))
                                    Next

                                End With

                            End If

                        End If
                        ' Taille differente 
                        If InStr(MySchemaTable.Champ(X).TypeDonnee, "TEXT") Or InStr(MySchemaTable.Champ(X).TypeDonnee, "char") Then
                            ' The size is the text between "(" and the last character. For
                            ' "nvarchar(20)", Mid gives "20)", Left drops the final ")", and Val
                            ' returns 20, which is compared with the stored catalog length.
                            l = InStr(MySchemaTable.Champ(X).TypeDonnee, "(")
                            If l <> 0 Then

                                longueur = Val(Left(Mid(MySchemaTable.Champ(X).TypeDonnee, l + 1), Len(Mid(MySchemaTable.Champ(X).TypeDonnee, l + 1)) - 1))

                                If ChampsLengthSource(k) <> longueur Then

                                    sql = ChangerChamp(MySchemaTable.NOM_TABLE, MySchemaTable.Champ(X).NomChamp, MySchemaTable.Champ(X).TypeDonnee, MySchemaTable.Champ(X).NotNull, Trim(MySchemaTable.Champ(X).Defaut))
                                    EcritLog(sql)
                                End If
                            End If
                        End If

                        ''/////////////////////////// Verifie si le champ arriverait à null.....
                        If MySchemaTable.Champ(X).NotNull = ChampNotNull(k) Then

                            ' Because ChampNotNull is True for a nullable database column,
                            ' equality here means the nullability differs. For example, the schema
                            ' wants NOT NULL while the database allows NULL, so the field is
                            ' rebuilt.
                            sql = ChangerChamp(MySchemaTable.NOM_TABLE, MySchemaTable.Champ(X).NomChamp, MySchemaTable.Champ(X).TypeDonnee, MySchemaTable.Champ(X).NotNull, Trim(MySchemaTable.Champ(X).Defaut))
                            EcritLog(sql)
                        End If

                        ''/////////////////////////// Verifie si la valeur du Default est diff ... drop la valeur et update
                        ''//  Drop Default and re create it
                        If Len(ChampsDefaultSource(k)) < 5 Then
                            ' Catalog defaults come wrapped, so two characters are removed from
                            ' each end. "((0))" becomes "0" and "('ABC')" becomes "ABC". Values
                            ' shorter than five characters, such as "(0)", are compared as they
                            ' stand.
                            ParDefaulOrig = Trim(ChampsDefaultSource(k))
                        Else
                            ParDefaulOrig = Trim(ChampsDefaultSource(k))
                            ParDefaulOrig = Left(ParDefaulOrig, Len(ParDefaulOrig) - 2)
                            ParDefaulOrig = Right(ParDefaulOrig, Len(ParDefaulOrig) - 2)
                        End If
                        '//  Si la Default Value est différente de celle de SQL
                        If (Trim(MySchemaTable.Champ(X).Defaut) <> "") And (Trim(MySchemaTable.Champ(X).Defaut) <> ParDefaulOrig) Then
                            ' A non-empty schema default that differs from the stripped database
                            ' value replaces it. The old constraint is dropped first, since a
                            ' column holds only one default, and the new one is added in the same
                            ' ((value)) form the catalog returns.
                            If SupprimerDefaultDuChamp(SchemaTables(i).NOM_TABLE, ChampsSource(k)) Then
                                EcritLog("SupprimerDefaultDuChamp: " & SchemaTables(i).NOM_TABLE & "-" & ChampsSource(k))
                            End If

                            sql = "ALTER TABLE " & SchemaTables(i).NOM_TABLE & " ADD DEFAULT ((" & MySchemaTable.Champ(X).Defaut & ")) FOR [" & MySchemaTable.Champ(X).NomChamp & "]"
                            myBaseConnector.LanceRequete(sql)
                            EcritLog(sql & " : " & intResults.ToString & " ROWS AFFECTED ")

                        End If
                    End If

                Next

                ' Vérifier les Index 
                IndexSource.Clear()
                ' On SQLCE the index query unions key-constraint columns with the Indexes view. On
                ' SQL Server it joins sys.indexes to its columns. Both return one (name, column)
                ' row per indexed column, and rows with a NULL part are left out of that part's
                ' list.
                IndexChampSource.Clear()
                If SQLCE Then
                    sql = "SELECT DISTINCT CU.Constraint_name AS PK_Name, C.Column_name as Column_name"
                    sql = sql & " FROM INFORMATION_SCHEMA.Columns AS C INNER JOIN INFORMATION_SCHEMA.KEY_COLUMN_USAGE AS CU ON C.table_name = CU.table_name AND C.column_name = CU.column_name"
                    sql = sql & " where C.Table_Name = '" & SchemaTables(i).NOM_TABLE & "'"

                    sql = sql & " UNION Select index_name, Column_name From INFORMATION_SCHEMA.Indexes as I"
                    sql = sql & " where I.Table_Name = '" & SchemaTables(i).NOM_TABLE & "'"
                Else
                    sql = "SELECT i.name as PK_Name,c.name as Column_name FROM sys.indexes as i INNER JOIN sys.objects AS o ON o.object_id = i.object_id"
                    sql = sql & " JOIN sys.index_columns AS ic ON i.object_id = ic.object_id AND i.index_id = ic.index_id INNER JOIN sys.columns AS c"
                    sql = sql & " ON i.object_id = c.object_id AND c.column_id = ic.column_id WHERE o.name = '" & MySchemaTable.NOM_TABLE & "'"
                End If
                Dim IndexList As IList

                IndexList = myBaseConnector.GetAllLignes(sql)

                For Each ligne1 As Object In IndexList
                    If IsNothing(ligne1.Item(0)) = True Or IsDBNull(ligne1.Item(0)) = True Then
                    Else
                        IndexSource.Add(UCase(ligne1.Item(0)))
                    End If
                    If IsNothing(ligne1.Item(1)) = True Or IsDBNull(ligne1.Item(1)) = True Then
                    Else
                        IndexChampSource.Add(UCase(ligne1.Item(1)))
                    End If

                Next

                '//  index sql qui n'existe pas dans la desc ... drop the index
                For iIndex As Integer = 0 To IndexSource.Count - 1
                    ' Every database index name missing from the schema's index list is dropped.
                    ' Names starting with "PK" are dropped as constraints and the others with DROP
                    ' INDEX table.index.
                    ChampExist = False
                    k = 1
                    While Not ChampExist And k <= MySchemaTable.NbIndex
                        If UCase(IndexSource(iIndex)) = UCase(MySchemaTable.Index(k).NomIndex) Then
                            ChampExist = True
                        Else
                            k = k + 1
                        End If
                    End While
                    If Not ChampExist Then

                        If UCase(Left(IndexSource(iIndex), 2)) = "PK" Then
                            sql = "ALTER TABLE " & SchemaTables(i).NOM_TABLE & " DROP CONSTRAINT " & IndexSource(iIndex)
                        Else
                            sql = "DROP INDEX " & SchemaTables(i).NOM_TABLE & "." & IndexSource(iIndex)
                        End If

                        If Not pkname.Equals(IndexSource(iIndex)) Then
                            pkname = IndexSource(iIndex)
                            myBaseConnector.LanceRequete(sql)
                        End If
                    End If
                Next

                ' pour tous les index dans schémastable
                For iIndex As Integer = 1 To MySchemaTable.NbIndex
                    ' A schema index absent from the database is created. Here only PK names
                    ' become constraints, and all others use a plain CREATE INDEX. A failure, such
                    ' as duplicate values blocking a key, is logged and skipped.
                    indiceRecherche = iIndex
                    ChampExist = IndexSource.Exists(Function(nom) nom = UCase(MySchemaTable.Index(indiceRecherche).NomIndex))

                    If Not ChampExist Then

                        With MySchemaTable.Index(iIndex)
                            If UCase(Left(.NomIndex, 2)) = "PK" Then
                                sql = "ALTER TABLE " & SchemaTables(i).NOM_TABLE
                                sql = sql & " ADD CONSTRAINT " & .NomIndex & " PRIMARY KEY ("
                                For X As Integer = 1 To .NbChamps
                                    sql = sql & .Champ(X)
                                    If X < .NbChamps Then
                                        sql = sql & ","
                                    Else
                                        sql = sql & ")"
                                    End If
                                Next
                            Else
                                sql = "CREATE INDEX " & .NomIndex
                                sql = sql & " ON " & SchemaTables(i).NOM_TABLE & "("
                                For X As Integer = 1 To .NbChamps
                                    sql = sql & .Champ(X)
                                    If X < .NbChamps Then
                                        sql = sql & ","
                                    Else
                                        sql = sql & ")"
                                    End If
                                Next

                            End If

                            EcritLog(sql)
                            Try
                                myBaseConnector.LanceRequete(sql)
                            Catch ex As Exception
                                EcritLog("Error : Création de l'index - Données dupliquées ? >" & sql & " : " & ex.Message)
                            End Try

                        End With

                    Else
                        With MySchemaTable.Index(iIndex)
                            ' An existing index is compared by columns, not by order. The first
                            ' loop fails if a database row of this index names a column that the
                            ' schema lacks, while rows of other indexes always pass. The second
                            ' loop fails if a schema column has no row for this index. For
                            ' example, schema IX(A,B) against database IX(A,C) fails on C.
                            Dim bEgalite As Boolean = True
                            For y As Integer = 0 To IndexSource.Count - 1
                                ChampExist = (IndexSource(y) <> UCase(.NomIndex))
                                For X As Integer = 1 To .NbChamps
                                    If UCase(IndexChampSource(y)) = UCase(.Champ(X)) Then
                                        ChampExist = True
                                        Exit For
                                    End If
                                Next
                                If Not ChampExist Then
                                    bEgalite = False
                                End If
                            Next

                            If bEgalite Then

                                For X As Integer = 1 To .NbChamps
                                    ChampExist = False
                                    For y As Integer = 0 To IndexSource.Count - 1
                                        If IndexSource(y) = UCase(.NomIndex) And UCase(.Champ(X)) = UCase(IndexChampSource(y)) Then
                                            ChampExist = True
                                        End If
                                    Next
                                    If Not ChampExist Then
                                        bEgalite = False
                                    End If
                                Next
                            End If

                            If Not bEgalite Then

                                ' The rebuild first tries DROP CONSTRAINT and falls back to DROP
                                ' INDEX when that throws, then recreates the index, with non-PK
                                ' names as CREATE UNIQUE INDEX. The recreation has no Try, so its
                                ' failure leaves the sub before the foreign keys are restored.
                                Try
                                    sql = "ALTER TABLE " & SchemaTables(i).NOM_TABLE & " DROP CONSTRAINT " & .NomIndex
                                    myBaseConnector.LanceRequete(sql)
                                Catch ex As Exception
                                    Try
                                        sql = "DROP INDEX " & SchemaTables(i).NOM_TABLE & "." & .NomIndex
                                        myBaseConnector.LanceRequete(sql)
                                    Catch exp As Exception
                                        EcritLog(sql & "  " & exp.Message)
                                        Logger.ErrorWithoutMessage(exp, System.Reflection.MethodBase.GetCurrentMethod)
                                    End Try
                                End Try
                                If UCase(Left(.NomIndex, 2)) = "PK" Then
                                    sql = "ALTER TABLE " & SchemaTables(i).NOM_TABLE
                                    sql = sql & " ADD CONSTRAINT " & .NomIndex & " PRIMARY KEY ("
                                    For X As Integer = 1 To .NbChamps
                                        sql = sql & .Champ(X)
                                        If X < .NbChamps Then
                                            sql = sql & ","
                                        Else
                                            sql = sql & ")"
                                        End If
                                    Next
                                Else
                                    sql = "CREATE UNIQUE INDEX " & .NomIndex
                                    sql = sql & " ON " & SchemaTables(i).NOM_TABLE & "("
                                    For X As Integer = 1 To .NbChamps
                                        sql = sql & .Champ(X)
                                        If X < .NbChamps Then
                                            sql = sql & ","
                                        Else
                                            sql = sql & ")"
                                        End If
                                    Next

                                End If

                                myBaseConnector.LanceRequete(sql)
                            End If

                        End With
                    End If
                Next
                With MySchemaTable
                    ' Table queries run on every update after the table exists, with the DATE
                    ' marker replaced as on creation. Unlike the creation path, TRADUCTION queries
                    ' are run too, and any error, such as an already inserted row, is logged and
                    ' ignored.
                    For j = 1 To .NbRequetes
                        If .Requete(j) <> "" Then
                            k = InStr(UCase(.Requete(j)), ",DATE,")
                            If k = 0 Then k = InStr(UCase(.Requete(j)), ",DATE)")

                            If k <> 0 Then
                                .Requete(j) = Left(.Requete(j), k) & CStr(Date.Today.ToOADate) & Mid(.Requete(j), k + 5)
                            End If
                            EcritLog(.Requete(j))
                            sql = .Requete(j)
                            Try
                                myBaseConnector.LanceRequete(sql)
                            Catch ex As Exception
                                EcritLog("Insert error, pas grave... " & ex.Message)
                            End Try

                        End If
                    Next

                End With

            End If

        Next

        EcritLog("Fin:AppliqueSchemaSQL ")

        ' Foreign keys are restored last, in creation mode as well, once every table, column and
        ' primary key they may reference is in place.
        AjouterForeignKeys("")

    End Sub

End Module
