' Exports a database table to a tab-separated text file. EcritEnteteTableDansFichier creates or
' overwrites the file with one header line of column names, and EcritTableDansFichier then appends
' one line per row, so the header call must come first. The row export builds its SELECT from the
' table's category in EtatTable and from which columns exist, unless a ready-made query is passed
' in. A ByRef flag tells the caller whether any written line held a character that
' ContainsUnicodeCharacter detects.
Imports LansaTro.TraitementChaines
Imports System.IO
Imports System.Text

Public Class GenerationFichier

    Public Shared Function EcritEnteteTableDansFichier(table As String, nomFichier As String, encodage As Encoding) As Integer
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim i As Integer = 0
        Dim enteteTable As String
        ' Quotes in the table name are doubled so the name stays inside the SQL string literal.
        ' The header columns follow the order the query returns them in.
        Dim requete As String = "Select Column_name From INFORMATION_SCHEMA.COLUMNS where Table_name = '" & Replace(CStr(table), "'", "''") & "'"
        enteteTable = ""
        Dim l_table As IList
        l_table = myBaseConnector.GetAllLignes(requete)
        For Each ligneTable In l_table
            If enteteTable = "" Then
                enteteTable = ligneTable.Item(0)
            Else
                enteteTable = enteteTable & vbTab & ligneTable.Item(0)
            End If
            i = i + 1
        Next

        ' With append set to False, any existing file is replaced by this single header line. The
        ' function returns the number of columns found, which is 0 when the name matches no table.
        Using sw As New StreamWriter(nomFichier, False, encodage)
            sw.WriteLine(enteteTable)
        End Using
        Return i
    End Function

    Public Shared Sub EcritTableDansFichier(table As String,
                                            nomFichier As String,
                                            encodage As Encoding,
                                            Optional statut As Boolean = False,
                                            Optional order As Boolean = False,
                                            Optional ByRef unicode As Boolean = False,
                                            Optional requete As String = "")
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        EcritLog(table)
        Dim i As Integer
        Dim desc As String
        Dim listeTables As New EtatTable
        Using sw As New StreamWriter(nomFichier, True, encodage)

            ' A non-empty requete is used exactly as given, and none of the filters below are
            ' added to it.
            If requete = "" Then
                requete = "Select * from " & table
                ' Example for a national table with a STATUT column and statut False: "Select *
                ' from T where Code_pays = <CODE_PAYS_BASE> and (Statut is null or Statut <> 3)".
                ' When statut is True, the country or region filter is skipped and " where Statut
                ' <> 0" is added instead.
                If listeTables.EstUneTableNational(table) Or listeTables.EstUneTableRegional(table) Then
                    If Not statut Then
                        If listeTables.EstUneTableNational(table) Then
                            requete = requete & " where Code_pays = " & CODE_PAYS_BASE
                        ElseIf listeTables.EstUneTableRegional(table) Then
                            ' A regional table that has no Code_region column gets no region
                            ' filter.
                            If ExisteChampDansTable(table, "Code_region") Then
                                requete = requete & " where Code_region = " & CODE_REGION_BASE
                            End If
                        End If

                    End If
                    If table = "PRODUIT_NATIONAL" Or table = "PRODUIT_REGIONAL" Then
                        ' Each added condition first looks for an existing "where" to decide
                        ' whether to start a clause or append with "and". The obsolete filter
                        ' applies to the two product tables whatever the value of statut.
                        If (InStr(requete, "where") = 0) Then requete = requete & " where obsolete = 0" Else requete = requete & " and obsolete = 0"
                    End If
                End If
                If statut Then
                    If (InStr(requete, "where") = 0) Then requete = requete & " where Statut <> 0" Else requete = requete & " and Statut <> 0"
                Else
                    If ExisteChampDansTable(table, "STATUT") Then
                        If (InStr(requete, "where") = 0) Then requete = requete & " where (Statut is null or Statut <> 3)" Else requete = requete & " and (Statut is null or Statut <> 3)"
                    End If
                End If

                If order Then
                    If ExisteChampDansTable(table, "STATUT") Then
                        requete = requete & " order by statut desc"
                    End If
                End If
            End If

            Dim l_table As IList
            l_table = myBaseConnector.GetAllLignes(requete)
            For Each ligneTable In l_table
                desc = ""
                For i = 0 To ligneTable.FieldCount - 1

                    If i = 0 Then
                        ' Only the first column is checked for DBNull. The other columns go
                        ' through ToString and have their line breaks replaced by ☺, so each row
                        ' stays on a single line of the file.
                        desc = If(IsDBNull(ligneTable.Item(i)), "", ligneTable.Item(i))
                    Else
                        desc = desc + vbTab + Replace(ligneTable.Item(i).ToString(), vbNewLine, "☺", 1, , vbBinaryCompare)
                    End If
                Next

                sw.WriteLine(desc)
                ' The flag is only ever set, never cleared, and only when writing with
                ' Encoding.Default. The caller passes it ByRef to learn whether at least one line
                ' contained such a character.
                If unicode = False And encodage.Equals(Encoding.Default) Then
                    If ContainsUnicodeCharacter(desc) Then
                        unicode = True
                    End If
                End If
            Next
        End Using

    End Sub



End Class
