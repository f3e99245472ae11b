''' <summary>
''' Implements IGestionCDC by reporting itself as always available and, in VerificationTables,
''' resetting the button-production links for developers and filling in the ration type of
''' calculations that have none. VerificationTables sends raw SQL through myBaseConnector for the
''' button rows, then edits Calcul entities through db and commits them with one SubmitChanges.
''' CopierProduction copies parameter-table rows from one production code to another, using the
''' column names read from the database schema.
''' </summary>
Public Class CDCJalvelio
    Implements IGestionCDC

    Function Disponible() As Boolean Implements IGestionCDC.Disponible
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Return True
    End Function

    Sub VerificationTables() Implements IGestionCDC.VerificationTables
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' Disponible always returns True, so this block always runs.
            If Disponible Then
                If DEVELOPPEUR Then
                    ' Deleting first lets a rerun rebuild the rows for button 49 without
                    ' duplicating them.
                    Dim _sql As String = "delete from BOUTON_PRODUCTION where code_bouton = 49"
                    myBaseConnector.LanceRequete(_sql)
                    ' Three productions times two values give six inserted rows, e.g. (2,49,1) and
                    ' (2,49,2).
                    Dim listeProduction() As Integer = {2, 3, 4}
                    Dim listeTypeModeCalcul() As Integer = {1, 2}
                    For Each _productionCode As Integer In listeProduction
                        For Each _moc As Integer In listeTypeModeCalcul
                            _sql = "insert into BOUTON_PRODUCTION (code_production, code_bouton, code_application_jalvelio) 
                            values (" & _productionCode & ",49," & _moc & ")"
                            myBaseConnector.LanceRequete(_sql)
                        Next
                    Next
                End If

                ' Only calculations without a ration type are picked, so a calculation already set
                ' is never changed and a second run finds nothing left to fill.
                Dim listeProdCalc = (From calcul In db.Calcul Where New Integer() {2, 3, 4, 51}.Contains(calcul.Code_production) And Not calcul.Code_type_ration.HasValue).ToList
                For Each calculEncours In listeProdCalc
                    Dim choix = calculEncours.Code_production
                    ' Production 51 is merged into production 3 with ration type 3.
                    If choix = 51 Then
                        calculEncours.Code_production = 3
                        calculEncours.Code_type_ration = 3
                    Else
                        ' Counts products of the same calculation, user and region at a step above
                        ' 9. Zero products gives type 1 and any other count gives type 2, so a
                        ' calculation with one product at step 10 becomes type 2.
                        Dim codeModeCalcul = (From qte In db.ProduitCalcul Where qte.Code_etape_calcul > 9 And qte.Code_calcul = calculEncours.Code_calcul And qte.Code_user = calculEncours.Code_user And qte.Code_region_user = calculEncours.Code_region_user).Count
                        If codeModeCalcul = 0 Then 'rue
                            calculEncours.Code_type_ration = 1
                        Else 'adl
                            calculEncours.Code_type_ration = 2
                        End If
                    End If
                Next
                ' One commit covers every changed calculation; an exception only shows its
                ' message.
                db.SubmitChanges()
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub CopierProduction(ByVal source As Integer, ByVal destination As Integer)
        Dim _sql = "Select TABLE_NAME from INFORMATION_SCHEMA.TABLES WHERE table_type = 'table'"
        Dim listeTable As IList = myBaseConnector.GetAllLignes(_sql)
        Dim table As String
        Dim etattable As New EtatTable
        For Each line In listeTable
            table = line.Item(0)
            ' Tables whose name starts with an underscore are skipped.
            If Left(table, 1) <> "_" Then
                If etattable.EstUneTableParametres(table) Then
                    ' création de SQLCEConnection 
                    _sql = "Select Column_name From INFORMATION_SCHEMA.COLUMNS where Table_name = @table"
                    Dim command As New System.Data.SqlServerCe.SqlCeCommand
                    command.CommandText = _sql
                    command.Parameters.AddWithValue("@table", table)

                    Dim reader As System.Data.SqlServerCe.SqlCeDataReader
                    Dim myConnectionString As String = _
                                  "Persist Security Info=False; Data Source=" & REPERTOIRE_BASE & "\" & NOM_BASE

                    Dim listeChamps As New List(Of String)
                    ' A separate SqlCe connection to the file at REPERTOIRE_BASE and NOM_BASE
                    ' reads the column names, stored in upper case so the CODE_PRODUCTION check
                    ' matches.
                    Using myConnection As New System.Data.SqlServerCe.SqlCeConnection(myConnectionString)
                    command.Connection = myConnection
                    myConnection.Open()

                    reader = command.ExecuteReader()
                    ' parcours du reader
                    Dim nomChamp As String
                    While reader.Read()
                        nomChamp = reader.Item(0)
                        listeChamps.Add(UCase(nomChamp))
                    End While
                    reader.Close()
                    End Using
                    ' si on trouve CODE_PRODUCTION c'est que c'est une table du calcul
                    If listeChamps.Contains("CODE_PRODUCTION") Then
                        ' Builds, for columns A, CODE_PRODUCTION, B, the statement "insert into t
                        ' (A,CODE_PRODUCTION,B) select A,destination,B from t where
                        ' code_production = source".
                        _sql = "insert into " & table & " ("
                        For Each champ In listeChamps
                            _sql = _sql & champ & ","
                        Next

                        ' Removes the trailing comma left by the loop.
                        _sql = Left(_sql, _sql.Length - 1)
                        _sql = _sql & ") 
                            select "
                        For Each champ In listeChamps
                            If champ = "CODE_PRODUCTION" Then
                                _sql = _sql & destination & ","
                            Else
                                _sql = _sql & champ & ","
                            End If
                        Next
                        _sql = Left(_sql, _sql.Length - 1)
                        _sql = _sql & " from " & table & "  where code_production = " & source & ""
                        ' An error on one table is caught here, so the loop still goes on to the
                        ' next table.
                        Try
                            myBaseConnector.LanceRequete(_sql)
                        Catch ex As Exception

                        End Try
                    End If
                End If
            End If
        Next
    End Sub

End Class
