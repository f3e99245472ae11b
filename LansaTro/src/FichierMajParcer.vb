' Loads a tab-separated export file into the database table named after the file, one INSERT per
' row. The constructor fixes the path, the table and the product code. ParceFichier runs
' ValiderFicher, which reads the file through LireFichier into a header list and a row list, and
' then inserts rows with TransfererLigne until one fails. Each value is formatted by
' ChampValeurToString from the column type and nullability given by RenvoieTypeCurrentTable and
' RenvoiePropertyCurrentTable. Some columns are replaced with fixed or local values.
Imports System.IO
Imports System.Text.RegularExpressions

Public Class FichierMajParcer
    Private _path As String

    Public Property Path() As String
        Get
            Return _path
        End Get
        Set(value As String)
            _path = value
        End Set
    End Property

    Private _table As String

    ''' <summary>
    ''' Uppercase names of the header columns that exist in the table, in file order; row values are
    ''' matched to these names by index.
    ''' </summary>
    Private _entete As List(Of String)

    ''' <summary>
    ''' Each inner list is one data row, already stripped of values from columns the table lacks.
    ''' </summary>
    Private _lignes As New List(Of List(Of String))

    ''' <summary>
    ''' Product code passed to the constructor. It is written into the CODE_PRODUIT column in place
    ''' of the file's value.
    ''' </summary>
    Private _code_produit As Integer

    Private _champs As List(Of String)

    ''' <summary>
    ''' Builds and runs one INSERT for a row. It returns False, with nothing inserted, when a
    ''' produit row is filtered out or on any exception, which is logged without a message. The
    ''' table name is bracket-quoted with "]" doubled; column names from the header go in as they
    ''' are.
    ''' </summary>
    Private Function TransfererLigne(ByVal ligne As List(Of String)) As Boolean
        Dim champ_enreg As String = ""
        Dim code_calcul_ident As Integer?

        Dim code_region_ident As Integer?

        Dim regional As Integer

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim sql As String = "INSERT INTO [" & Replace(_table, "]", "]]") & "]("
            For Each champ As String In _entete
                sql = sql & champ & ","
            Next
            ' Left drops the trailing comma, so "INSERT INTO [produit](CODE_PRODUIT,NOM," becomes
            ' "INSERT INTO [produit](CODE_PRODUIT,NOM) values (".
            sql = Left(sql, sql.Length - 1) & ") values ("
            For i = 0 To ligne.Count - 1
                Dim valeur As String = ligne(i)
                Dim champ As String = _entete(i)
                ' Type and nullability are fetched with schema queries for every column of every
                ' row, even where an override below discards the formatted value.
                Dim Type_Champ As String = RenvoieTypeCurrentTable(_table, champ)
                Dim Accept_Null As String = RenvoiePropertyCurrentTable(_table, champ, "AllowsNull")
                Dim valeur_elmt As String = ChampValeurToString(valeur, Type_Champ, Accept_Null)
                Select Case LCase(champ)
                    Case "code_produit" : sql = sql & _code_produit

                    Case "code_user", "code_technicien"

                        'A personnaliser : transfert restreint
                        sql = sql & CODE_TECHNICIEN_BASE

                    Case "code_region_user", "code_region"

                        'A personnaliser : transfert restreint
                        sql = sql & CODE_REGION_BASE

                    Case "code_eleveur"

                        'A personnaliser : transfert restreint
                        sql = sql & 0

                    ' The raw file value, not the formatted one, is kept, so the filter after the
                    ' loop compares it as "R" or "N" without quotes.
                    Case "origine"
                        champ_enreg = ligne(i)
                        sql = sql & valeur_elmt

                    ' The origin product and entity codes are captured as nullable integers for
                    ' the filter after the loop, with "NULL" becoming Nothing.
                    Case "code_produit_orig"
                        If valeur_elmt = "NULL" Then
                            code_calcul_ident = Nothing
                        Else
                            code_calcul_ident = CInt(valeur_elmt)
                        End If
                        sql = sql & valeur_elmt

                    Case "code_entite_orig"
                        If valeur_elmt = "NULL" Then
                            code_region_ident = Nothing
                        Else
                            code_region_ident = CInt(valeur_elmt)
                        End If
                        sql = sql & valeur_elmt

                    ' NewNomProduit derives the stored name from the file value. The result is
                    ' quoted, with single quotes doubled.
                    Case "nom"
                        Dim nomProduit As String = ProduitViewModel.NewNomProduit(ligne(i))
                        sql = sql & "'" & Replace(nomProduit, "'", "''") & "'"

                    Case "code_calcul", "date_derniere_utilisation"
                        sql = sql & "NULL"

                    Case "statut"
                        sql = sql & 1

                    ' The file's dates are ignored. Today's date is written as 'yyyy-MM-dd', with
                    ' no time part.
                    Case "date_creation", "date_modif"

                        sql = sql & "'" & Format(Now(), "yyyy-MM-dd") & "'"

                    ' regional stays 0 when the column is absent or when an empty value in a
                    ' nullable column formats to NULL. A quoted non-numeric value makes CInt
                    ' throw, and the row then returns False through the Catch.
                    Case "regional"

                        If valeur_elmt = "NULL" Then
                            regional = 0
                        Else
                            regional = CInt(valeur_elmt)
                        End If
                        sql = sql & valeur_elmt
                    Case Else
                        sql = sql & valeur_elmt
                End Select
                sql = sql & ","
            Next
            sql = Left(sql, sql.Length - 1) & ")"
            ' For the produit table only, rows with regional = 1 are rejected. Origin "R" needs
            ' CODE_REGION_BASE and an existing regional product for code_calcul_ident. Origin "N"
            ' needs CODE_PAYS_BASE and a matching national product for that country. Any other
            ' origin passes. A rejected row returns False, and ParceFichier stops there.
            If LCase(_table) = "produit" Then
                If regional = 1 Then
                    Return False
                Else
                    If champ_enreg = "R" Then
                        ' When code_region_ident is Nothing the row is rejected as well.
                        If Not code_region_ident.HasValue OrElse code_region_ident <> CODE_REGION_BASE Then Return False
                        Dim produit_regional As ProduitRegional = ProduitRegionalRepository.GetElementByCode(Val(code_calcul_ident), -1)
                        If IsNothing(produit_regional) Then Return False

                    ElseIf champ_enreg = "N" Then
                        If Not code_region_ident.HasValue OrElse code_region_ident <> CODE_PAYS_BASE Then Return False
                        ' SingleOrDefault throws when several national products match, which also
                        ' ends in the Catch and returns False.
                        Dim produit_bi_national As ProduitNational = (From source In db.ProduitNational Where source.Code_produit_national = code_calcul_ident AndAlso source.Code_pays = CODE_PAYS_BASE Select source).SingleOrDefault
                        If IsNothing(produit_bi_national) Then Return False
                    End If
                End If
            End If
            ' Reached only after the filter, so nothing is written for a rejected row.
            myBaseConnector.LanceRequete(sql)
            Return True
        Catch ex As Exception
            ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the file, then accepts it only if three checks pass: CODE_PRODUIT is among the matched
    ''' header columns, there is at least one data row, and every row has exactly as many values as
    ''' matched columns. A single short row therefore fails the whole file before any insert.
    ''' </summary>
    Private Function ValiderFicher() As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        LireFichier()
        ' Header names were uppercased on reading, so a header "code_produit" also passes this
        ' check.
        If Not _entete.Contains("CODE_PRODUIT") Then
            Return False
        End If

        'test de validité
        If _lignes.Count = 0 Then Return False

        For Each ligne In _lignes
            If ligne.Count <> _entete.Count Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' The first line must be a tab-separated header, and each name is uppercased before it is
    ''' compared with RenvoieChampsTable's list. For example, header "nom&lt;TAB&gt;x" with only NOM
    ''' in the table gives _entete {"NOM"}, and position 1 is skipped in every data row.
    ''' </summary>
    Private Sub LireFichier()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim champs As List(Of String) = RenvoieChampsTable(_table)
        Dim liste_champ_non_present As New List(Of Integer)
        _entete = New List(Of String)
        Using monStreamReader As New StreamReader(Path)

            'On regarde d'abord si le fichier contient bien une entete
            Dim ligne_entete As String = monStreamReader.ReadLine
            Dim liste_ligne_entete As String() = ligne_entete.Split(ControlChars.Tab)
            For i = 0 To liste_ligne_entete.Count - 1
                If champs.Contains(UCase(liste_ligne_entete(i))) Then
                    'On ajoute si c'est un champ
                    _entete.Add(UCase(liste_ligne_entete(i)))
                Else
                    'Si ce n'est un champ : le transfert doit être restreint
                    liste_champ_non_present.Add(i)
                End If
            Next

            'On parcourt ensuite le fichier 
            While Not monStreamReader.EndOfStream
                Dim ligne As String() = monStreamReader.ReadLine.Split(ControlChars.Tab)
                Dim ligneRestreinte As New List(Of String)
                ' Values in columns unknown to the table are dropped by position; extra trailing
                ' fields are ignored, and a row with fewer fields than the header keeps fewer values.
                For i = 0 To liste_ligne_entete.Count - 1
                    If i < ligne.Length AndAlso Not liste_champ_non_present.Contains(i) Then
                        ligneRestreinte.Add(ligne(i))
                    End If
                Next
                _lignes.Add(ligneRestreinte)
            End While
        End Using
    End Sub

    ''' <summary>
    ''' Returns False if validation fails or at the first row that TransfererLigne rejects; rows
    ''' after that one are not attempted.
    ''' </summary>
    Public Function ParceFichier() As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If ValiderFicher() = False Then Return False

        For Each ligne In _lignes
            If TransfererLigne(ligne) = False Then Return False
        Next
        Return True
    End Function

    Public Sub New(ByVal fichier As String, ByVal codeProduit As Integer)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Path = fichier
        ' The table is the file name without folder or extension, e.g. "...\PRODUIT.txt" gives
        ' table PRODUIT.
        _table = IO.Path.GetFileNameWithoutExtension(Path)
        _code_produit = codeProduit
    End Sub

    Public Function RenvoieTypeCurrentTable(ByVal nomTable As String, ByVal nomChamp As String) As String
        Dim typeChamp As String = ""
        ' The type is looked up when NOM_BASE ends in "sdf", in any case, or when the base is not
        ' Compact; otherwise it stays "" and values are treated as neither char nor datetime.
        If UCase(Right(NOM_BASE, 3)) = "SDF" OrElse Not SQLCE Then
            Dim strSql As String = "Select DATA_TYPE as type_name From INFORMATION_SCHEMA.Columns where Table_Name = '" & Replace(nomTable, "'", "''") & "' and Column_name = '" & Replace(nomChamp, "'", "''") & "'"
            Dim allLignes As IList = myBaseConnector.GetAllLignes(strSql)
            ' If several rows come back, the last one wins; with no rows the result stays "".
            For Each ligne In allLignes
                typeChamp = ligne.Item(0)
            Next
        End If

        Return typeChamp
    End Function

    ''' <summary>
    ''' Returns the property as text. On SQL Server Compact only "AllowsNull" is queried, through
    ''' IS_NULLABLE; otherwise COLUMNPROPERTY is asked for the named property. For "AllowsNull", a
    ''' value of "NO" gives "0" and anything else "1". With no query or no row, the result is "".
    ''' </summary>
    Public Function RenvoiePropertyCurrentTable(ByVal nomTable As String, ByVal nomChamp As String, ByVal propriete As String) As String
        Dim resultat As String = ""
        Dim chaine_tempo As String
        If SQLCE Then
            Select Case propriete
                Case "AllowsNull"

                    Try
                        chaine_tempo = "Select IS_NULLABLE as Result From INFORMATION_SCHEMA.Columns where Table_Name = '" & Replace(nomTable, "'", "''") & "' and Column_name = '" & Replace(nomChamp, "'", "''") & "'"
                    Catch
                        chaine_tempo = ""
                    End Try
                Case Else
                    chaine_tempo = ""
            End Select
        Else
            chaine_tempo = "SELECT COLUMNPROPERTY( OBJECT_ID('" & Replace(nomTable, "'", "''") & "'),'" & Replace(nomChamp, "'", "''") & "','" & Replace(propriete, "'", "''") & "') AS 'Result'"
        End If

        If chaine_tempo <> "" Then
            Dim allLignes As IList = myBaseConnector.GetAllLignes(chaine_tempo)
            For Each ligne In allLignes
                If propriete = "AllowsNull" Then
                    If ligne.Item(0) = "NO" Then
                        resultat = 0
                    Else
                        resultat = 1
                    End If
                Else
                    resultat = ligne.Item(0)
                End If
            Next
            Return resultat
        Else
            Return ""
        End If
    End Function

    'Traite le champ et renvoie une chaine compatible avec la requete
    Private Function ChampValeurToString(ByVal valeur As String, ByVal type As String, ByVal isNullable As Integer) As String
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim champ_enreg As String = ""
        ' Boolean words are matched before any type check, so "True" in a text column is also
        ' written as 1.
        Select Case valeur
            Case "Faux", "False" : champ_enreg = champ_enreg & "0"
            Case "Vrai", "True" : champ_enreg = champ_enreg & "1"
            Case ""
                If isNullable = 1 Then
                    champ_enreg = champ_enreg & "NULL"
                Else
                    If type = "int" Or type = "bigint" Or type = "tinyint" Or type = "smallint" Or type = "real" Then
                        champ_enreg = champ_enreg & "0"
                    Else
                        champ_enreg = champ_enreg & "''"
                    End If
                End If
            Case Else
                ' Dates are parsed with the current culture and rewritten as yyyy-MM-dd HH:mm:ss.
                ' An unparsable value becomes NULL or 0, depending on nullability.
                If type = "datetime" Then
                    If IsDate(valeur) Then
                        champ_enreg = champ_enreg & "'" & Replace(Date.Parse(valeur).ToString("yyyy-MM-dd HH:mm:ss"), "'", "''") & "'"
                    Else
                        If isNullable = 1 Then
                            champ_enreg = champ_enreg & "NULL"
                        Else
                            champ_enreg = champ_enreg & "0"
                        End If

                    End If
                Else
                    ' InStr returns a position, and any non-zero position counts as True, so char,
                    ' varchar, nchar and nvarchar all take this branch.
                    If InStr(type, "char") Then
                        champ_enreg = champ_enreg & "'" & Replace(valeur, "'", "''") & "'"
                    ElseIf EstLitteralNumerique(valeur) Then
                        champ_enreg = champ_enreg & valeur
                    Else
                        champ_enreg = champ_enreg & "'" & Replace(valeur, "'", "''") & "'"
                    End If

                End If
        End Select

        Return champ_enreg
    End Function

    ''' <summary>
    ''' Accepts signed decimals with an optional exponent, such as "-1.5e3", ".5" and "7.", and hex
    ''' forms such as "0x1F", after trimming. Anything else, including "" or a value with inner
    ''' spaces, is quoted by the caller.
    ''' </summary>
    Private Shared Function EstLitteralNumerique(ByVal valeur As String) As Boolean
        If IsNothing(valeur) Then Return False
        Dim texte As String = valeur.Trim()
        Return Regex.IsMatch(texte, "^[+-]?(\d+\.?\d*|\.\d+)([eE][+-]?\d+)?$") OrElse Regex.IsMatch(texte, "^0[xX][0-9A-Fa-f]*$")
    End Function

End Class
