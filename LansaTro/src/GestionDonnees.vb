Imports System.Data.Linq.SqlClient
Imports System.IO

Module GestionDonnees

    'Renvoie code de chaine
    Public Function RenvoieCode(ByVal nom As String, nomTable As String, Optional ByVal langage As String = "", Optional marque As String = "", Optional ByVal strict As Boolean = False, Optional ByVal tolerant As Boolean = True) As String
        'Renvoie le code en table par rapport à un nom
        Dim i As Integer
        ' Number of TRADUCTION attempts allowed: 1 when strict, otherwise 4, which covers every
        ' combination of requested or default language and brand.
        Dim nbVerifications As Integer 'Nombre verifications possibles
        Dim result As String = ""
        Dim trouve As Boolean
        Dim result_requete As String

        Try

            Select Case nomTable
                Case "PRODUIT"
                    result_requete = "Select Code_produit from PRODUIT where Nom = '" & Replace(nom, "'", "''") & "' and Code_user = " & CODE_TECHNICIEN_BASE & " and Code_region_user = " & CODE_REGION_BASE

                    ' Each returned row overwrites result, so when several rows share the name the
                    ' last one returned wins. No row leaves result empty.
                    For Each resultat In myBaseConnector.GetAllLignes(result_requete)
                        result = resultat(0)
                    Next
                Case "PRODUIT_REGIONAL"
                    result_requete = "Select Code_produit_regional from PRODUIT_REGIONAL where Nom = '" & Replace(nom, "'", "''") & "' and Code_region = " & CODE_REGION_BASE

                    For Each resultat In myBaseConnector.GetAllLignes(result_requete)
                        result = resultat(0)
                    Next
                Case "PRODUIT_NATIONAL"
                    result_requete = "Select Code_produit_national from PRODUIT_NATIONAL where Nom = '" & Replace(nom, "'", "''") & "' and Code_pays = " & CODE_PAYS_BASE

                    For Each resultat In myBaseConnector.GetAllLignes(result_requete)
                        result = resultat(0)
                    Next
                ' For these tables the key column comes from the lower-cased table name, e.g.
                ' TYPE_PRIX gives Code_type_prix. Only ELEVEUR, MODELE and CALCUL add a filter on
                ' the current technician.
                Case "ELEVEUR", "MODELE", "CALCUL", "TYPE_PRIX", "REGION", "PLAN_RATIONNEMENT", "PRODUIT_EOLIA", "ETAPE_ITK", "TYPE_ITK"
                    Dim nomTab As String = LCase(nomTable)

                    result_requete = "Select Code_" & nomTab & " from " & nomTable & " where Nom = '" & Replace(nom, "'", "''") & "'"

                    If nomTable = "ELEVEUR" Then result_requete += " and Code_user = " & CODE_TECHNICIEN_BASE
                    If nomTable = "MODELE" Then result_requete += " and Code_User = " & CODE_TECHNICIEN_BASE
                    ' Calculation code 0 is excluded from the matches.
                    If nomTable = "CALCUL" Then result_requete += " and Code_user = " & CODE_TECHNICIEN_BASE & " and Code_calcul <> 0"


                    For Each resultat In myBaseConnector.GetAllLignes(result_requete)
                        result = resultat(0)
                    Next
                Case Else
                    ' Default language is the current LANGUE_ABBR. The default brand is SOCIETE,
                    ' or the built-in default brand when SOCIETE is empty.
                    If langage = "" Then langage = LANGUE_ABBR
                    If marque = "" Then
                        If SOCIETE <> "" Then
                            marque = SOCIETE
                        Else
                            marque = "CYNOBEX"
                        End If
                    End If
                    If strict Then
                        nbVerifications = 1
                    Else
                        nbVerifications = 4
                    End If

                    i = 0
                    result = ""
                    trouve = False
                    ' Attempts in order: 1 requested language and brand, 2 requested language with
                    ' the default brand, 3 FR with the requested brand, 4 FR with the default
                    ' brand. The loop stops at the first attempt that gives a non-empty code. With
                    ' strict only attempt 1 runs.
                    Do While Not trouve And i < nbVerifications
                        i += 1
                        ' Nom_table is compared with the nomTable argument as given, so the
                        ' caller's table name must match how TRADUCTION rows are keyed.
                        result_requete = "Select Code from TRADUCTION where Nom = '" & Replace(nom, "'", "''") & "' and Nom_table = '" & Replace(nomTable, "'", "''") & "'"
                        If i < 3 Then
                            result_requete += " and Langue = '" & Replace(langage, "'", "''") & "'"
                        Else
                            result_requete += " and Langue = '" & "FR" & "'"
                        End If
                        If i = 1 Or i = 3 Then
                            result_requete += " and Marque = '" & Replace(marque, "'", "''") & "'"
                        Else
                            result_requete += " and Marque = '" & "CYNOBEX" & "'"
                        End If

                        For Each resultat In myBaseConnector.GetAllLignes(result_requete)
                            result = resultat(0)
                        Next
                        ' A row holding a non-empty code ends the loop. Otherwise the next
                        ' language/brand combination is tried.
                        If Not IsNothing(result) And result <> "" Then
                            trouve = True
                        Else
                            trouve = False
                        End If
                    Loop
            End Select

            ' This fallback runs after any branch, including the three product tables. It reads
            ' Code_<table> by Nom from the table itself, with no user, region or country filter.
            ' It only fires when every earlier query left result empty.
            If tolerant Then
                If IsNothing(result) Or result = "" Then

                    result_requete = "Select Code_" & nomTable & " from " & nomTable & " where Nom = '" & Replace(nom, "'", "''") & "'"

                    For Each resultat In myBaseConnector.GetAllLignes(result_requete)
                        result = resultat(0)
                    Next
                End If
            End If

        Catch ex As Exception
            ' result is a String, so on failure the caller gets the text "-1". That keeps it apart
            ' from the empty string used for "not found".
            result = -1
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Does the reverse of RenvoieCode: returns the name for a code, and for ELEVEUR and TECHNICIEN
    ''' also writes the first name into prenom through the ByRef argument. The code is pasted
    ''' unquoted into the direct table queries, so it must be numeric text there; the TRADUCTION
    ''' query quotes it instead. Returns an empty string when nothing matches or when any exception
    ''' occurs.
    ''' </summary>
    Public Function RenvoieNom(ByVal code As String, nomTable As String, Optional ByRef prenom As String = "", Optional ByVal langage As String = "", Optional marque As String = "", Optional ByVal strict As Boolean = False, Optional ByVal tolerant As Boolean = True, Optional ByVal brut As Boolean = False, Optional nomChamp As String = "") As String
        'Renvoie le nom en table par rapport à un code
        Dim i As Integer
        Dim nbVerifications As Integer 'Nombre verifications possibles
        Dim result As String = ""
        Dim result_requete As String

        Try

            Select Case nomTable
                Case "PRODUIT"
                    ' User products are keyed on code plus the base technician and region, so the
                    ' same code belonging to another user is not returned.
                    result_requete = "Select Nom from " & nomTable & " where " & "Code_produit = " & code & " and Code_user = " & CODE_TECHNICIEN_BASE & " and Code_region_user = " & CODE_REGION_BASE

                    For Each resultat In myBaseConnector.GetAllLignes(result_requete)
                        result = resultat(0)
                    Next
                Case "PRODUIT_REGIONAL"
                    result_requete = "Select Nom from " & nomTable & " where " & "Code_produit_regional = " & code & " and Code_region = " & CODE_REGION_BASE

                    For Each resultat In myBaseConnector.GetAllLignes(result_requete)
                        result = resultat(0)
                    Next
                Case "PRODUIT_NATIONAL"
                    result_requete = "Select Nom from " & nomTable & " where " & "Code_produit_national = " & code & " and Code_pays = " & CODE_PAYS_BASE

                    For Each resultat In myBaseConnector.GetAllLignes(result_requete)
                        result = resultat(0)
                    Next
                Case "ELEVEUR", "MODELE", "CALCUL", "TYPE_PRIX", "REGION", "PLAN_RATIONNEMENT", "PRODUIT_EOLIA", "ETAPE_ITK", "TYPE_ITK", "TECHNICIEN"
                    Dim nomTab As String = LCase(nomTable)
                    Select Case nomTable
                        Case "ELEVEUR", "TECHNICIEN"
                            result_requete = "Select Nom,Prenom from " & nomTable & " where " & "Code_" & nomTab & "  = " & code
                        Case Else
                            result_requete = "Select Nom from " & nomTable & " where " & "Code_" & nomTab & "  = " & code
                    End Select
                    ' For ELEVEUR, MODELE and CALCUL the name lookup needs both Code_user and
                    ' Code_region_user to match the base. RenvoieCode only filters these on
                    ' Code_user.
                    If nomTable = "ELEVEUR" Or nomTable = "MODELE" Or nomTable = "CALCUL" Then result_requete += " and Code_user = " & CODE_TECHNICIEN_BASE & " and Code_region_user = " & CODE_REGION_BASE

                    For Each resultat In myBaseConnector.GetAllLignes(result_requete)
                        result = resultat(0)
                        ' prenom is only written when a row is found, so the caller's previous
                        ' value survives a miss.
                        If nomTable = "ELEVEUR" Or nomTable = "TECHNICIEN" Then prenom = resultat(1).ToString
                    Next

                Case Else
                    ' brut reads the Nom column straight from the table keyed on Code_<table>. It
                    ' bypasses translation, language and brand choice, and the tolerant flag.
                    If brut Then
                        result_requete = "Select Nom from " & nomTable & " where " & "Code_" & nomTable & "  = " & code
                        For Each resultat In myBaseConnector.GetAllLignes(result_requete)
                            result = resultat(0)
                        Next
                    Else
                        If langage = "" Then langage = LANGUE_ABBR
                        If marque = "" Then
                            ' Brand choice differs from RenvoieCode. When a logo is configured, or
                            ' the table is LANGUE, SOCIETE is used as it stands. Otherwise SOCIETE
                            ' is used, or the default brand if SOCIETE is empty.
                            If LOGO_SOCIETE = "" And nomTable <> "LANGUE" Then
                                If SOCIETE <> "" Then
                                    marque = SOCIETE
                                Else
                                    marque = "CYNOBEX"
                                End If
                            Else
                                marque = SOCIETE
                            End If
                        End If
                        If strict Then
                            nbVerifications = 1
                        Else
                            nbVerifications = 4
                        End If

                        i = 0
                        result = ""
                        ' Same four-step language/brand order as RenvoieCode, plus a Nom_champ
                        ' filter. That filter lets callers such as RenvoieTexte ask for a specific
                        ' field like ABBREVIATION. The loop ends as soon as result is no longer
                        ' empty.
                        Do While result = "" And i < nbVerifications
                            i += 1
                            result_requete = "Select Nom from TRADUCTION where " & "Code = '" & Replace(code, "'", "''") & "' and Nom_table = '" & Replace(nomTable, "'", "''") & "'"
                            result_requete += " and Nom_champ = '" & Replace(nomChamp, "'", "''") & "'"
                            If i < 3 Then
                                result_requete += " and Langue = '" & Replace(langage, "'", "''") & "'"
                            Else
                                result_requete += " and Langue = '" & "FR" & "'"
                            End If
                            If i = 1 Or i = 3 Then
                                result_requete += " and Marque = '" & Replace(marque, "'", "''") & "'"
                            Else
                                result_requete += " and Marque = '" & "CYNOBEX" & "'"
                            End If

                            For Each resultat In myBaseConnector.GetAllLignes(result_requete)
                                result = resultat(0)

                                ' A euro sign anywhere in a translation is replaced by the
                                ' configured SYMBOLE_MONETAIRE, e.g. "€/t" becomes "£/t" when the
                                ' symbol is "£". Names from the tolerant fallback below are not
                                ' converted.
                                If result = "€" Then
                                    result = SYMBOLE_MONETAIRE
                                Else
                                    If result.Contains("€") Then
                                        result = result.Replace("€", SYMBOLE_MONETAIRE)
                                    End If
                                End If
                            Next
                        Loop

                        ' The table's own Nom column is read only when every translation attempt
                        ' came back empty.
                        If tolerant Then
                            If result = "" Then
                                result_requete = "Select Nom from " & nomTable & " where " & "Code_" & nomTable & "  = " & code
                                For Each resultat In myBaseConnector.GetAllLignes(result_requete)
                                    result = resultat(0)
                                Next
                            End If
                        End If
                    End If
            End Select

            ' Nothing is normalised to an empty string before returning.
            If IsNothing(result) Then result = ""

        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            result = ""
        End Try

        RenvoieNom = result

    End Function

    ''' <summary>
    ''' Reads Type_table from TABLE_DEFINITION through the LINQ context db. An unknown table name,
    ''' or any exception, gives 1. NewCode uses the result to pick the scope columns that identify
    ''' its counter row in MAXIMUM.
    ''' </summary>
    Public Function RenvoieTypeTable(ByVal nomTable As String) As Integer
        'Renvoie le type de table : 1 Niveau mondial, 2 Niveau national, 3 Niveau Régional, 4 Niveau Privé
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim result As String
        Dim result2 As Integer = 0

        Try

            Dim tableDef As TableDefinition = db.TableDefinition.Where(Function(table) table.Nom = nomTable).Select(Function(table) table).FirstOrDefault
            If Not IsNothing(tableDef) Then
                result = tableDef.Type_table

            Else
                result = 1
            End If

        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            result = 1
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Maps a label, or one of its aliases, to the text shown to the user, depending on NOM_APPLI.
    ''' One application mostly reads a nutrient abbreviation through RenvoieNom (table NUTRIMENT,
    ''' field ABBREVIATION), another returns fixed short labels, and the rest use RenvoieNom or
    ''' Traduire. Unlisted texts go straight to Traduire. For example, "G4" returns "EGF" in the
    ''' fixed-label application and the abbreviation of nutrient 147 in the first one.
    ''' </summary>
    Public Function RenvoieTexte(ByVal texte As String) As String
        'Renvoie le texte traduit en langage client
        Select Case texte
            Case "GLUF4", "G4", "EGF"
                Select Case NOM_APPLI
                    Case "ICOWNIC"
                        ' The Integer code is converted to RenvoieNom's String parameter. The
                        ' skipped optional arguments keep their defaults, so the usual language
                        ' and brand fallback applies.
                        Return RenvoieNom(147, "NUTRIMENT", , , , , , , "ABBREVIATION")
                    Case "NUTRIFEED"
                        Return "EGF"
                    Case Else
                        ' In the default branch this alias group reads nutrient 23 rather than
                        ' 147. The next two groups use the same nutrient in both branches.
                        Return RenvoieNom(23, "NUTRIMENT", , , , , , , "ABBREVIATION")
                End Select
            Case "MAF4", "A4", "PVR"
                Select Case NOM_APPLI
                    Case "ICOWNIC"
                        Return RenvoieNom(99, "NUTRIMENT", , , , , , , "ABBREVIATION")
                    Case "NUTRIFEED"
                        Return "PVR"
                    Case Else
                        Return RenvoieNom(99, "NUTRIMENT", , , , , , , "ABBREVIATION")
                End Select
            Case "EPB", "GR", "GL"
                Select Case NOM_APPLI
                    Case "ICOWNIC"
                        Return RenvoieNom(98, "NUTRIMENT", , , , , , , "ABBREVIATION")
                    Case "NUTRIFEED"
                        Return "EPB"
                    Case Else
                        Return RenvoieNom(98, "NUTRIMENT", , , , , , , "ABBREVIATION")
                End Select
            Case "BACA"
                Return Traduire("BACA", , , "")
            Case "MPIc", "NIV"
                Select Case NOM_APPLI
                    Case "ICOWNIC"
                        Return RenvoieNom(82, "NUTRIMENT", , , , , , , "ABBREVIATION")
                    Case "NUTRIFEED"
                        Return "NIV"
                    Case Else
                        ' Here the default branch goes through Traduire with the canonical label
                        ' instead of reading a nutrient.
                        Return Traduire("MPIc", , , "")
                End Select
            Case "MPI"
                Select Case NOM_APPLI
                    Case "ICOWNIC"
                        Return RenvoieNom(82, "NUTRIMENT", , , , , , , "ABBREVIATION")
                    Case "NUTRIFEED"
                        Return "NIV"
                    Case Else
                        Return Traduire("MPI", , , "")
                End Select
            Case "MPRc", "NRV"
                Select Case NOM_APPLI
                    Case "ICOWNIC"
                        Return RenvoieNom(81, "NUTRIMENT", , , , , , , "ABBREVIATION")
                    Case "NUTRIFEED"
                        Return "NRV"
                    Case Else
                        Return Traduire("MPRc", , , "")
                End Select
            Case "MPR"
                Select Case NOM_APPLI
                    Case "ICOWNIC"
                        Return RenvoieNom(81, "NUTRIMENT", , , , , , , "ABBREVIATION")
                    Case "NUTRIFEED"
                        Return "NRV"
                    Case Else
                        Return Traduire("MPR", , , "")
                End Select
            ' This Select Case has a single branch, so every application gets the IdealPro
            ' translation.
            Case "IPI"
                Select Case NOM_APPLI
                    Case Else
                        Return Traduire("IdealPro", , , "")
                End Select
            Case "EFFI4", "SYNC4"
                Select Case NOM_APPLI
                    Case Else
                        Return Traduire("EFFI4", , , "")
                End Select
            Case "MGP", "MG-I", "MG-Pass'"
                Select Case NOM_APPLI
                    Case "ICOWNIC"
                        ' No field name is passed here, unlike the ABBREVIATION lookups above.
                        Return RenvoieNom(127, "NUTRIMENT", , , , , , , "")
                    Case Else
                        Return Traduire("MG-Pass'", , , "")
                End Select
            Case "AGIP", "AGI-I", "AGI-Pass'"
                Select Case NOM_APPLI
                    Case Else
                        Return Traduire("AGI-Pass'", , , "")
                End Select
            Case "MGR", "MGRC", "MG-R"
                Select Case NOM_APPLI
                    Case "ICOWNIC"
                        Return RenvoieNom(126, "NUTRIMENT", , , , , , , "")
                    Case Else
                        Return Traduire("MG-R", , , "")
                End Select
            Case "AGIR", "AGIRC", "AGI-R"
                Select Case NOM_APPLI
                    Case Else
                        Return Traduire("AGI-R", , , "")
                End Select
            Case "APPETIT"
                Select Case NOM_APPLI
                    Case Else
                        Return Traduire("APPETIT", , , "")
                End Select
            Case Else
                ' Any text not listed above is translated as it stands.
                Return Traduire(texte, , , "")
        End Select

    End Function

    ''' <summary>
    ''' Allocates the next code for a table from two sources: the current MAX of Code_&lt;table&gt;
    ''' in the table itself, and the counter kept in MAXIMUM for the table's scope. The larger of
    ''' MAX+1 and counter+1 is written back to MAXIMUM and returned: by UPDATE when a counter row
    ''' exists, by INSERT otherwise. Example: MAX 41 and counter 50 give 51; MAX 41 and counter 10
    ''' give 42.
    ''' </summary>
    Public Function NewCode(ByVal nomTable As String) As Long
        'Renvoie le nouveau code pour une table donnée
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim result As String
        Dim test As Boolean
        Dim nouveauCode As Long
        Dim tmp As Long
        Dim typeTable As Integer
        Dim critere As String

        Try
            ' Type 1 to 4 decides which of Code_pays, Code_region and Code_user identify the
            ' MAXIMUM row, both in the lookup and in the INSERT below.
            typeTable = RenvoieTypeTable(nomTable)
            Select Case typeTable

                Case 1
                    critere = ""
                Case 2
                    critere = " and Code_pays = " & CODE_PAYS_BASE
                Case 3
                    critere = " and Code_region = " & CODE_REGION_BASE
                Case 4
                    critere = " and Code_user = " & CODE_TECHNICIEN_BASE & " and Code_region_user = " & CODE_REGION_BASE
                Case Else
                    critere = ""
            End Select


            ' The MAX is taken over the whole table, whatever its scope. An empty table leaves
            ' nouveauCode at 0, and a NULL maximum goes into the catch; both cases end up as 1.
            result = "Select MAX(code_" & nomTable & ") from " & nomTable
            Dim resultQuery = myBaseConnector.GetAllLignes(result)
            For Each _resultat In resultQuery
                Try
                    nouveauCode = Val(_resultat(0)) + 1
                Catch ex As Exception
                    nouveauCode = 1
                End Try

            Next
            If nouveauCode = 0 Then nouveauCode = 1
            ' Reads the scoped counter. Because of the join on TABLE_DEFINITION, a table missing
            ' there finds no counter and takes the INSERT path at the end.
            result = "Select valeur from MAXIMUM M, TABLE_DEFINITION T where Nom_table = '" & nomTable
            result += "' and T.Nom = M.Nom_table"

            Select Case typeTable
                Case 1
                    result += ""
                Case 2
                    result += " and Code_pays = " & CODE_PAYS_BASE
                Case 3
                    result += " and Code_region = " & CODE_REGION_BASE
                Case 4
                    result += " and Code_user = " & CODE_TECHNICIEN_BASE & " and Code_region = " & CODE_REGION_BASE & " and Code_pays = " & CODE_PAYS_BASE
                Case Else
                    critere = ""
            End Select

            resultQuery = myBaseConnector.GetAllLignes(result)
            test = False
            ' test records whether a counter row exists. If the row's Valeur cannot be converted,
            ' the catch builds an INSERT instead of an UPDATE.
            For Each _resultat In resultQuery

                test = True
                Try
                    tmp = Val(_resultat(0)) + 1
                    If nouveauCode > tmp Then
                        tmp = nouveauCode
                    End If

                    ' The statement is only built here and runs once after the loop. With several
                    ' matching counter rows, only the statement built last is executed.
                    result = "Update MAXIMUM set Valeur = " & tmp & " where Nom_table = '" & nomTable & "'"
                    Select Case typeTable
                        Case 1
                            result += ""
                        Case 2
                            result += " and Code_pays = " & CODE_PAYS_BASE
                        Case 3
                            result += " and Code_region = " & CODE_REGION_BASE
                        Case 4
                            result += " and Code_user = " & CODE_TECHNICIEN_BASE & " and Code_region = " & CODE_REGION_BASE & " and Code_pays = " & CODE_PAYS_BASE
                        Case Else
                            result += ""
                    End Select

                Catch ex As Exception
                    'erreur : null possible
                    tmp = 1

                    If nouveauCode > tmp Then
                        tmp = nouveauCode
                    End If

                    ' Scope columns not used by the table's type are stored as 0. For example, a
                    ' type 3 table stores Code_user 0, Code_region CODE_REGION_BASE and Code_pays
                    ' 0.
                    result = "Insert into MAXIMUM(Nom_table,Code_user,Code_region,Code_pays,Valeur) values('" & nomTable & "'"

                    Select Case typeTable
                        Case 1
                            result += ",0,0,0," & tmp & ")"
                        Case 2
                            result += ",0,0," & CODE_PAYS_BASE & "," & tmp & ")"
                        Case 3
                            result += ",0," & CODE_REGION_BASE & ",0," & tmp & ")"
                        Case 4
                            result += "," & CODE_TECHNICIEN_BASE & "," & CODE_REGION_BASE & "," & CODE_PAYS_BASE & "," & tmp & ")"
                        Case Else
                            result += ",0,0,0," & tmp & ")"
                    End Select

                End Try
            Next

            ' No counter row yet, so the counter starts at the larger of 1 and nouveauCode.
            If test = False Then
                tmp = 1

                If nouveauCode > tmp Then
                    tmp = nouveauCode
                End If

                result = "Insert into MAXIMUM(Nom_table,Code_user,Code_region,Code_pays,Valeur) values('" & nomTable & "'"


                Select Case typeTable
                    Case 1
                        result += ",0,0,0," & tmp & ")"
                    Case 2
                        result += ",0,0," & CODE_PAYS_BASE & "," & tmp & ")"
                    Case 3
                        result += ",0," & CODE_REGION_BASE & ",0," & tmp & ")"
                    Case 4
                        result += "," & CODE_TECHNICIEN_BASE & "," & CODE_REGION_BASE & "," & CODE_PAYS_BASE & "," & tmp & ")"
                    Case Else
                        result += ",0,0,0," & tmp & ")"
                End Select


            End If

            ' The counter is written before the code is returned. Two calls in a row therefore
            ' give increasing codes even before the first new row is saved.
            myBaseConnector.LanceRequete(result)
            Return tmp

        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            ' On failure the table-based value is returned without touching MAXIMUM, and never
            ' less than 1.
            Return Math.Max(1, Val(nouveauCode))
        End Try
    End Function

    ''' <summary>
    ''' Returns the Code_type_prix whose Nom_court matches. FirstOrDefault gives 0 when there is no
    ''' match, which falls through to _unite and returns 0. An exception returns -1.
    ''' </summary>
    Public Function RenvoieCodeTypePrixAbbr(newAbbr As String) As Integer
        'Renvoie le code type prix par raport abbréviation
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim _unite As Integer


        Try
            Dim elt As Integer = db.TypePrix.Where(Function(tp) tp.Nom_court = newAbbr).Select(Function(tp) tp.Code_type_prix).FirstOrDefault
            If elt > 0 Then Return elt
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            _unite = -1
        End Try
        Return _unite
    End Function

    ''' <summary>
    ''' Any exception while fetching the language or reading its symbol is logged and gives an empty
    ''' string.
    ''' </summary>
    Public Function RenvoieSymboleLangue(ByVal codeLangue As Integer) As String
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            Return LangueViewModel.GetElementByCode(codeLangue).Symbole
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Same as RenvoieSymboleLangue, for a currency code.
    ''' </summary>
    Public Function RenvoieSymboleMonnaie(ByVal codeMonnaie As Integer) As String
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            Return MonnaieViewModel.GetElementByCode(codeMonnaie).Symbole
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Returns the currency of a country. If the country lookup fails, it logs and falls back to
    ''' currency code 1. If reading code 1 also fails, MonnaieViewModel.AjouterEuro is called and
    ''' code 1 is read again. An exception from that last read is not caught here.
    ''' </summary>
    Public Function RenvoieMonnaiePays(ByVal codePays As Integer) As Monnaie
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            Return PaysViewModel.GetElementByCode(codePays).MonnaieX
        Catch ex As Exception
            GestionApplication.EcritLog(System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & ":" & System.Reflection.MethodInfo.GetCurrentMethod.Name & ": " & ex.Message)
            Try
                Return MonnaieViewModel.GetElementByCode(1)
            Catch ex_1 As Exception
                GestionApplication.EcritLog(System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & ":" & System.Reflection.MethodInfo.GetCurrentMethod.Name & ": " & ex_1.Message)
                MonnaieViewModel.AjouterEuro()
                Dim m_euro As Monnaie = MonnaieViewModel.GetElementByCode(1)
                Return m_euro
            End Try
        End Try
    End Function


    ''' <summary>
    ''' True when the technician is recorded as responsible of the base region CODE_REGION_BASE in
    ''' the list from RegionModel.GetListeElements(False). Only the existence of a match matters, so
    ''' the ordering has no effect on the result. Exceptions give False without logging.
    ''' </summary>
    Public Function RenvoieEstResponsableRegion(ByVal codeTechnicien As Integer) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            Dim _listeRegionsResponsable As List(Of Region) = RegionModel.GetListeElements(False)
            Dim _region As Region = (From region As Region In _listeRegionsResponsable Where region.Code_technicien_responsable = codeTechnicien And region.Code_region = CODE_REGION_BASE Select region).OrderByDescending(Function(source) source.Code_region).FirstOrDefault
            If IsNothing(_region) Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' True when the technician is responsible of at least one country other than code 0. The
    ''' highest Code_pays among their countries is checked: countries 0 and 3 give True, country 0
    ''' alone gives False. Exceptions give False.
    ''' </summary>
    Public Function RenvoieEstResponsableNation(ByVal codeTechnicien As Integer) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            Dim _listePaysResponsable As List(Of Pays) = PaysViewModel.GetListeElements
            Dim _pays As Pays = (From _pay As Pays In _listePaysResponsable Where _pay.Code_technicien_responsable = codeTechnicien Select _pay).OrderByDescending(Function(source) source.Code_pays).FirstOrDefault
            If IsNothing(_pays) Then
                Return False
            Else
                If _pays.Code_pays = 0 Then
                    Return False
                End If
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds the reference criterion for a production by relaxing the key step by step. The exact
    ''' race is tried first, then race 0, then level 0 with race 0. At each level a specific
    ''' phase/ration pair is tried before phase 0 and ration 0, but only when either of them is
    ''' nonzero. Example with race 5 and phase 2: (level,5,2), (level,5,0), (level,0,2),
    ''' (level,0,0), (0,0,2), (0,0,0). SingleOrDefault throws when a step matches several rows.
    ''' Nothing is returned when no step matches.
    ''' </summary>
    Public Function RenvoieCritereProductionReference(listeCriteresReference As List(Of CritereProductionReference), code As Integer, code_production As Integer, code_niveau As Integer, code_race As Integer, code_type_ration As Integer, code_phase As Integer)
        Dim critereReference As CritereProductionReference = Nothing

        If code_type_ration <> 0 Or code_phase <> 0 Then
            critereReference = (From crit As CritereProductionReference In listeCriteresReference Where crit.Code_critere = code And crit.Code_production = code_production And crit.Code_niveau = code_niveau And crit.Code_race = code_race And crit.Code_phase = code_phase And crit.Code_type_ration = code_type_ration And crit.Code_phase = code_phase Select crit).SingleOrDefault
        End If
        If IsNothing(critereReference) Then
            critereReference = (From crit As CritereProductionReference In listeCriteresReference Where crit.Code_critere = code And crit.Code_production = code_production And crit.Code_niveau = code_niveau And crit.Code_race = code_race And crit.Code_phase = 0 And crit.Code_type_ration = 0 Select crit).SingleOrDefault
        End If
        If IsNothing(critereReference) Then
            If code_type_ration <> 0 Or code_phase <> 0 Then
                critereReference = (From crit As CritereProductionReference In listeCriteresReference Where crit.Code_critere = code And crit.Code_production = code_production And crit.Code_niveau = code_niveau And crit.Code_race = 0 And crit.Code_phase = code_phase And crit.Code_type_ration = code_type_ration Select crit).SingleOrDefault
            End If
            If IsNothing(critereReference) Then
                critereReference = (From crit As CritereProductionReference In listeCriteresReference Where crit.Code_critere = code And crit.Code_production = code_production And crit.Code_niveau = code_niveau And crit.Code_race = 0 And crit.Code_phase = 0 And crit.Code_type_ration = 0 Select crit).SingleOrDefault
            End If
            If IsNothing(critereReference) Then
                If code_type_ration <> 0 Or code_phase <> 0 Then
                    critereReference = (From crit As CritereProductionReference In listeCriteresReference Where crit.Code_critere = code And crit.Code_production = code_production And crit.Code_niveau = 0 And crit.Code_race = 0 And crit.Code_phase = code_phase And crit.Code_type_ration = code_type_ration Select crit).SingleOrDefault
                End If
                If IsNothing(critereReference) Then
                    critereReference = (From crit As CritereProductionReference In listeCriteresReference Where crit.Code_critere = code And crit.Code_production = code_production And crit.Code_niveau = 0 And crit.Code_race = 0 And crit.Code_phase = 0 And crit.Code_type_ration = 0 Select crit).SingleOrDefault
                End If
            End If
        End If

        Return critereReference
    End Function

    ''' <summary>
    ''' Same relaxation without phase or ration, on an untyped IList resolved by late binding: exact
    ''' key, then race 0, then level 0 and race 0. Items must expose Code_critere_economique,
    ''' Code_production, Code_niveau and Code_race, or the query throws at run time.
    ''' </summary>
    Public Function RenvoieCritereEconomiqueReference(listeCriteresEconomiqueReference As IList, code As Integer, code_production As Integer, code_niveau As Integer, code_race As Integer)
        Dim critere = (From crit In listeCriteresEconomiqueReference Where crit.Code_critere_economique = code And crit.Code_production = code_production And crit.Code_niveau = code_niveau And crit.Code_race = code_race Select crit).SingleOrDefault
        If IsNothing(critere) Then
            critere = (From crit In listeCriteresEconomiqueReference Where crit.Code_critere_economique = code And crit.Code_production = code_production And crit.Code_niveau = code_niveau And crit.Code_race = 0 Select crit).SingleOrDefault
            If IsNothing(critere) Then
                critere = (From crit In listeCriteresEconomiqueReference Where crit.Code_critere_economique = code And crit.Code_production = code_production And crit.Code_niveau = 0 And crit.Code_race = 0 Select crit).SingleOrDefault
            End If
        End If
        Return critere
    End Function

    ''' <summary>
    ''' Typed version of the three-step relaxation used by RenvoieCritereEconomiqueReference, for
    ''' breeding criteria.
    ''' </summary>
    Public Function RenvoieCritereElevageReference(listeCriteresElevageReference As List(Of CritereElevageProductionReference), code As Integer, code_production As Integer, code_niveau As Integer, code_race As Integer) As CritereElevageProductionReference
        Dim critereReference As CritereElevageProductionReference = (From crit As CritereElevageProductionReference In listeCriteresElevageReference Where crit.Code_critere_elevage = code And crit.Code_production = code_production And crit.Code_niveau = code_niveau And crit.Code_race = code_race Select crit).SingleOrDefault

        If IsNothing(critereReference) Then
            critereReference = (From crit As CritereElevageProductionReference In listeCriteresElevageReference Where crit.Code_critere_elevage = code And crit.Code_production = code_production And crit.Code_niveau = code_niveau And crit.Code_race = 0 Select crit).SingleOrDefault
            If IsNothing(critereReference) Then
                critereReference = (From crit As CritereElevageProductionReference In listeCriteresElevageReference Where crit.Code_critere_elevage = code And crit.Code_production = code_production And crit.Code_niveau = 0 And crit.Code_race = 0 Select crit).SingleOrDefault
            End If
        End If
        Return critereReference
    End Function

    ''' <summary>
    ''' Applies patches and view-model checks, then runs a fixed sequence of SQL repairs. It then
    ''' executes any pending query file and archives old products and calculations. In developer
    ''' mode it also imports formula and tariff files from the desktop. Most repaired rows are
    ''' marked Statut 2, and many product updates skip rows with Statut 3. Most repairs run outside
    ''' any Try, so a failing statement stops every later step.
    ''' </summary>
    Public Sub VerificationTables()
        'vérifie les tables système pour corrections
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim result_requete As String

        FunctionsApplication.DisplayWaitCursor()

        ' Patches and the breeder, category and production-model checks complete before any SQL
        ' repair below runs.
        GestionPatches.ApplicationPatches(True)
        EleveurViewModel.VerifierEleveurCommun()
        CategorieViewModel.ValiderCategorieInconnu()
        ModeleProductionRepository.ValiderCoherenceTabe()


        Try

            ' Rows for button 26 with characteristic 16 are moved to characteristic 15. A copy
            ' keeping value, page, user, region user and model is inserted, and the original is
            ' deleted, both in one SubmitChanges.
            Dim nb As Integer = db.CaracteristiqueModeleBouton.Where(Function(listeCar) listeCar.Code_bouton = 26 And listeCar.Code_caracteristique = 16).Count
            If nb <> 0 Then
                For Each bout In (From b In db.CaracteristiqueModeleBouton Where b.Code_bouton = 26 And b.Code_caracteristique = 16).ToList
                    Dim newBout As New CaracteristiqueModeleBouton With {.Code_caracteristique = 15, .Code_bouton = 26, .Valeur = bout.Valeur, .No_page = bout.No_page, .Code_user = bout.Code_user, .Code_region_user = bout.Code_region_user, .Code_modele = bout.Code_modele}
                    bout.Statut = 1
                    db.CaracteristiqueModeleBouton.InsertOnSubmit(newBout)
                    db.CaracteristiqueModeleBouton.DeleteOnSubmit(bout)
                Next
                db.SubmitChanges()
            End If

        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            ' On failure, both pending updates and pending inserts/deletes are dropped, so a later
            ' SubmitChanges elsewhere does not replay a half-done move.
            DiscardUpdates()
            DiscardInsertsAndDeletes()
        End Try

        ' Missing regional prices become 0, with Statut 2.
        result_requete = "UPDATE PRODUIT_REGIONAL set prix_ms = 0,Statut = " & 2 & " where prix_ms is Null"
        myBaseConnector.LanceRequete(result_requete)

        'Verification qu'il n'y a pas defaut de code
        Dim [continue] As Boolean = True
        Dim nbTotLignes As Integer
        Dim nbLignesAvecUn As Integer

        Try

            ' Repeats while more than 25% of PRODUIT names end in "1", removing one trailing
            ' character from each such name per pass. The "/" operator gives a Double, so 30 of
            ' 100 gives 0.3 rather than 0. In that case "Orge1" becomes "Orge", and a name ending
            ' in "11" is trimmed again on the next pass only if the ratio is still above 0.25. An
            ' empty PRODUIT table ends the loop at once.
            While [continue]
                [continue] = False

                result_requete = "SELECT Count(*) from PRODUIT"
                For Each resultat In myBaseConnector.GetAllLignes(result_requete)
                    nbTotLignes = resultat(0)
                Next
                If nbTotLignes <> 0 Then

                    result_requete = "SELECT Count(*) from PRODUIT where NOM like '%1'"
                    For Each resultat In myBaseConnector.GetAllLignes(result_requete)
                        nbLignesAvecUn = resultat(0)
                    Next
                    'Si il y a plus  1/3 de lignes avec un par la fin alors faire boucle sur critère like
                    If nbLignesAvecUn / nbTotLignes > 0.25 Then
                        [continue] = True
                        Dim result As String
                        result_requete = "SELECT NOM,CODE_PRODUIT,CODE_USER,CODE_REGION_USER from PRODUIT where NOM like '%1'"

                        For Each resultat In myBaseConnector.GetAllLignes(result_requete)
                            result = resultat(0)
                            If result <> "" Then

                                ' Left(result, Len(result) - 1) drops the last character. The
                                ' update targets the row by its full key: product code, user and
                                ' region user.
                                result_requete = "Update PRODUIT set NOM = '" & Replace(Left(result, Len(result) - 1), "'", "''")
                                result_requete = result_requete & "',Statut = 2 where CODE_PRODUIT = " & resultat(1)
                                result_requete = result_requete & " and CODE_USER = " & resultat(2)
                                result_requete = result_requete & " and CODE_REGION_USER = " & resultat(3)
                                myBaseConnector.LanceRequete(result_requete)
                            End If

                        Next
                    End If

                End If
            End While

        Catch ex As Exception
            ' Any failure ends the renaming loop and is only logged.
            EcritLog(ex.ToString)
        End Try


        Dim nomtable As String = ""

        ' Sets CODE_MARQUE to 0 with Statut 2 wherever it is NULL, in PRODUIT, PRODUIT_REGIONAL
        ' and PRODUIT_NATIONAL. The responsibility tests choose between statements that differ
        ' only in spacing, so every table gets the same update. A count of 0 skips the update, and
        ' a failure on one table is logged before moving to the next.
        For table = ETable.PRODUIT To ETable.PRODUIT_NATIONAL
            Select Case table
                Case ETable.PRODUIT
                    nomtable = "PRODUIT"
                Case ETable.PRODUIT_REGIONAL
                    nomtable = "PRODUIT_REGIONAL"
                Case ETable.PRODUIT_NATIONAL
                    nomtable = "PRODUIT_NATIONAL"
            End Select
            Try
                result_requete = "Select count(*) from " & nomtable & " where CODE_MARQUE is Null"
                For Each resultat In myBaseConnector.GetAllLignes(result_requete)
                    nbTotLignes = resultat(0)
                Next
                If nbTotLignes <> 0 Then
                    If table = ETable.PRODUIT Then
                        result_requete = "Update " & nomtable & " set CODE_MARQUE = 0,Statut = " & 2 & " where CODE_MARQUE is Null"
                    Else
                        If table = ETable.PRODUIT_REGIONAL Then
                            If EST_RESPONSABLE_REGION Then
                                result_requete = "Update " & nomtable & " set CODE_MARQUE = 0,Statut = " & 2 & " where CODE_MARQUE is Null"
                            Else
                                result_requete = "Update " & nomtable & " set CODE_MARQUE = 0, Statut = " & 2 & " where CODE_MARQUE is Null"
                            End If
                        Else
                            If EST_RESPONSABLE_NATION Then
                                result_requete = "Update " & nomtable & " set CODE_MARQUE = 0, Statut = " & 2 & " where CODE_MARQUE is Null"
                            Else
                                result_requete = "Update " & nomtable & " set CODE_MARQUE = 0, Statut = " & 2 & " where CODE_MARQUE is Null"
                            End If
                        End If
                    End If
                    myBaseConnector.LanceRequete(result_requete)
                End If
            Catch ex As Exception
                EcritLog(ex.ToString)
            End Try

        Next


        'Suppression des nutriments orphelins
        Dim request As String
        ' Deletes regional nutrient rows whose parent product no longer exists. The correlated
        ' subquery compares the region as well as the code.
        request = "DELETE from NUTRIMENT_PRODUIT_REGIONAL where Code_produit_regional not in (select Code_produit_regional from PRODUIT_REGIONAL "
        request += " where NUTRIMENT_PRODUIT_REGIONAL.Code_produit_regional = PRODUIT_REGIONAL.Code_produit_regional"
        request += " and NUTRIMENT_PRODUIT_REGIONAL.Code_region = " & " PRODUIT_REGIONAL.Code_region"
        request += ")"
        myBaseConnector.LanceRequete(request)

        ' Same orphan clean-up for user products, keyed on code, user and region user.
        request = "DELETE from NUTRIMENT_PRODUIT where Code_produit not in (select Code_produit from PRODUIT "
        request += " where NUTRIMENT_PRODUIT.Code_produit = PRODUIT.Code_produit"
        request += " and NUTRIMENT_PRODUIT.Code_user = " & " PRODUIT.Code_user"
        request += " and NUTRIMENT_PRODUIT.Code_region_user = " & " PRODUIT.Code_region_user"
        request += ")"
        myBaseConnector.LanceRequete(request)

        ' Same clean-up for the calculation nutrient rows, with the same three-column key against
        ' PRODUIT.
        request = "DELETE from NUTRIMENT_PRODUIT_CALCUL where Code_produit not in (select Code_produit from PRODUIT "
        request += " where NUTRIMENT_PRODUIT_CALCUL.Code_produit = PRODUIT.Code_produit"
        request += " and NUTRIMENT_PRODUIT_CALCUL.Code_user = " & " PRODUIT.Code_user"
        request += " and NUTRIMENT_PRODUIT_CALCUL.Code_region_user = " & " PRODUIT.Code_region_user"
        request += ")"
        myBaseConnector.LanceRequete(request)


        ' Removes model buttons whose model no longer exists for the same user and region user.
        request = "DELETE from MODELE_BOUTON where Code_modele not in (select Code_modele from MODELE "
        request += " where MODELE_BOUTON.Code_modele = MODELE.Code_modele"
        request += " and MODELE_BOUTON.Code_region_user = " & " MODELE.Code_region_user"
        request += " and MODELE_BOUTON.Code_user = " & " MODELE.Code_user"
        request += ")"
        myBaseConnector.LanceRequete(request)

        'Valider Origine produit
        request = "UPDATE PRODUIT set Origine = 'T', Statut = " & 2 & " where (Code_produit_orig is null or Code_entite_orig is null) and Origine <> 'ME' " & " and Origine <> 'MC'" & " and Origine <> 'T'" & " and Statut <> " & 3
        ' Products lacking a source link, whose origin is not ME, MC or T, get origin T. This must
        ' run before the next statement, which then clears the source links and the Regional flag
        ' of every T product.
        myBaseConnector.LanceRequete(request)

        request = "UPDATE PRODUIT set Code_produit_orig = null, Code_entite_orig = null, Regional = 0 where Origine = 'T'" & " and Statut <> " & 3
        myBaseConnector.LanceRequete(request)

        ' NULL breeder codes become 0 without a Statut change; the NULL brand fix on the next line
        ' does set Statut 2.
        request = "UPDATE produit set code_eleveur = 0 where code_eleveur is null" & " and Statut <> " & 3
        myBaseConnector.LanceRequete(request)
        request = "UPDATE produit set code_marque = 0, statut = 2 where code_marque is null" & " and Statut <> " & 3
        myBaseConnector.LanceRequete(request)

        ' Creation dates are filled in two steps. First they are copied from Date_modif. Rows
        ' still NULL, which have no modification date either, then get today's date as yyyy/MM/dd
        ' with Statut 2.
        Dim requete2 As String = "UPDATE PRODUIT set Date_creation = Date_modif where Date_creation is null and Statut <> " & 3
        myBaseConnector.LanceRequete(requete2)

        requete2 = "UPDATE PRODUIT set Date_creation = '" & Format(Date.Now, "yyyy/MM/dd") & "',statut = 2 where Date_creation is null and Statut <> " & 3
        myBaseConnector.LanceRequete(requete2)

        ' The Regional flag is cleared on products whose origin is not R.
        request = "UPDATE PRODUIT set Regional = 0, statut = " & 2 & " where Origine <> 'R' and Regional = 1 and Statut <> " & 3
        myBaseConnector.LanceRequete(request)

        request = "UPDATE PRODUIT_REGIONAL set Obsolete = 0, statut = " & 2 & " where Obsolete is null"
        myBaseConnector.LanceRequete(request)

        'Suppression des liens production eleveur si production supprimée
        request = "delete from production_eleveur where code_production in (select code_production from production " & " where production.obsolete = 1)"
        ' Breeder links to productions flagged obsolete are deleted.
        myBaseConnector.LanceRequete(request)

        ' Errors from this update are swallowed without any logging.
        Try
            request = "UPDATE NIVEAU_CI_ROBOT_CALCUL set code_etape_calcul = 11 where code_etape_calcul = " & 0
            myBaseConnector.LanceRequete(request)
        Catch ex As Exception

        End Try


        ' Indicator 15 rows with a negative y are set to y = 180 and marked Statut 2.
        request = "UPDATE INDICATEUR_PRODUCTION set y = 180, statut = " & 2 & " where Code_indicateur = " & 15 & " and y < 0"
        myBaseConnector.LanceRequete(request)

        ' The order below matters: publication checks, then the pending query file, then the base
        ' is reopened before automatic archiving of products and then calculations.
        PUBLICATION_CDC_OPTIMISATION.VerificationTables()

        RecupererRequeteFTP()

        'Archivage automatique
        GestionBase.OpenBaseSandifeed(False)

        ArchivageProduitsAutomatique()
        ArchivageCalculsAutomatique()

        'chargement des formules du fichier Excel "ModeDEmploiAImporter.txt"
        If System.IO.File.Exists(REP_BUREAU & "/" & "ModeDEmploiAImporter.txt") And DEVELOPPEUR Then


            Dim BDFORMULE As List(Of EvremexFormuleNutriment) = (From source In db.EvremexFormuleNutriment Select source).ToList

            ' The formula import only runs when the formula-nutrient table is empty, so it loads
            ' once per base. It clears the mode-of-use and formula-nutrient tables before reading.
            If BDFORMULE.Count = 0 Then

                Using sr As New System.IO.StreamReader(REP_BUREAU & "/" & "ModeDEmploiAImporter.txt")
                myBaseConnector.LanceRequete("delete from evremex_mode_emploi ")
                myBaseConnector.LanceRequete("delete from evremex_formule_nutriment ")

                Dim ligneTitre As String
                ' The header row supplies the keys. Columns 3 to 22 carry nutrient codes. Columns
                ' 23 to 25 carry code_atelier values whose "A" is stripped before insert.
                ligneTitre = sr.ReadLine()

                Dim tabTitre() As String
                tabTitre = ligneTitre.Split(vbTab)

                Dim ligneCourante As String
                Dim tabLigneCourante() As String

                Dim formuleCourante As EvremexFormule

                Do While Not sr.EndOfStream

                    Dim nouvelleFormule As New EvremexFormule

                    ligneCourante = sr.ReadLine() 'lecture de la ligne courante
                    tabLigneCourante = ligneCourante.Split(vbTab) ' creation du tableau

                    ' Each data line needs at least 26 tab-separated fields: base code, formula,
                    ' presentation, 20 nutrient values and 3 mode values. A shorter line or a
                    ' non-numeric base code throws out of VerificationTables.
                    Dim codeevremexbase = Integer.Parse(tabLigneCourante(0)) 'code variable C9 ou C3
                    nouvelleFormule.Formule = tabLigneCourante(1) ' code variable MP-C9

                    Dim piste As Char = nouvelleFormule.Formule.Chars(0)
                    Dim centrale As Char = nouvelleFormule.Formule.Chars(1)
                    Dim suiveuse As Char = nouvelleFormule.Formule.Chars(2)
                    ' Only the first three characters of the formula are kept, joined by dashes,
                    ' so "ABCD" becomes "A-B-C". A formula shorter than three characters throws.
                    nouvelleFormule.Formule = piste & "-" & centrale & "-" & suiveuse

                    'insertion si elle n'existe pas
                    Dim evremexFormuleId As Integer? = (From evremex In db.EvremexFormule Where evremex.Formule = nouvelleFormule.Formule Select evremex.Code_evremex_formule).SingleOrDefault
                    ' A formula not yet in EvremexFormule gets a code from NewCode and is saved at
                    ' once. The inserts below, and later lines of the file with the same formula,
                    ' can then find it.
                    If IsNothing(evremexFormuleId) = True Or evremexFormuleId = 0 Then

                        'creation/insertion de la formule
                        formuleCourante = New EvremexFormule
                        formuleCourante.Formule = nouvelleFormule.Formule
                        formuleCourante.Code_evremex_formule = NewCode("EVREMEX_FORMULE")
                        evremexFormuleId = formuleCourante.Code_evremex_formule
                        formuleCourante.Statut = 1
                        db.EvremexFormule.InsertOnSubmit(formuleCourante)
                        db.SubmitChanges()

                    End If

                    ' Base 3 lines also create a tariff row, with the presentation from column 2
                    ' and a tariff of 0.
                    If codeevremexbase = 3 Then

                        Try
                            myBaseConnector.LanceRequete("insert into evremex_tarif 
                                (code_evremex_base, code_evremex_formule, code_evremex_presentation, tarif) values 
                                (" & codeevremexbase & ", " & evremexFormuleId & "," & tabLigneCourante(2) & ",0)")

                        Catch ex As Exception
                            MsgBox(ex.Message)
                        End Try

                    End If

                    For index = 3 To 22

                        ' Empty cells are skipped. Spaces inside a value are removed, so "1 250"
                        ' is inserted as 1250. A failed insert shows a message box and the import
                        ' carries on.
                        If Not tabLigneCourante(index) = "" Then

                            Try
                                myBaseConnector.LanceRequete("insert into evremex_formule_nutriment 
                                (code_evremex_base, code_evremex_formule, code_nutriment, valeur) values 
                                (" & codeevremexbase & ", " & evremexFormuleId & ", " & tabTitre(index) & ", " & Replace(tabLigneCourante(index), " ", "") & ")")

                            Catch ex As Exception
                                MsgBox(ex.Message)
                            End Try

                        End If
                    Next

                    For index = 23 To 25

                        ' Cells holding "-" are skipped as well as empty ones.
                        If Not tabLigneCourante(index) = "" And Not tabLigneCourante(index) = "-" Then
                            Try
                                myBaseConnector.LanceRequete("insert into evremex_mode_emploi 
                                (code_evremex_base, code_evremex_formule, code_atelier, valeur) values 
                                (" & codeevremexbase & ", " & evremexFormuleId & ", " & Replace(tabTitre(index), "A", "") & ", " & Replace(tabLigneCourante(index), " ", "") & ")")

                            Catch ex As Exception
                                MsgBox(ex.Message)
                            End Try

                        End If
                    Next
                Loop

                End Using
            End If
        End If

        'chargement des tarifs
        If System.IO.File.Exists(REP_BUREAU & "/" & "Tarif Obdabex Ruminants EVREMEX 09 2019 DEVELOP.txt") And DEVELOPPEUR Then

            ' Runs only in developer mode when the tariff file is on the desktop. Both tariff
            ' tables are emptied before reading, so the file's contents replace them entirely.
            Using sr As New System.IO.StreamReader(REP_BUREAU & "/" & "Tarif Obdabex Ruminants EVREMEX 09 2019 .txt")
            myBaseConnector.LanceRequete("delete from evremex_tarif ")
            myBaseConnector.LanceRequete("delete from evremex_tarif_regional ")

            Dim ligneTitre As String
            ligneTitre = sr.ReadLine()

            Dim tabTitre() As String
            tabTitre = ligneTitre.Split(vbTab)

            Dim ligneCourante As String
            Dim tabLigneCourante() As String

            Do While Not sr.EndOfStream

                Dim nouvelleFormule As New EvremexFormule

                ligneCourante = sr.ReadLine() 'lecture de la ligne courante
                tabLigneCourante = ligneCourante.Split(vbTab) ' creation du tableau

                Dim codeevremexbase = Integer.Parse(tabLigneCourante(0))
                nouvelleFormule.Formule = tabLigneCourante(1)

                Dim piste As Char = nouvelleFormule.Formule.Chars(0)
                Dim centrale As Char = nouvelleFormule.Formule.Chars(1)
                Dim suiveuse As Char = nouvelleFormule.Formule.Chars(2)
                nouvelleFormule.Formule = piste & "-" & centrale & "-" & suiveuse

                ' The presentation, tariff, transport and weight columns are parsed before the
                ' Try. A malformed value there throws out of VerificationTables instead of showing
                ' a message box.
                Dim codeevremexpresentation = Integer.Parse(tabLigneCourante(2))

                Dim tarifsansTVA = Integer.Parse(tabLigneCourante(3))

                Dim transportCout = Single.Parse(tabLigneCourante(4))
                Dim poids = Single.Parse(tabLigneCourante(5))

                'insertion si elle n'existe pas
                Dim evremexFormuleId As Integer? = (From evremex In db.EvremexFormule Where evremex.Formule = nouvelleFormule.Formule Select evremex.Code_evremex_formule).SingleOrDefault

                Try
                    ' Transport cost is rounded to a whole number before use.
                    transportCout = Math.Round(transportCout, 0)

                    'creation et/ou mise à jour du tarif
                    myBaseConnector.LanceRequete("insert into evremex_tarif 
                                (code_evremex_base, code_evremex_formule, code_evremex_presentation, tarif) values 
                                (" & codeevremexbase & ", " & evremexFormuleId & "," & codeevremexpresentation & ", " & 0 & ")")

                    ' Regions 0 and 7 each get a regional tariff equal to the rounded transport
                    ' cost plus the weight. + binds tighter than &, so the sum is computed before
                    ' it is pasted into the SQL: 12.6 and 3 give 13 + 3 = 16.
                    For Each codeRegion In {0, 7}
                        'creation et/ou mise à jour du tarif regional
                        myBaseConnector.LanceRequete("insert into evremex_tarif_regional 
                                (code_evremex_base, code_evremex_formule, code_evremex_presentation, code_region,tarif) values 
                                (" & codeevremexbase & ", " & evremexFormuleId & "," & codeevremexpresentation & ", " & codeRegion & "," & transportCout + poids & ")")
                    Next

                Catch ex As Exception
                    ' A failed line shows a message box and the next line is read.
                    MsgBox(ex.Message)
                End Try

            Loop

            End Using

        End If

    End Sub

    ''' <summary>
    ''' Only in administrator, developer or test sessions, rebuilds every technician's Login as the
    ''' lower-cased result of TechnicienModel.NettoyerTexte on NomPrenom. Everything is saved in one
    ''' SubmitChanges. A failed save is only logged, and the changes stay pending in db.
    ''' </summary>
    Public Sub ValiderTechniciens()
        Dim listeTechniciens As List(Of Technicien)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        If ADMINISTRATEUR Or DEVELOPPEUR Or VERSION_TEST Then
            'vérifie les tables système pour corrections

            listeTechniciens = (From source In db.Technicien Select source).ToList
            For Each monTechnicien In listeTechniciens
                monTechnicien.Login = LCase(TechnicienModel.NettoyerTexte(monTechnicien.NomPrenom))
            Next

            Try
                db.SubmitChanges()
            Catch ex As Exception
                EcritLog(ex.Message)
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Fetches the query file for this client from the shared server, then from the desktop, and
    ''' runs each one through LireFichierRequete.
    ''' </summary>
    Private Sub RecupererRequeteFTP()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim monFichier As String = "requeteSANDIFEED.txt"
        ' Removes any local copy left in the temp folder before downloading.
        If Dir(REP_TEMP & monFichier) <> "" Then
            Kill(REP_TEMP & monFichier)
        End If

        'Verification du repertoire commun
        Dim url As String = ControleURLAccessibleLecture()
        ' An empty URL means the shared folder could not be read, and the server step is skipped.
        If url <> "" Then 'on controle que l'URL existe

            'Recuperer le nom du client
            Dim monClient As String = LCase(Replace(NOM_TECHNICIEN_BASE, " ", ""))
            monClient = Replace(monClient, "~", "")

            Dim isOk As Boolean = LectureFichier("clients/" & monClient, monFichier, REP_TEMP, True)
            If isOk Then

                ' After execution the remote copy is erased, so the same file is not fetched again
                ' on the next run.
                LireFichierRequete(REP_TEMP & monFichier)

                'vider le repertoire du client
                EffaceFichierFTP(url & "/clients/" & monClient & "/", monFichier)
            End If
        End If

        'Verification du repertoire du bureau
        If Dir(REP_BUREAU & "/" & monFichier) <> "" Then
            ' A file dropped on the desktop is moved into the temp folder and executed the same
            ' way.
            File.Move(REP_BUREAU & "/" & monFichier, REP_TEMP & monFichier)
            LireFichierRequete(REP_TEMP & monFichier)
        End If


    End Sub

    ''' <summary>
    ''' Executes a text file line by line, each non-blank line being one SQL statement that is
    ''' logged before it runs. A line equal to "&lt;!DOCTYPE html&gt;" stops reading, which covers a
    ''' download that returned a web page instead of queries. A failing statement is logged and the
    ''' next line still runs. The file is deleted afterwards unless DEVELOPPEUR.
    ''' </summary>
    Private Sub LireFichierRequete(ByVal path As String)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim request As String = ""

        Try
            If Dir(path) <> "" Then
                'Determiner s'il y a des requetes
                'demarrer la lecture
                Using objReader As New System.IO.StreamReader(path)

                    Do While objReader.EndOfStream = False
                        request = objReader.ReadLine()
                        Try
                            If Trim(request) <> "" Then
                                If request = "<!DOCTYPE html>" Then
                                    EcritLog("Requete html")
                                    Exit Do
                                Else
                                    EcritLog("REQUETE : " & request)
                                    myBaseConnector.LanceRequete(request)
                                End If
                            End If

                        Catch ex As Exception
                            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
                        End Try
                    Loop
                End Using
            End If
            If Not DEVELOPPEUR Then File.Delete(path)
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Archives the current technician's products from the base region's settings.
    ''' Duree_modification and Duree_utilisation are month counts, and 0 turns that criterion off.
    ''' Codes found by SQL are reloaded through db and passed one by one to
    ''' ProduitViewModel.ArchiverProduitSQL.
    ''' </summary>
    Private Sub ArchivageProduitsAutomatique()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)


        Dim MonRegion As Region = RegionModel.GetElementByCode(CODE_REGION_BASE)
        'Archivage automatique
        If Not IsNothing(MonRegion) Then
            If MonRegion.Archivage_automatique Then
                Dim nbMois As Integer = Val(MonRegion.Duree_modification)
                Dim nbMoisUtilisation As Integer = Val(MonRegion.Duree_utilisation)
                Dim critere As String

                If nbMois > 0 Or nbMoisUtilisation > 0 Then
                    ' Cut-off dates are today minus the month counts, compared as yyyyMMdd text in
                    ' the SQL. For example, 6 months archives products whose date is more than six
                    ' months back.
                    Dim DateLimite As Date = Today.AddMonths(-nbMois)
                    Dim DateLimiteUtilisation As Date = Today.AddMonths(-nbMoisUtilisation)
                    Dim listeProduits As List(Of Produit)
                    Dim listeCodesProduits As List(Of Integer)

                    listeCodesProduits = New List(Of Integer)

                    critere = ""
                    ' Behind the date guard, a first pass archives every non-obsolete product of
                    ' origin T without a source link, whatever its dates.
                    If Date.Now() > New Date(2019, 1, 15) Then 'archiver les produits du technicien courant seul

                        critere = "Select Code_produit from PRODUIT where Code_user = " & CODE_TECHNICIEN_BASE & " and Code_region_user = " & CODE_REGION_BASE
                        critere += " and Obsolete = 0 and Origine = 'T' and Code_produit_orig is null"

                        If critere <> "" Then

                            For Each renreg In myBaseConnector.GetAllLignes(critere)
                                Try
                                    listeCodesProduits.Add(Val(renreg(0)))
                                Catch
                                End Try
                            Next


                            ' The reload uses the same user and region filters as the SQL, so only
                            ' the current technician's rows are archived.
                            listeProduits = (From source In db.Produit Where source.Code_user = CODE_TECHNICIEN_BASE And source.Code_region_user = CODE_REGION_BASE And listeCodesProduits.Contains(source.Code_produit) Select source).ToList()


                            For Each produit In listeProduits
                                ProduitViewModel.ArchiverProduitSQL(produit, True)
                            Next
                            listeCodesProduits = New List(Of Integer)
                            listeProduits = New List(Of Produit)
                        End If
                    End If
                    ' Three cases: modification age only, use age only, or both. With both set, a
                    ' product must be old on both counts. A zero or NULL date counts as old, and
                    ' products flagged Regional are excluded.
                    If nbMois > 0 And nbMoisUtilisation = 0 Then
                        critere = "Select Code_produit from PRODUIT where Code_user = " & CODE_TECHNICIEN_BASE & " and Code_region_user = " & CODE_REGION_BASE
                        critere += " and Obsolete = 0 and Regional = 0 and (Date_modif < '" & Format(DateLimite, "yyyyMMdd")
                        critere += "' or (Date_modif is null and (Date_creation < '" & Format(DateLimite, "yyyyMMdd") & "' or Date_creation is null or Date_creation = 0)) or Date_modif = 0)"
                    Else
                        If nbMoisUtilisation > 0 And nbMois = 0 Then
                            critere = "Select Code_produit from PRODUIT where Code_user = " & CODE_TECHNICIEN_BASE & " and Code_region_user = " & CODE_REGION_BASE
                            critere += " and Obsolete = 0 and Regional = 0 and (Date_derniere_utilisation < '" & Format(DateLimiteUtilisation, "yyyyMMdd")
                            critere += "' or Date_derniere_utilisation is null or Date_derniere_utilisation = 0)"
                        Else
                            critere = "Select Code_produit from PRODUIT where Code_user = " & CODE_TECHNICIEN_BASE & " and Code_region_user = " & CODE_REGION_BASE
                            critere += " and Obsolete = 0 and Regional = 0 and ((Date_modif < '" & Format(DateLimite, "yyyyMMdd")
                            critere += "' or (Date_modif is null and (Date_creation < '" & Format(DateLimite, "yyyyMMdd") & "' or Date_creation is null or Date_creation = 0))"
                            critere += " or Date_modif = 0) and (Date_derniere_utilisation < '" & Format(DateLimiteUtilisation, "yyyyMMdd")
                            critere += "' or Date_derniere_utilisation is null or Date_derniere_utilisation = 0))"
                        End If
                    End If

                    If critere <> "" Then

                        For Each renreg In myBaseConnector.GetAllLignes(critere)
                            Try
                                listeCodesProduits.Add(Val(renreg(0)))
                            Catch
                            End Try

                        Next
                        listeProduits = (From source In db.Produit Where source.Code_user = CODE_TECHNICIEN_BASE And source.Code_region_user = CODE_REGION_BASE And listeCodesProduits.Contains(source.Code_produit) Select source).ToList()

                        For Each produit In listeProduits
                            ProduitViewModel.ArchiverProduitSQL(produit, True)
                        Next
                    End If
                End If
            End If
        End If

        ' The base is reopened after archiving, whether or not anything was archived.
        GestionBase.OpenBaseSandifeed(False)

    End Sub

    ''' <summary>
    ''' Archives the current technician's calculations from the region's ration settings. Codes
    ''' found by SQL go through CalculRepository.GetListeCalculByCodes, and each calculation is
    ''' passed to CalculViewModel.ArchiverCalcul.
    ''' </summary>
    Private Sub ArchivageCalculsAutomatique()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)


        ' And binds before Or. Developer sessions always return here, and non-test sessions also
        ' return before the cutoff date.
        If VERSION_TEST = False And Date.Now() < New Date(2017, 11, 1) Or DEVELOPPEUR Then Exit Sub

        Dim MonRegion As Region = RegionModel.GetElementByCode(CODE_REGION_BASE)
        'Archivage automatique
        If Not IsNothing(MonRegion) Then
            If MonRegion.Archivage_automatique_ration Then
                Dim nbMois As Integer = Val(MonRegion.Duree_creation_ration)
                Dim nbMoisUtilisation As Integer = Val(MonRegion.Duree_utilisation_ration)
                Dim listeCalculs As List(Of Calcul)
                Dim listeCodesCalculs As List(Of Integer)
                Dim critere As String

                If nbMois > 0 Or nbMoisUtilisation > 0 Then
                    Dim DateLimiteCreation As Date = Today.AddMonths(-nbMois)
                    Dim DateLimiteUtilisation As Date = Today.AddMonths(-nbMoisUtilisation)

                    listeCodesCalculs = New List(Of Integer)
                    critere = ""
                    ' With both durations set, a calculation is archived when either date is old,
                    ' whereas products need both. A zero or NULL date counts as old.
                    If nbMois > 0 And nbMoisUtilisation = 0 Then
                        critere = "Select Code_calcul from Calcul where Code_user = " & CODE_TECHNICIEN_BASE & " and Code_region_user = " & CODE_REGION_BASE
                        critere += " and Archive = 0 and (Date_creation < '" & Format(DateLimiteCreation, "yyyyMMdd")
                        critere += "' or Date_creation is null or Date_creation = 0)"
                    Else
                        If nbMoisUtilisation > 0 And nbMois = 0 Then
                            critere = "Select Code_calcul from Calcul where Code_user = " & CODE_TECHNICIEN_BASE & " and Code_region_user = " & CODE_REGION_BASE
                            critere += " and Archive = 0 and (Date_derniere_utilisation < '" & Format(DateLimiteUtilisation, "yyyyMMdd")
                            critere += "' or Date_derniere_utilisation is null or Date_derniere_utilisation = 0)"
                        Else
                            critere = "Select Code_calcul from Calcul where Code_user = " & CODE_TECHNICIEN_BASE & " and Code_region_user = " & CODE_REGION_BASE
                            critere += " and Archive = 0 and ((Date_creation < '" & Format(DateLimiteCreation, "yyyyMMdd")
                            critere += "' or Date_creation is null or Date_creation = 0) or (Date_derniere_utilisation < '" & Format(DateLimiteUtilisation, "yyyyMMdd")
                            critere += "' or Date_derniere_utilisation is null or Date_derniere_utilisation = 0))"
                        End If
                    End If
                    If critere <> "" Then


                        For Each renreg In myBaseConnector.GetAllLignes(critere)

                            Try
                                listeCodesCalculs.Add(Val(renreg(0)))
                            Catch
                            End Try


                        Next

                        listeCalculs = CalculRepository.GetListeCalculByCodes(listeCodesCalculs)
                        For Each calcul In listeCalculs
                            CalculViewModel.ArchiverCalcul(calcul)
                        Next

                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Counts rows linked to the given breeders for one user. It checks calculations first, then
    ''' products (only when prod), then Epuisette, then ITK, and stops at the first nonzero count.
    ''' The result is that table's count, not a total: 0 calculations and 3 products return 3
    ''' without querying further.
    ''' </summary>
    Private Function RenvoieQuantiteTablesLies(codeUser As Integer, codeRegionUser As Integer, listeCodesEleveur As List(Of Integer), Optional prod As Boolean = True) As Integer
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim _unite As Integer

        _unite = db.Calcul.Where(Function(listeCal) listeCodesEleveur.Contains(listeCal.Code_eleveur) And listeCal.Code_user = codeUser And listeCal.Code_region_user = codeRegionUser).Count
        If _unite = 0 And prod Then
            _unite = db.Produit.Where(Function(listeCal) listeCodesEleveur.Contains(listeCal.Code_eleveur) And listeCal.Code_user = codeUser And listeCal.Code_region_user = codeRegionUser).Count
        End If
        If _unite = 0 Then
            _unite = db.Epuisette.Where(Function(listeCal) listeCodesEleveur.Contains(listeCal.Code_eleveur) And listeCal.Code_user = codeUser And listeCal.Code_region_user = codeRegionUser).Count
        End If
        If _unite = 0 Then
            _unite = db.ITK.Where(Function(listeCal) listeCodesEleveur.Contains(listeCal.Code_eleveur) And listeCal.Code_user = codeUser And listeCal.Code_region_user = codeRegionUser).Count
        End If
        Return _unite

    End Function

    ''' <summary>
    ''' Sets the symbols of currencies 1 and 2 to € and £ and marks them Statut 2. Missing
    ''' currencies are skipped, and a failed save discards the pending updates.
    ''' </summary>
    Public Sub CorrigerMonnaie()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Try
            Dim monnaieEuro As Monnaie = MonnaieViewModel.GetElementByCode(1)
            If Not IsNothing(monnaieEuro) Then
                monnaieEuro.Symbole = "€"
                monnaieEuro.Statut = 2
            End If
            Dim monnaieLivre As Monnaie = MonnaieViewModel.GetElementByCode(2)
            If Not IsNothing(monnaieLivre) Then
                monnaieLivre.Symbole = "£"
                monnaieLivre.Statut = 2
            End If

            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            DiscardUpdates()
        End Try
    End Sub

    ''' <summary>
    ''' Turns nutrients 72 and 71 into ratios over nutrient 11, in place. Each value is divided by
    ''' nutrient 11's value, the name becomes "&lt;name&gt;/&lt;name of 11&gt;", and the row is made
    ''' visible. Example: 11 = 200 and 72 = 50 gives 0.25. The same list is returned, so calling it
    ''' twice on one list divides again.
    ''' </summary>
    Public Function AjusteNutrimentsFractions(ByVal source As List(Of NutrimentCalcul)) As List(Of NutrimentCalcul)
        ' SingleOrDefault throws if a nutrient code appears twice in the list.
        Dim nut_glucides As NutrimentCalcul = (From nut As NutrimentCalcul In source Where nut.Code_nutriment = 11 Select nut).SingleOrDefault
        Dim nut_MG As NutrimentCalcul = (From nut As NutrimentCalcul In source Where nut.Code_nutriment = 71 Select nut).SingleOrDefault
        Dim nut_MP As NutrimentCalcul = (From nut As NutrimentCalcul In source Where nut.Code_nutriment = 72 Select nut).SingleOrDefault

        ' All three nutrients must be present and nutrient 11 must be nonzero; this guards the
        ' divisions below against division by zero.
        If Not IsNothing(nut_glucides) AndAlso Val(nut_glucides.Valeur) <> 0 And Not IsNothing(nut_MG) And Not IsNothing(nut_MP) Then
            nut_MP.NutrimentX.Nom = nut_MP.NutrimentX.NomTraduction & "/" & nut_glucides.NutrimentX.NomTraduction
            nut_MP.Valeur = Val(nut_MP.Valeur) / Val(nut_glucides.Valeur)
            nut_MP.Etat.Visible = Windows.Visibility.Visible


            nut_MG.NutrimentX.Nom = nut_MG.NutrimentX.NomTraduction & "/" & nut_glucides.NutrimentX.NomTraduction
            nut_MG.Valeur = Val(nut_MG.Valeur) / Val(nut_glucides.Valeur)
            nut_MG.Etat.Visible = Windows.Visibility.Visible
        End If

        Return source
    End Function

    ''' <summary>
    ''' Returns Nb_decimales of the matching line. No match falls off the end of the function and
    ''' returns 0, and so does an exception.
    ''' </summary>
    Public Function RenvoieNbDecimalesIndicateurEconomique(codeLigne As Integer, codeProduction As Integer, Optional phase As Integer = 0, Optional codePeriode As Integer = 0) As Integer
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Try
            Dim lig As LigneIndicateurEconomiqueProduction = RenvoieElementIndicateurEconomique(codeLigne, codeProduction, phase, codePeriode)
            If Not IsNothing(lig) Then
                Return lig.Nb_decimales
            End If
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Return 0
        End Try


    End Function

    ''' <summary>
    ''' Fetches one economic indicator line by line code, production and phase. The period filter
    ''' only applies when codePeriode is nonzero and phase is 0: phase 0 with period 4 filters on
    ''' period 4, while phase 2 with period 4 ignores the period. Several matches make
    ''' SingleOrDefault throw, which is logged and returns Nothing.
    ''' </summary>
    Public Function RenvoieElementIndicateurEconomique(codeLigne As Integer, codeProduction As Integer, Optional phase As Integer = 0, Optional codePeriode As Integer = 0) As LigneIndicateurEconomiqueProduction

        Try
            Dim retour As LigneIndicateurEconomiqueProduction

            If codePeriode = 0 Or phase <> 0 Then

                retour = db.LigneIndicateurEconomiqueProduction.Where(Function(lg) lg.Code_ligne_indicateur_economique = codeLigne And lg.Code_production = codeProduction And lg.Phase = phase).Select(Function(lg) lg).SingleOrDefault
            Else

                retour = db.LigneIndicateurEconomiqueProduction.Where(Function(lg) lg.Code_ligne_indicateur_economique = codeLigne And lg.Code_production = codeProduction And lg.Phase = phase And lg.Code_periode = codePeriode).Select(Function(lg) lg).SingleOrDefault
            End If

            Return retour
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Return Nothing
        End Try


    End Function

End Module
