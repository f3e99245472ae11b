' Translates interface text between French and other languages through a "traduction" database
' table, and applies those translations to WPF windows. Traduire does all lookups: it strips
' surrounding punctuation, queries the table through myTraductionConnector, then rewraps and
' recases the answer. TraduireForm walks a window's visual children and hands each one to
' TraduireField, which routes it by control type to a helper that passes its text to Traduire.
' Controls of the *Traduction kinds supply their own CodeSolution; other controls use Inexistant.
' Behaviour depends on shared application flags (ADMINISTRATEUR, DEVELOPPEUR, LANGUE_TXT,
' TRADUCTION_OUVERTE, ParcourirProjet), and developer sessions also write back to the table.
Imports System.Data.OleDb
Imports System.Data.Common
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports LansaTro.EnumsApplication

''' <summary>
''' Every member is Shared, so the class keeps no instance state and relies on application-wide
''' flags and the translation connection.
''' </summary>
Public Class GestionTraduction

#Region "Traduction"

    ''' <summary>
    ''' Passes the Sandifeed solution code instead of the Inexistant default, so the lookup targets
    ''' that solution's rows (plus generic code 0 rows) in the interface language, without forcing
    ''' or reverse lookup.
    ''' </summary>
    Public Shared Function TraduireSandifeed(ByVal texteInitial As String) As String
        Return Traduire(texteInitial, False, False, "", CodesApplicationJalvelio.Sandifeed)
    End Function

    ''' <summary>
    ''' Same as TraduireSandifeed, but looks up rows for the Icownic solution code.
    ''' </summary>
    Public Shared Function TraduireIcownic(ByVal texteInitial As String) As String
        Return Traduire(texteInitial, False, False, "", CodesApplicationJalvelio.Icownic)
    End Function

    ''' <summary>
    ''' Returns the translated text, rewrapped in the punctuation that was stripped and recased like
    ''' the input. It returns the input itself when nothing usable is found, when translation is
    ''' closed, or when an error occurs. onForce makes a French target still query the table, and
    ''' versFrançais reverses the lookup direction. quelleLangue is a language name from the LANGUE
    ''' code list; an empty value means the current interface language.
    ''' </summary>
    Public Shared Function Traduire(ByVal texteInitial As String, Optional ByVal onForce As Boolean = False, Optional ByVal versFrançais As Boolean = False, Optional ByVal quelleLangue As String = "", Optional ByVal codeSolution As CodesApplicationJalvelio = CodesApplicationJalvelio.Inexistant) As String
        Dim myTextFinal As String = texteInitial
        Dim debutCar, finCar, textTmp, tmp, mySymboleLangue, sql As String
        Dim result, traductionOK As String
        Dim car As Boolean
        Dim i, codeSolutionAutre As Integer
        Dim tmpCodeApplication, oldCodeSolution As CodesApplicationJalvelio
        Dim rdr As DbDataRecord
        Dim resultRequete As List(Of DbDataRecord)
        Dim Ligne As DbDataRecord

        '**********************
        '*** INITIATLISATION ***
        '**********************

        If ADMINISTRATEUR Or DEVELOPPEUR Then
            ' Administrators and developers always go through the table, even for a French target,
            ' which is what lets their sessions register and tag texts below.
            onForce = True
        End If

        result = ""
        traductionOK = ""

        '############### DEBUG ##############
        oldCodeSolution = codeSolution

        ' A negative code means no solution was given. Lookups then use the running application's
        ' code, rows that are inserted or retagged get Generique, and codeSolutionAutre names
        ' whichever of Icownic and Sandifeed is not running. When a non-negative code is passed,
        ' codeSolutionAutre stays 0 and oldCodeSolution is that same code.
        If CInt(codeSolution) < 0 Then
            codeSolution = GestionInterfaces.ApplicationJalveLio.Code_application
            oldCodeSolution = CodesApplicationJalvelio.Generique
            If codeSolution = CodesApplicationJalvelio.Icownic Then
                codeSolutionAutre = CodesApplicationJalvelio.Sandifeed
            Else
                codeSolutionAutre = CodesApplicationJalvelio.Icownic
            End If
        End If

        ' An explicit language name is turned into its numeric code through the LANGUE list, then
        ' into the symbol used as the column suffix in Texte_<symbol>.
        If quelleLangue = "" Then
            quelleLangue = LANGUE_TXT
            mySymboleLangue = LANGUE_ABBR
        Else
            mySymboleLangue = GestionDonnees.RenvoieSymboleLangue(CInt(Val(GestionDonnees.RenvoieCode(quelleLangue, "LANGUE", "", "", False, True))))
        End If

        ' Empty input, or Nothing, which VB compares equal to "", yields ""; the final blank check
        ' then returns the input itself.
        If myTextFinal = "" Then
            result = ""
        Else
            If TRADUCTION_OUVERTE Then
                ' A French target without forcing needs no lookup, because the table's key column
                ' is already French.
                If quelleLangue = "FRANCAIS" And onForce = False Then
                    result = texteInitial
                Else
                    tmp = ""
                    debutCar = ""
                    finCar = ""
                    '******************************************
                    '*** NETTOYAGE CAR DEBUT ET FIN DE TEXTE ***
                    '******************************************
                    '*** Gestion des espaces
                    textTmp = TraitementChaines.SansAccents(myTextFinal)

                    ' The lookup key is built from the accent-stripped text. Leading spaces,
                    ' commas, periods and ampersands move into debutCar. The i <= Len test is what
                    ' stops the loop on an all-punctuation string, because Mid past the end
                    ' returns "" and InStr reports a match for "".
                    i = 1
                    Do While InStr(" ,.&", Mid(textTmp, i, 1)) <> 0 And i <= Len(textTmp)
                        debutCar = debutCar + Mid(textTmp, i, 1)
                        i = i + 1
                    Loop

                    textTmp = Mid(textTmp, i)

                    If textTmp <> "" Then
                        ' Trailing spaces and ? ! , . : are peeled off from the right into finCar,
                        ' keeping their order. Example: "  Nom :" gives debutCar "  ", finCar " :"
                        ' and the key "Nom".
                        i = Len(textTmp)
                        car = True
                        Do While i > 0 And car = True
                            If InStr(" ?!,.:", Mid(textTmp, i, 1)) = 0 Then
                                car = False
                            Else
                                finCar = Mid(textTmp, i, 1) & finCar
                                i = i - 1
                            End If
                        Loop

                        textTmp = Left(textTmp, i)
                    End If

                    '******************
                    '*** NETTOYAGE  ***
                    '******************
                    '*** Gestion des guillemets
                    If Left(textTmp, 1) = """" And Right(textTmp, 1) = """" Then
                        ' One pair of enclosing quotes, then chevrons, then parentheses, is
                        ' removed in that order and added to the saved prefix and suffix. A pair
                        ' is only taken when it encloses the whole remaining text, so "(a) b"
                        ' keeps its parenthesis.
                        debutCar = debutCar & """"
                        finCar = """" & finCar
                        textTmp = Mid(textTmp, 2, Len(textTmp) - 2)

                    End If

                    '******************
                    '*** NETTOYAGE  ***
                    '******************
                    '*** Gestion des chevrons
                    If Left(textTmp, 1) = "<" And Right(textTmp, 1) = ">" Then
                        debutCar = debutCar & "<"
                        finCar = ">" & finCar
                        textTmp = Mid(textTmp, 2, Len(textTmp) - 2)

                    End If

                    '******************
                    '*** NETTOYAGE  ***
                    '******************
                    '*** Gestion des parenthèses
                    If Left(textTmp, 1) = "(" And Right(textTmp, 1) = ")" Then
                        debutCar = debutCar & "("
                        finCar = ")" & finCar
                        textTmp = Mid(textTmp, 2, Len(textTmp) - 2)

                    End If

                    '******************
                    '*** TRADUCTION ***
                    '******************

                    myTextFinal = textTmp
                    ' Any exception from here on, database errors included, makes the method
                    ' return the untouched input.
                    Try
                        If versFrançais = True Then
                            ' Reverse lookup: it matches the text in the target language column
                            ' and returns the French column. Both the given solution and generic
                            ' code 0 are accepted; ordering by Code_solution descending with top
                            ' (1) makes the higher code win when both exist.
                            sql = "Select top (1) Texte_fr, Code_solution from traduction where Texte_" & mySymboleLangue & " = '" & Replace(textTmp, "'", "''") & "' and (code_solution = " & codeSolution
                            sql = sql & " or Code_solution = 0) Order By Code_Solution desc"
                            resultRequete = myTraductionConnector.GetAllLignes(sql)
                            For Each Ligne In resultRequete
                                result = Ligne(0)
                            Next
                        Else
                            tmp = ""
                            ' Developers also match rows tagged for the other application, so
                            ' texts already stored there are found instead of being inserted
                            ' again.
                            If DEVELOPPEUR Then
                                tmp = " or Code_solution = " & codeSolutionAutre & " "
                            End If
                            sql = "Select top (1) Texte_fr, Texte_" & mySymboleLangue & ", Code_solution from traduction where Texte_fr = '" & Replace(myTextFinal, "'", "''") & "' and (code_solution = " & codeSolution
                            sql = sql & " or Code_solution = 0 " & tmp & ") Order By Code_Solution desc"

                            resultRequete = myTraductionConnector.GetAllLignes(sql)
                            ' tmpCodeApplication stays 0 when no row comes back.
                            tmpCodeApplication = 0


                            ' top (1) yields at most one row. A NULL column leaves its default, so
                            ' a row with no translation leaves result empty.
                            For Each rdr In resultRequete
                                If Not rdr.IsDBNull(0) Then
                                    traductionOK = rdr(0)
                                End If

                                If Not rdr.IsDBNull(1) Then
                                    result = rdr(1)
                                End If

                                If Not rdr.IsDBNull(2) Then
                                    tmpCodeApplication = rdr(2)
                                End If
                            Next

                            ' An empty traductionOK means no row came back, or the French key was
                            ' NULL, so the text counts as unknown.
                            If traductionOK = "" And myTextFinal <> "" Then
                                ' Prefix and suffix are cleared because result falls back to
                                ' texteInitial, which already contains them.
                                debutCar = ""
                                finCar = ""

                                ' Texts containing XX in any case, and numeric texts, are never
                                ' registered.
                                If myTextFinal.ToUpper.Contains("XX") OrElse IsNumeric(myTextFinal) Then
                                    result = texteInitial
                                Else
                                    '############### DEBUG ##############
                                    If LANGUE_TXT = "FRANCAIS" Then
                                        ' Registration depends on the interface language, not on
                                        ' the target. The new French key is stored with
                                        ' oldCodeSolution and no translation, so later sessions
                                        ' find it.
                                        sql = "Insert into traduction (Texte_fr,Code_solution) values ('" & Replace(myTextFinal, "'", "''") & "'," & oldCodeSolution & ")"
                                        myTraductionConnector.LanceRequete(sql)
                                    End If
                                    result = texteInitial

                                End If
                            Else
                                ' For a French target, the found row only serves for tagging and
                                ' the original text is returned. For other targets, an empty
                                ' translation falls back to the cleaned key, accent-stripped and
                                ' without its punctuation, which is rewrapped below.
                                Select Case quelleLangue
                                    Case "FRANCAIS"
                                        result = texteInitial

                                    Case Else
                                        If result = "" Then
                                            result = myTextFinal
                                        End If
                                End Select

                                ' In a developer session, every row with this French text is
                                ' retagged to oldCodeSolution when the matched row carries another
                                ' code. Example: with no solution given, a text found under
                                ' Icownic becomes Generique. Failures are only logged, so the
                                ' translation still returns.
                                If DEVELOPPEUR AndAlso tmpCodeApplication <> oldCodeSolution Then
                                    GestionApplication.EcritLog(oldCodeSolution & " " & myTextFinal)
                                    Try
                                        sql = "update traduction set code_solution = " & oldCodeSolution & " where texte_fr = '" & Replace(myTextFinal, "'", "''") & "'"
                                        myTraductionConnector.LanceRequete(sql)
                                    Catch ex As Exception
                                        GestionApplication.EcritLog(ex.ToString)
                                    End Try

                                End If
                            End If

                            ' Runs whether or not a row was found and marks the text as used;
                            ' right after an insert, this also marks the new row.
                            If DEVELOPPEUR Then
                                GestionApplication.EcritLog(oldCodeSolution & " " & myTextFinal)
                                sql = "update traduction set Utilise = 1 where texte_fr = '" & Replace(myTextFinal, "'", "''") & "'"
                                myTraductionConnector.LanceRequete(sql)
                            End If
                        End If

                        ' French-target results are left as they are; all other results are
                        ' rewrapped and recased to match the input.
                        Select Case quelleLangue
                            Case "FRANCAIS"

                            Case Else
                                ' An empty result is not wrapped, so the final blank check can
                                ' still substitute the input.
                                If result <> "" Then result = debutCar & result & finCar
                                ' All-lowercase input forces lowercase, and all-uppercase input
                                ' forces uppercase. Input with a capital first letter and the rest
                                ' lowercase gives the result that same shape; any other mix keeps
                                ' the stored casing. Example: "ENREGISTRER" with stored "Save"
                                ' returns "SAVE". Input without letters counts as lowercase.
                                If LCase(texteInitial) = texteInitial Then
                                    ' Texte en minuscules
                                    result = LCase(result)

                                Else
                                    If UCase(texteInitial) = texteInitial Then
                                        ' Texte en Majuscules
                                        result = UCase(result)

                                    Else
                                        ' Texte avec Majuscules
                                        tmp = LCase(texteInitial)
                                        ' Builds the capitalised form of the input so it can be
                                        ' compared with the input itself.
                                        If Len(tmp) > 0 Then Mid(tmp, 1, 1) = UCase(Left(tmp, 1))

                                        If tmp = texteInitial Then
                                            result = LCase(result)
                                            If Len(result) > 0 Then Mid(result, 1, 1) = UCase(Left(result, 1))
                                        End If

                                    End If
                                End If
                        End Select
                    Catch ex As Exception
                        ' On any failure during lookup or recasing, the caller gets its own text
                        ' back.
                        result = texteInitial
                    End Try
                End If
            Else
                ' With translation switched off, the input passes through unchanged.
                If texteInitial Is Nothing Then
                    result = ""
                Else
                    result = texteInitial
                End If
            End If
        End If

        ' A blank or whitespace-only result from any path is replaced by the input.
        If Trim(result) = "" Then
            result = texteInitial
        End If

        Return result

    End Function

    ''' <summary>
    ''' Sets the font according to which application is running, then sends every visual child found
    ''' under the form to TraduireField. form is late-bound, so it must expose FontFamily and Name.
    ''' </summary>
    Public Shared Sub TraduireForm(ByVal form As Object)
        Dim listeEnfant As List(Of Object)

        ' Nothing is done, not even the font change, while GestionInterfaces is not set.
        If Not IsNothing(GestionInterfaces) Then
            If GestionInterfaces.ApplicationJalveLio.Icownic Then
                form.FontFamily = New FontFamily("Calibri")
            Else
                form.FontFamily = New FontFamily("Segoe UI")
            End If


            ' Unlike Traduire, this only exempts developers, so an administrator on a French
            ' interface gets no translation pass here.
            If LANGUE_TXT = "FRANCAIS" And DEVELOPPEUR = False Then

            Else

                GestionApplication.EcritLog("Traduction de la forme " & form.Name)
                listeEnfant = GestionApplication.FindVisualChildren(form)
                For Each child In listeEnfant
                    TraduireField(child)
                Next


            End If
        End If
    End Sub

    ''' <summary>
    ''' Routes one control to the helper for its kind. The tests are independent Ifs, so a control
    ''' matching several types goes through each matching helper in turn. The tooltip is checked for
    ''' every control, and ParcourirProjet is passed as onForce throughout these helpers.
    ''' </summary>
    Private Shared Sub TraduireField(ByVal field As Object)

        If TypeOf (field) Is TextBlock Or TypeOf (field) Is TextBlockTraduction Then
            TraduireTextBlock(field)
        End If

        If TypeOf (field) Is CheckBox Or TypeOf (field) Is CheckBoxTraduction Then
            TraduireCheckBox(field)
        End If

        If TypeOf (field) Is RadioButton Or TypeOf (field) Is RadioButtonTraduction Then
            TraduireRadioButtion(field)
        End If

        If TypeOf (field) Is Button Or TypeOf (field) Is ButtonTraduction Then
            TraduireButton(field)
        End If

        If TypeOf (field) Is GroupBox Or TypeOf (field) Is GroupBoxTraduction Then
            TraduireGroupBox(field)
        End If

        If TypeOf (field) Is DataGrid Then
            TraduireDataGrid(field)
        End If

        If TypeOf (field) Is TabControl Then
            TraduireTabControl(field)
        End If

        ' Only the menu's direct items are visited here; the two ChangerMenuItem methods recurse
        ' into submenus.
        If TypeOf (field) Is Menu Then
            Dim menuControl As Menu = field
            For i = 0 To menuControl.Items.Count - 1
                ' MenuItemTraduction is tested first so its own CodeSolution is used.
                If TypeOf (menuControl.Items(i)) Is MenuItemTraduction Then
                    Dim item = CType(menuControl.Items(i), MenuItemTraduction)
                    ChangerMenuItemTraduction(item)
                ElseIf TypeOf (menuControl.Items(i)) Is MenuItem Then
                    Dim item = CType(menuControl.Items(i), MenuItem)
                    ChangerMenuItem(item)
                End If
            Next
        End If

        ' Controls of any type get a non-empty text tooltip translated, using their CodeSolution
        ' property when they have one.
        If GestionApplication.HasProperty(field, "ToolTip") Then
            ' Only plain string tooltips are translated; tooltip objects are left alone.
            If Not IsNothing(field.ToolTip) Then
                If TypeOf (field.ToolTip) Is String AndAlso field.ToolTip.ToString <> "" Then
                    If GestionApplication.HasProperty(field, "CodeSolution") Then
                        Dim codeSolution As EnumsApplication.CodesApplicationJalvelio = FunctionsApplication.GetPropertyValue(field, "CodeSolution")
                        field.ToolTip = Traduire(field.ToolTip, ParcourirProjet, False, "", codeSolution)
                    Else
                        field.ToolTip = Traduire(field.ToolTip, ParcourirProjet, False, "", CodesApplicationJalvelio.Inexistant)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The TextBlockTraduction variant is tested first and supplies its CodeSolution; a plain
    ''' TextBlock uses Inexistant. Empty text is skipped.
    ''' </summary>
    Private Shared Sub TraduireTextBlock(ByVal field As Object)

        If TypeOf (field) Is TextBlockTraduction Then
            Dim txtTraduction = CType(field, TextBlockTraduction)
            If txtTraduction.Text.ToString <> "" Then
                txtTraduction.Text = Traduire(txtTraduction.Text, ParcourirProjet, False, "", txtTraduction.CodeSolution)
            End If
        ElseIf TypeOf (field) Is TextBlock Then
            Dim txt = CType(field, TextBlock)
            If txt.Text.ToString <> "" Then
                txt.Text = Traduire(txt.Text, ParcourirProjet, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only string Content is translated; any other content is left unchanged.
    ''' </summary>
    Private Shared Sub TraduireCheckBox(ByVal field As Object)

        If TypeOf (field) Is CheckBoxTraduction Then
            Dim chkTraduction = CType(field, CheckBoxTraduction)
            If TypeOf (chkTraduction.Content) Is String Then
                chkTraduction.Content = Traduire(chkTraduction.Content, ParcourirProjet, False, "", chkTraduction.CodeSolution)
            End If
        Else
            If TypeOf (field) Is CheckBox Then
                Dim chk = CType(field, CheckBox)
                If TypeOf (chk.Content) Is String Then
                    chk.Content = Traduire(chk.Content, ParcourirProjet, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as the check box: string Content only, with the RadioButtonTraduction variant
    ''' tested first for its CodeSolution.
    ''' </summary>
    Private Shared Sub TraduireRadioButtion(ByVal field As Object)

        If TypeOf (field) Is RadioButtonTraduction Then
            Dim rdbTraduction = CType(field, RadioButtonTraduction)
            If TypeOf (rdbTraduction.Content) Is String Then
                rdbTraduction.Content = Traduire(rdbTraduction.Content, ParcourirProjet, False, "", rdbTraduction.CodeSolution)
            End If
        Else
            If TypeOf (field) Is RadioButton Then
                Dim rdb = CType(field, RadioButton)
                If TypeOf (rdb.Content) Is String Then
                    rdb.Content = Traduire(rdb.Content, ParcourirProjet, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same pattern for buttons: the ButtonTraduction variant supplies its CodeSolution, and
    ''' non-string content is left alone.
    ''' </summary>
    Private Shared Sub TraduireButton(ByVal field As Object)

        If TypeOf (field) Is ButtonTraduction Then
            Dim bTraduction = CType(field, ButtonTraduction)


            If TypeOf (bTraduction.Content) Is String Then
                bTraduction.Content = Traduire(bTraduction.Content, ParcourirProjet, False, "", bTraduction.CodeSolution)
            End If
        Else
            If TypeOf (field) Is Button Then
                Dim b = CType(field, Button)
                If TypeOf (b.Content) Is String Then
                    b.Content = Traduire(b.Content, ParcourirProjet, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Translates the group box Header only when it is a string, using GroupBoxTraduction's
    ''' CodeSolution when present.
    ''' </summary>
    Private Shared Sub TraduireGroupBox(ByVal field As Object)

        If TypeOf (field) Is GroupBoxTraduction Then
            Dim g = CType(field, GroupBoxTraduction)
            If TypeOf (g.Header) Is String Then
                g.Header = Traduire(g.Header, ParcourirProjet, False, "", g.CodeSolution)
            End If
        Else
            If TypeOf (field) Is GroupBox Then
                Dim grp = CType(field, GroupBox)
                If TypeOf (grp.Header) Is String Then
                    grp.Header = Traduire(grp.Header, ParcourirProjet, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each column header uses the column's CodeSolution when the column has that property. A
    ''' non-string header is searched for visual children, each sent back through TraduireField, so
    ''' text inside templated headers is translated too.
    ''' </summary>
    Private Shared Sub TraduireDataGrid(ByVal field As DataGrid)
        For Each column As DataGridColumn In field.Columns
            If GestionApplication.HasProperty(column, "CodeSolution") Then
                Dim codeSolution As EnumsApplication.CodesApplicationJalvelio = FunctionsApplication.GetPropertyValue(column, "CodeSolution")
                If TypeOf (column.Header) Is String Then
                    column.Header = Traduire(column.Header, ParcourirProjet, False, "", codeSolution)
                Else
                    Dim ChildList = GestionApplication.FindVisualChildren(column.Header)
                    For Each child In ChildList
                        TraduireField(child)
                    Next

                End If

            Else
                If TypeOf (column.Header) Is String Then
                    column.Header = Traduire(column.Header, ParcourirProjet, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant)
                Else
                    Dim ChildList = GestionApplication.FindVisualChildren(column.Header)
                    For Each child In ChildList
                        TraduireField(child)
                    Next

                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only tab headers that are strings are translated; TabItemTraduction is tested first so its
    ''' CodeSolution applies.
    ''' </summary>
    Private Shared Sub TraduireTabControl(ByVal field As Object)
        For i = 0 To CType(field, TabControl).Items.Count - 1
            If TypeOf (CType(field, TabControl).Items(i)) Is TabItemTraduction Then
                Dim item = CType(CType(field, TabControl).Items(i), TabItemTraduction)
                If TypeOf (item.Header) Is String Then item.Header = Traduire(item.Header, ParcourirProjet, False, "", item.CodeSolution)
            ElseIf TypeOf (CType(field, TabControl).Items(i)) Is TabItem Then
                Dim item As TabItem
                item = CType(CType(field, TabControl).Items(i), TabItem)
                If TypeOf (item.Header) Is String Then item.Header = Traduire(item.Header, ParcourirProjet, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Children are translated first, depth-first, then the item's own header with Inexistant. This
    ''' method and ChangerMenuItemTraduction call each other, so mixed menu trees are fully covered.
    ''' </summary>
    Public Shared Sub ChangerMenuItem(ByVal item As MenuItem)
        For i = 0 To item.Items.Count - 1
            If TypeOf (item.Items(i)) Is MenuItemTraduction Then
                Dim itemMtmp = CType(item.Items(i), MenuItemTraduction)
                ChangerMenuItemTraduction(itemMtmp)
            ElseIf TypeOf (item.Items(i)) Is MenuItem Then
                Dim itemTmp = CType(item.Items(i), MenuItem)
                ChangerMenuItem(itemTmp)
            End If
        Next

        item.Header = Traduire(item.Header, ParcourirProjet, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant)
    End Sub

    ''' <summary>
    ''' Same walk, but the item's own header is translated with the item's CodeSolution.
    ''' </summary>
    Public Shared Sub ChangerMenuItemTraduction(ByVal item As MenuItemTraduction)
        For i = 0 To item.Items.Count - 1
            If TypeOf (item.Items(i)) Is MenuItemTraduction Then
                Dim itemMtmp = CType(item.Items(i), MenuItemTraduction)
                ChangerMenuItemTraduction(itemMtmp)
            ElseIf TypeOf (item.Items(i)) Is MenuItem Then
                Dim itemTmp = CType(item.Items(i), MenuItem)
                ChangerMenuItem(itemTmp)
            End If
        Next

        item.Header = Traduire(item.Header, ParcourirProjet, False, "", item.CodeSolution)
    End Sub

#End Region


    ''' <summary>
    ''' Passes the Caltalin solution code, so the lookup targets that solution's rows plus generic
    ''' code 0.
    ''' </summary>
    Public Shared Function TraduireCaltalin(ByVal texteInitial As String) As String
        Return Traduire(texteInitial, False, False, "", EnumsApplication.CodesApplicationJalvelio.Caltalin)
    End Function

End Class
