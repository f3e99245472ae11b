Imports Microsoft.Win32
Imports System.Data.SqlServerCe
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports LansaTro.TraitementChaines
Imports LansaTro.Connexion

''' <summary>
''' Screen for editing the translations of one source and destination language pair in two grids.
''' Legend texts are texte_XX columns of the translation database. Parameter names are rows keyed by
''' Code, Nom_table, Langue, Marque and Nom_champ. BtnOKClick loads both grids and takes snapshots,
''' and saving and exporting compare the grids with those snapshots. Other buttons import a text or
''' Excel file, export the grids to files, and scan the project for texts passed to Traduire.
''' </summary>
Public Class TraductionApplication
#Region "Méthodes"
    ''' <summary>
    ''' Snapshot of the legend rows, taken by LireTraduction and refreshed after each save. Rows are
    ''' paired with the grid by index, and only the Traduction text of each pair is compared. It
    ''' decides both whether anything changed and which rows get an UPDATE.
    ''' </summary>
    Private ControleTraduction As List(Of StructureTraduction)
    ''' <summary>
    ''' Same snapshot for the parameter grid, set by LireTraductionParametres and refreshed at the
    ''' end of the parameter save. An empty Traduction here is what makes the save choose INSERT
    ''' rather than UPDATE or DELETE.
    ''' </summary>
    Private ControleTraductionParametres As List(Of StructureTraductionParametres)
    ''' <summary>
    ''' Symbole of the destination language, set in BtnOKClick. It is spliced into the column name
    ''' texte_&lt;symbole&gt; for legends, written as the Langue value of parameter rows, and used
    ''' in export headers and mail subjects. It stays Nothing until OK has been clicked once.
    ''' </summary>
    Dim ChampLangueDestination As String
    ''' <summary>
    ''' Symbole of the source language, set in BtnOKClick. In this class it is read only when a
    ''' failed parameter save looks up the source-language row of a conflicting term.
    ''' </summary>
    Dim ChampLangueSource As String

    ''' <summary>
    ''' Initialisation de la fenêtre
    ''' </summary>
    ''' <remarks></remarks>
    Sub New()
        ' Cet appel est requis par le concepteur.
        InitializeComponent()
        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        ucBandeauButtons.InitFermer()
        TraduireForm(Me)
        ' Fills both language combos and preselects the source one; BtnOKClick later reads the
        ' Symbole of both selections.
        ChargerListeLangues()

        ' The starting state is language selection: grids hidden, only the Completer import shown,
        ' combos and OK enabled. BtnOKClick switches to editing mode and BtnFermerClick switches
        ' back, each setting this same group of controls.
        tabcrtlTraduction.Visibility = Windows.Visibility.Collapsed
        ucBandeauButtons.btnCompleter.Visibility = Windows.Visibility.Visible
        ucBandeauButtons.btnExcel.Visibility = Windows.Visibility.Collapsed
        ucBandeauButtons.btnFichier.Visibility = Windows.Visibility.Collapsed
        ucBandeauButtons.CacherBtnEnregistrer()

        cboLangueDestination.IsEnabled = True
        cboLangueSource.IsEnabled = True
        btnOK.IsEnabled = True
        txtRecherche.Visibility = Windows.Visibility.Collapsed
        lblRechercher.Visibility = Windows.Visibility.Collapsed
        If Not DEVELOPPEUR Then ucBandeauButtons.btnParcourirProjet.Visibility = Windows.Visibility.Collapsed Else ucBandeauButtons.btnParcourirProjet.Visibility = Windows.Visibility.Visible

        ' The result is kept in the shared TRADUCTION_OUVERTE flag. When opening fails but the
        ' file exists, the constructor continues and the screen stays open.
        TRADUCTION_OUVERTE = OpenBaseTraduction(True)
        If Not TRADUCTION_OUVERTE Then
            ' Dir returns an empty string when no file matches, so this branch runs only when
            ' TRADUCTION.SDF is absent from REP_TRADUCTION.
            If Dir(REP_TRADUCTION & "/TRADUCTION.SDF") = "" Then
                MsgBox(TradSansBase("La base") & " TRADUCTION.SDF " & TradSansBase("n'existe pas !") & vbCr & TradSansBase("Contactez-nous pour savoir comment l'ajouter à votre application"), MsgBoxStyle.OkOnly, Nothing)
                ' Navigation waits for the Loaded event because a WPF page's NavigationService is
                ' only available once the page is hosted, which is not yet the case inside the
                ' constructor.
                AddHandler Loaded, Sub(s, ev) NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
                Exit Sub
            End If
        End If
    End Sub
    ''' <summary>
    ''' Validation des langues sources et destination
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BtnOKClick(sender As Object, e As Windows.RoutedEventArgs) Handles btnOK.Click
        EcritFunctionName(MethodInfo.GetCurrentMethod)
        Mouse.OverrideCursor = Cursors.Wait
        tabcrtlTraduction.Visibility = Windows.Visibility.Visible
        ' Both combos must have a selection here; only the source combo is preselected by
        ' ChargerListeLangues.
        Dim langueAbbrDestination As String = CType(cboLangueDestination.SelectedItem, Langue).Symbole
        Dim langueAbbrSource As String = CType(cboLangueSource.SelectedItem, Langue).Symbole
        ' The pair chosen now is kept in fields, so later saves, exports and error reports use it.
        ' The combos are locked below until Fermer unlocks them.
        ChampLangueDestination = langueAbbrDestination
        ChampLangueSource = langueAbbrSource
        txtHeaderParametresSource.Header = (CType(cboLangueSource.SelectedItem, Langue).Nom)
        txtHeaderParametresDestination.Header = (CType(cboLangueDestination.SelectedItem, Langue).Nom)
        txtLangueSource.Header = (CType(cboLangueSource.SelectedItem, Langue).Nom)
        txtLangueDestination.Header = (CType(cboLangueDestination.SelectedItem, Langue).Nom)
        ' The destination column must exist before LireTraduction selects texte_<destination>, so
        ' VerifierTableTraduction adds it when the language has never been used. For example, a
        ' first choice of EN adds texte_EN.
        VerifierTableTraduction(langueAbbrDestination)
        ' Each reader also replaces its snapshot field, so right after loading the grids and
        ' snapshots hold equal Traduction values and the save button stays hidden.
        dgTraductionLegendes.ItemsSource = LireTraduction(langueAbbrDestination, langueAbbrSource)
        dgTraductionParametres.ItemsSource = LireTraductionParametres(langueAbbrDestination, langueAbbrSource)
        ucBandeauButtons.btnCompleter.Visibility = Windows.Visibility.Collapsed
        ucBandeauButtons.btnExcel.Visibility = Windows.Visibility.Visible
        ucBandeauButtons.btnFichier.Visibility = Windows.Visibility.Visible
        txtRecherche.Visibility = Windows.Visibility.Visible
        lblRechercher.Visibility = Windows.Visibility.Visible
        ' Locking the language choice keeps ChampLangueSource and ChampLangueDestination
        ' consistent with the loaded rows; only BtnFermerClick unlocks it.
        cboLangueDestination.IsEnabled = False
        cboLangueSource.IsEnabled = False
        btnOK.IsEnabled = False
        Mouse.OverrideCursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Clic sur le bouton Fermer
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BtnFermerClick(sender As Object, e As Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' Closing takes two steps. In editing mode, the first click only returns to language
        ' selection, hiding the grids and the save button without writing anything. A click from
        ' language selection leaves the screen. Grid contents remain until the next OK reloads
        ' them.
        If tabcrtlTraduction.Visibility = Windows.Visibility.Visible Then
            ucBandeauButtons.btnCompleter.Visibility = Windows.Visibility.Visible
            ucBandeauButtons.btnExcel.Visibility = Windows.Visibility.Collapsed
            ucBandeauButtons.btnFichier.Visibility = Windows.Visibility.Collapsed
            cboLangueDestination.IsEnabled = True
            cboLangueSource.IsEnabled = True
            btnOK.IsEnabled = True
            ucBandeauButtons.CacherBtnEnregistrer()
            tabcrtlTraduction.Visibility = Windows.Visibility.Collapsed
            txtRecherche.Visibility = Windows.Visibility.Collapsed
            lblRechercher.Visibility = Windows.Visibility.Collapsed

            Exit Sub
        End If
        NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
    End Sub

    ''' <summary>
    ''' Writes grid edits back. Legend changes become UPDATEs on the translation database, and
    ''' parameter changes become INSERT, UPDATE or DELETE on the main database. Each snapshot is
    ''' then refreshed, so the next comparison starts from the saved state.
    ''' </summary>
    Private Sub BtnEnregistrerClick(sender As Object, e As Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        EcritFunctionName(MethodInfo.GetCurrentMethod)
        Mouse.OverrideCursor = Cursors.Wait

        Try
            ' The row loop runs only when the quick comparison finds a difference. Rows are then
            ' paired by position between the grid's Items and ControleTraduction, so both must
            ' keep the order in which LireTraduction built them.
            If Not EstControleTraductionEgal(CType(dgTraductionLegendes.ItemsSource, List(Of StructureTraduction)), ControleTraduction) Then
                For indice As Integer = 0 To dgTraductionLegendes.Items.Count - 1
                    Dim sql As String
                    Dim traduct As StructureTraduction = CType(dgTraductionLegendes.Items.Item(indice), StructureTraduction)
                    ' The trimmed value is written back into the grid item itself. A value that
                    ' differed from the snapshot only by surrounding spaces therefore compares
                    ' equal and is skipped.
                    traduct.Traduction = Trim(traduct.Traduction)
                    If traduct.Traduction <> ControleTraduction.Item(indice).Traduction Then
                        ' The key is texte_fr, so every row with that French text receives the new
                        ' translation. Quotes are doubled for the SQL literal: l'heure becomes
                        ' 'l''heure'.
                        sql = "Update Traduction set texte_" & ChampLangueDestination & " = '"


                        sql = sql & Trim(Replace(traduct.Traduction, "'", "''")) & "' where texte_fr = '" &
                                Replace(traduct.TexteFr, "'", "''") & "'"
                        ' Legend texts live in the translation database behind
                        ' myTraductionConnector, whereas the parameter rows below go through
                        ' myBaseConnector.
                        myTraductionConnector.LanceRequete(sql)
                    End If
                Next
                ' Refreshing the snapshot after the loop marks all legend edits as saved.
                ControleTraduction = CloneListe(CType(dgTraductionLegendes.ItemsSource, List(Of StructureTraduction)))
            End If

            ' Parameter rows are compared the same way, by position against
            ' ControleTraductionParametres.
            If Not EstControleTraductionParametresEgal(CType(dgTraductionParametres.ItemsSource, List(Of StructureTraductionParametres)), ControleTraductionParametres) Then
                For indice = 0 To dgTraductionParametres.Items.Count - 1
                    Dim traduct As StructureTraductionParametres = CType(dgTraductionParametres.Items.Item(indice), StructureTraductionParametres)
                    traduct.Traduction = Trim(traduct.Traduction)
                    If traduct.Traduction <> ControleTraductionParametres.Item(indice).Traduction Then
                        Dim sql As String
                        Try
                            sql = ""
                            ' The old and new texts choose the statement. Empty to non-empty
                            ' inserts a destination-language row, non-empty to non-empty updates
                            ' it, and non-empty to empty deletes it. Example: "" to "Red" inserts,
                            ' "Red" to "Rouge" updates, and "Rouge" to "" deletes.
                            If ControleTraductionParametres.Item(indice).Traduction = "" Then
                                If Trim(CType(dgTraductionParametres.Items.Item(indice), StructureTraductionParametres).Traduction) <> "" Then
                                    ' The new row copies Code, Nom_table, Marque and Nom_champ
                                    ' from the French entry and takes ChampLangueDestination as
                                    ' Langue. LireTraductionParametres therefore matches it to the
                                    ' same French term on the next load.
                                    sql = "Insert into Traduction(Code,Nom,Nom_table,Langue,Marque,Nom_champ) " &
                                          "values('" & Replace(CType(dgTraductionParametres.Items.Item(indice), StructureTraductionParametres).Code, "'", "''") & "','"
                                    sql = sql & Trim(Replace(CType(dgTraductionParametres.Items.Item(indice), StructureTraductionParametres).Traduction, "'", "''")) & "','" &
                                          Replace(CType(dgTraductionParametres.Items.Item(indice), StructureTraductionParametres).Nom_table, "'", "''") & "','" & ChampLangueDestination & "','"

                                    sql = sql & Replace(CType(dgTraductionParametres.Items.Item(indice), StructureTraductionParametres).Marque, "'", "''") & "','" &
                                          Replace(CType(dgTraductionParametres.Items.Item(indice), StructureTraductionParametres).Nom_champ, "'", "''") & "')"
                                End If
                            Else
                                If Trim(CType(dgTraductionParametres.Items.Item(indice), StructureTraductionParametres).Traduction <> "") Then
                                    ' Rows are identified by the five columns Code, Nom_table,
                                    ' Langue, Marque and Nom_champ. Langue is the destination
                                    ' symbol, so French and source-language rows are not touched.
                                    sql = "Update Traduction set Nom = '" & Trim(Replace(CType(dgTraductionParametres.Items.Item(indice), StructureTraductionParametres).Traduction, "'", "''"))

                                    sql = sql & "' where Code = '" & Replace(CType(dgTraductionParametres.Items.Item(indice), StructureTraductionParametres).Code, "'", "''")

                                    sql = sql & "' and Nom_table = '" & Replace(CType(dgTraductionParametres.Items.Item(indice), StructureTraductionParametres).Nom_table, "'", "''")

                                    sql = sql & "' and Langue = '" & ChampLangueDestination

                                    sql = sql & "' and Marque = '" & Replace(CType(dgTraductionParametres.Items.Item(indice), StructureTraductionParametres).Marque, "'", "''")

                                    sql = sql & "' and Nom_champ = '" & Replace(CType(dgTraductionParametres.Items.Item(indice), StructureTraductionParametres).Nom_champ, "'", "''") & "'"
                                Else
                                    ' Clearing a translation removes the destination row instead
                                    ' of storing an empty name. The term then loads again as
                                    ' untranslated, with Traduction left as Nothing.
                                    sql = "Delete from Traduction where " _
                                        & "Code = '" & Replace(CType(dgTraductionParametres.Items.Item(indice), StructureTraductionParametres).Code, "'", "''") _
                                        & "' and Nom_table = '" & Replace(CType(dgTraductionParametres.Items.Item(indice), StructureTraductionParametres).Nom_table, "'", "''") _
                                        & "' and Langue = '" & ChampLangueDestination _
                                        & "' and Marque = '" & Replace(CType(dgTraductionParametres.Items.Item(indice), StructureTraductionParametres).Marque, "'", "''") _
                                        & "' and Nom_champ = '" & Replace(CType(dgTraductionParametres.Items.Item(indice), StructureTraductionParametres).Nom_champ, "'", "''") & "'"

                                End If
                            End If
                            ' sql stays empty when no branch built a statement, for example when
                            ' the old value was empty and the new one is blank after trimming.
                            If sql <> "" Then
                                myBaseConnector.LanceRequete(sql)
                            End If
                        Catch ex As Exception
                            ' A failed statement is reported for its row and the loop goes on. The
                            ' handler looks for a destination-language row with the same name,
                            ' table, marque and champ but a different Code, meaning the expression
                            ' already translates another term. Rapport records whether that
                            ' explanation was shown instead of the raw error.
                            Dim Rapport As Boolean = False
                            ' SingleOrDefault gives Nothing when no row matches and throws when
                            ' several match. Such an exception leaves through the outer Catch,
                            ' which ends the whole save.
                            Dim newTraductionDB = (From trad In db.Traduction
                                            Where trad.Nom = CType(dgTraductionParametres.Items.Item(indice), StructureTraductionParametres).Traduction And
                                            trad.Nom_table = CType(dgTraductionParametres.Items.Item(indice), StructureTraductionParametres).Nom_table And
                                            trad.Langue = ChampLangueDestination And
                                            trad.Marque = CType(dgTraductionParametres.Items.Item(indice), StructureTraductionParametres).Marque And
                                            trad.Nom_champ = CType(dgTraductionParametres.Items.Item(indice), StructureTraductionParametres).Nom_champ
                                            Select trad).SingleOrDefault

                            If Not IsNothing(newTraductionDB) Then
                                If newTraductionDB.Code <> CType(dgTraductionParametres.Items.Item(indice), StructureTraductionParametres).Code Then
                                    ' The other term's source-language row is fetched only to
                                    ' confirm that the term exists before the conflict message is
                                    ' shown.
                                    Dim newTraductionSource = (From trad In db.Traduction
                                            Where trad.Code = newTraductionDB.Code And
                                            trad.Nom_table = CType(dgTraductionParametres.Items.Item(indice), StructureTraductionParametres).Nom_table And
                                            trad.Langue = ChampLangueSource And
                                            trad.Marque = CType(dgTraductionParametres.Items.Item(indice), StructureTraductionParametres).Marque And
                                            trad.Nom_champ = CType(dgTraductionParametres.Items.Item(indice), StructureTraductionParametres).Nom_champ
                                            Select trad).SingleOrDefault

                                    If Not IsNothing(newTraductionSource) Then
                                        MsgBox(newTraductionDB.Nom & vbCr & CType(dgTraductionParametres.Items.Item(indice), StructureTraductionParametres).NomSource & vbCr _
                                               & Traduire("Vous avez traduit ces deux termes avec la même expression ", False, False, "") & """" &
                                               CType(dgTraductionParametres.Items.Item(indice), StructureTraductionParametres).Traduction & """, " _
                                               & Traduire("impossible de traduire le deuxième terme !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                                        Rapport = True
                                    End If
                                End If
                            End If
                            ' When no conflicting term was found, the database's own error text is
                            ' shown.
                            If Not Rapport Then MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)

                            OpenBaseSandifeed(False)
                        End Try


                    End If
                Next
                ' The snapshot is refreshed even when some rows failed in the handler above. Those
                ' rows then no longer count as modified until the grid is edited again.
                ControleTraductionParametres = CloneListe(CType(dgTraductionParametres.ItemsSource, List(Of StructureTraductionParametres)))
            End If
        Catch ex As Exception
            ' Any error outside the per-row handler is logged, the cursor is restored, and the
            ' method leaves without the success message. The snapshot of the section that failed
            ' is not refreshed, so its edits still count as pending.
            Mouse.OverrideCursor = Cursors.Arrow
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
            Exit Sub
        End Try


        Mouse.OverrideCursor = Cursors.Arrow
        ' This confirmation appears whenever no exception reached the outer Catch, including saves
        ' where the per-row handler reported errors.
        MsgBox(Traduire("Changements enregistrés !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
        ucBandeauButtons.CacherBtnEnregistrer()
    End Sub

    ''' <summary>
    ''' Only the Traduction of each pair at the same index is compared. Two Nothing lists are equal,
    ''' exactly one Nothing is unequal, and different counts are unequal. Example: grid
    ''' "Exit","Save" against snapshot "Exit","Sauver" differs at index 1 and returns False.
    ''' controle is ByRef but never modified.
    ''' </summary>
    Function EstControleTraductionEgal(source As List(Of StructureTraduction), ByRef controle As List(Of StructureTraduction)) As Boolean
        EcritFunctionName(MethodInfo.GetCurrentMethod)
        If IsNothing(source) And Not IsNothing(controle) Then Return False
        If IsNothing(controle) And Not IsNothing(source) Then Return False
        If IsNothing(source) And IsNothing(controle) Then Return True
        If source.Count <> controle.Count Then Return False
        For i As Integer = 0 To source.Count - 1
            If source.Item(i).Traduction <> controle.Item(i).Traduction Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Same rules for parameter rows. VB string comparison treats Nothing as "", so a row whose
    ''' Traduction is still Nothing equals an empty snapshot value.
    ''' </summary>
    Function EstControleTraductionParametresEgal(source As List(Of StructureTraductionParametres), ByRef controle As List(Of StructureTraductionParametres)) As Boolean
        EcritFunctionName(MethodInfo.GetCurrentMethod)
        If IsNothing(source) And Not IsNothing(controle) Then Return False
        If IsNothing(controle) And Not IsNothing(source) Then Return False
        If IsNothing(source) And IsNothing(controle) Then Return True
        If source.Count <> controle.Count Then
            Return False
        End If
        For i As Integer = 0 To source.Count - 1
            If source.Item(i).Traduction <> controle.Item(i).Traduction Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Builds one entry per TRADUCTION row, reading three columns by position: 0 is the French
    ''' text, 1 the source text and 2 the destination text. Rows are ordered by the source column.
    ''' </summary>
    Function LireTraduction(langueAbbrDestination As String, langueAbbrSource As String) As List(Of StructureTraduction)
        EcritFunctionName(MethodInfo.GetCurrentMethod)
        Dim ListeStructureTraduction As New List(Of StructureTraduction)
        Dim ctx As String
        ' When the source is FR, the query would name texte_FR twice, so the first occurrence gets
        ' the alias texte_FR1. Values are read by position, so the alias changes nothing
        ' downstream. FR to EN gives: Select texte_FR as texte_FR1, texte_FR, texte_EN from
        ' TRADUCTION order by texte_FR.
        If UCase(langueAbbrSource) <> "FR" Then
            ctx = "Select texte_FR, "
        Else
            ctx = "Select  texte_FR as texte_FR1, "
        End If
        ctx = ctx & "texte_" & langueAbbrSource & ", texte_" & langueAbbrDestination & " from TRADUCTION order by texte_" & langueAbbrSource
        Dim tradLignes As IList = myTraductionConnector.GetAllLignes(ctx)
        Dim indice = 0
        For Each tradLigne In tradLignes
            Dim structTraderaction As New StructureTraduction
            indice += 1
            ' Numero counts from 1 in query order.
            structTraderaction.Numero = indice
            structTraderaction.TexteFr = CType(tradLigne.Item(0), String)
            ' Concatenating with "" turns a database null into an empty string, and an empty
            ' source text falls back to the French text. So "Quitter" with no English value shows
            ' "Quitter" as its source.
            structTraderaction.TexteSource = CType(tradLigne.Item(1) & "", String)
            If structTraderaction.TexteSource = "" Then
                structTraderaction.TexteSource = structTraderaction.TexteFr
            End If
            ' ToString on a database null gives an empty string, so Traduction is never Nothing
            ' for legend rows.
            structTraderaction.Traduction = tradLigne.Item(2).ToString
            ListeStructureTraduction.Add(structTraderaction)
        Next

        ' The snapshot is taken from the freshly built list before it is handed to the grid.
        ControleTraduction = CloneListe(ListeStructureTraduction)
        Return ListeStructureTraduction
    End Function

    ''' <summary>
    ''' Works in two passes. First, the FR rows define the list, one entry per row, ordered by
    ''' Nom_table, Nom and Marque. Then a second query for the source and destination languages
    ''' fills NomSource and Traduction on entries matched by Code, Marque, Nom_table and Nom_champ.
    ''' Rows without a French counterpart never appear.
    ''' </summary>
    Function LireTraductionParametres(langueAbbrDestination As String, langueAbbrSource As String) As List(Of StructureTraductionParametres)
        EcritFunctionName(MethodInfo.GetCurrentMethod)
        Dim ListeStructureTraduction As New List(Of StructureTraductionParametres)
        Dim ctx As String
        ctx = "Select * from TRADUCTION where Langue = 'FR' order by Nom_table,Nom,Marque"
        Dim tradLignes As IList = myBaseConnector.GetAllLignes(ctx)
        Dim indice = 0
        For Each tradLigne In tradLignes
            Dim structTraderaction As New StructureTraductionParametres
            indice += 1
            structTraderaction.Numero = indice
            structTraderaction.Code = tradLigne.Item("Code")
            structTraderaction.NomFr = tradLigne.Item("Nom")
            ' NomSource starts as the French name, so a term with no source-language row still
            ' shows a source text.
            structTraderaction.NomSource = tradLigne.Item("Nom")
            structTraderaction.Nom_champ = tradLigne.Item("Nom_champ")
            structTraderaction.Nom_table = tradLigne.Item("Nom_table")
            structTraderaction.Marque = tradLigne.Item("Marque")
            ListeStructureTraduction.Add(structTraderaction)
        Next
        ' When the source language is FR, the French rows come back here too and simply set
        ' NomSource to the same French name again.
        ctx = "Select * from TRADUCTION where Langue = '" & langueAbbrDestination & "' or Langue = '" & langueAbbrSource & "'"
        tradLignes = myBaseConnector.GetAllLignes(ctx)

        For Each tradLigne In tradLignes
            indice = 0
            Dim trouve As Boolean = False
            ' Linear search for the first entry with the same four key columns, so the cost grows
            ' with the product of both row counts.
            While Not trouve And indice < ListeStructureTraduction.Count

                If ListeStructureTraduction.Item(indice).Code = tradLigne.Item("Code") And
                    ListeStructureTraduction.Item(indice).Marque = tradLigne.Item("Marque") And
                    ListeStructureTraduction.Item(indice).Nom_table = tradLigne.Item("Nom_table") And
                    ListeStructureTraduction.Item(indice).Nom_champ = tradLigne.Item("Nom_champ") Then
                    trouve = True
                Else
                    indice = indice + 1
                End If

            End While
            If trouve Then
                ' Only the row's Langue is upper-cased, so a row counts as source only when
                ' langueAbbrSource is itself upper case. Every other matched row is taken as the
                ' destination text.
                If UCase(tradLigne.Item("Langue")) = langueAbbrSource Then
                    ' A blank source-language name keeps the French fallback set in the first
                    ' pass.
                    If tradLigne.Item("Nom") & "" <> "" Then
                        ListeStructureTraduction.Item(indice).NomSource = tradLigne.Item("Nom")

                    End If

                Else
                    ' Entries without a destination row keep Traduction as Nothing, which the
                    ' comparison and search code treat as empty.
                    ListeStructureTraduction.Item(indice).Traduction = tradLigne.Item("Nom") & ""

                End If
            End If
        Next
        ' The snapshot is taken after both passes, so it records the destination texts that the
        ' save compares against.
        ControleTraductionParametres = CloneListe(ListeStructureTraduction)
        Return ListeStructureTraduction
    End Function

    Sub ChargerListeLangues()
        EcritFunctionName(MethodInfo.GetCurrentMethod)
        Try
            ' The destination list leaves out the language with Code_langue 1, while the source
            ' list keeps every language and preselects that one.
            cboLangueDestination.ItemsSource = (From source In LangueViewModel.GetListeElements()
                                                Where source.Code_langue <> 1 Select source).ToList
            Dim listeLangues As List(Of Langue) = LangueViewModel.GetListeElements()
            ' The source list is kept in a variable so that SelectedItem comes from the same
            ' instance bound as ItemsSource, which lets the combo find it.
            cboLangueSource.ItemsSource = listeLangues

            cboLangueSource.SelectedItem = (From source In listeLangues Where source.Code_langue = 1 Select source).FirstOrDefault()

        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
            ' On failure, both combos are emptied and the error is logged.
            cboLangueDestination.ItemsSource = Nothing
            cboLangueSource.ItemsSource = Nothing
        End Try
    End Sub


    ''' <summary>
    ''' Returns True when either grid differs from its snapshot. CellEditEnding uses it to show or
    ''' hide the save button, and the export refuses to run while it is True.
    ''' </summary>
    Function ModificationsApportees() As Boolean
        EcritFunctionName(MethodInfo.GetCurrentMethod)
        If Not EstControleTraductionEgal(CType(dgTraductionLegendes.ItemsSource, List(Of StructureTraduction)), ControleTraduction) Then
            Return True
        End If
        If Not EstControleTraductionParametresEgal(CType(dgTraductionParametres.ItemsSource, List(Of StructureTraductionParametres)), ControleTraductionParametres) Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Imports a tab-separated text file or an Excel workbook. The first row fixes the format. A
    ''' second field named TEXTE_xx updates that legend column, keyed on texte_fr. A header
    ''' containing CODE updates or inserts parameter rows through db, keyed on five columns.
    ''' colonneExcel counts rows, not columns, and is 1 on the header.
    ''' </summary>
    Private Sub BtnCompleterClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnCompleterClick
        EcritFunctionName(MethodInfo.GetCurrentMethod)
        Dim Fichier As OpenFileDialog = New Microsoft.Win32.OpenFileDialog
        Dim ligneExcel As String, Terme As String, TermeSource As String
        Dim colonneExcel As Integer, IndiceSeparation As Integer
        Dim champ As String = ""
        ' xlApp is late-bound, so Excel is reached only through COM calls resolved at run time.
        Dim xlApp As Object = Nothing
        Dim newExcel As Integer, ExcelObjectOK As Boolean
        Dim quitExcel As Boolean, cancel As Boolean
        Dim indiceExcel As Integer
        Dim sql As String
        Dim ajout As Boolean = False
        Try

            Fichier.Filter = "Fichiers texte (*.txt *.xls *.xlsx)|*.txt;*.xls;*.xlsx"
            Fichier.FilterIndex = 0
            Fichier.Multiselect = False
            Fichier.Title = Traduire("Choisissez un fichier", False, False, "")
            Fichier.InitialDirectory = IO.Path.GetFullPath(REP_APPLI)

            ' The Num variables hold the position in LigneNomsChamps of each parameter column.
            ' They are set from the header row and stay 0 for any name the header lacks.
            Dim lignesAImporter As List(Of String)
            Dim LigneNomsChamps As New List(Of String)
            Dim NumCodeTable As Integer
            Dim NumTexteFrChamp As Integer
            Dim NumTableChamp As Integer
            Dim NumLangueChamp As Integer
            Dim NumMarqueChamp As Integer
            Dim NumNomChamp As Integer
            Dim NumNomTradChamp As Integer
            Dim trouveTable As Boolean = False

            If Fichier.ShowDialog Then
                If Fichier.CheckPathExists Then
                    If Fichier.CheckFileExists Then
                        ' Yes lets the legend import insert French texts not yet in the database;
                        ' existing texts are updated whatever the answer.
                        If MsgBox(Traduire("Voulez-vous ajouter de nouveaux termes ? ", False, False, ""), MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.Yes Then
                            ajout = True
                        End If
                        Mouse.OverrideCursor = Cursors.Wait

                        ' The translation database is reopened before reading. If it cannot be
                        ' opened, nothing is imported and only the cursor is reset.
                        TRADUCTION_OUVERTE = OpenBaseTraduction(True)
                        If TRADUCTION_OUVERTE Then
                            ' Only the last three characters decide: TXT goes to the text reader,
                            ' and any other extension, such as xls or xlsx, goes through Excel.
                            If UCase(Right(Fichier.FileName, 3)) = "TXT" Then
                                ' This uses the same Encoding.Default that BtnFichierClick uses
                                ' when writing TRADUC.TXT.
                                lignesAImporter = File.ReadLines(Fichier.FileName, Encoding.Default).ToList
                                colonneExcel = 1
                                For LigneTraduc = 0 To lignesAImporter.Count - 1
                                    Try

                                        LigneNomsChamps = New List(Of String)

                                        ligneExcel = lignesAImporter.Item(LigneTraduc)

                                        ligneExcel = Trim(ligneExcel)
                                        If Len(ligneExcel) > 0 Then

                                            ' Terme is the text before the first tab, and
                                            ' TermeSource is the second field.
                                            ' "Quitter<tab>Exit<tab>x" gives Terme "Quitter" and
                                            ' TermeSource "Exit". A line without a tab gives both
                                            ' the whole line, and two adjacent tabs give an empty
                                            ' TermeSource.
                                            IndiceSeparation = InStr(ligneExcel, vbTab)
                                            If IndiceSeparation = 0 Then
                                                Terme = ligneExcel
                                                TermeSource = ligneExcel
                                            Else
                                                Terme = Left(ligneExcel, IndiceSeparation - 1)
                                                ligneExcel = Mid(ligneExcel, IndiceSeparation + 1)
                                                IndiceSeparation = InStr(ligneExcel, vbTab)
                                                If IndiceSeparation = 0 Then
                                                    TermeSource = ligneExcel
                                                Else
                                                    If IndiceSeparation > 1 Then
                                                        TermeSource = Left(ligneExcel, IndiceSeparation - 1)
                                                    Else
                                                        TermeSource = ""
                                                    End If
                                                End If
                                            End If
                                            ' Both values lose their surrounding quotes in place,
                                            ' since the helper takes its argument ByRef.
                                            SupprimerGuillemets(Terme)
                                            SupprimerGuillemets(TermeSource)
                                            TermeSource = Trim(TermeSource)
                                            If colonneExcel = 1 Then 'Déterminer le type de fichier : ancien ou nouveau
                                                Select Case UCase(TermeSource)
                                                    Case "TEXTE_EN", "TEXTE_ES", "TEXTE_IT", "TEXTE_NL", "TEXTE_RU", "TEXTE_RS", "TEXTE_PL", "TEXTE_CZ", "TEXTE_TC", "TEXTE_GE", "TEXTE_SER", "TEXTE_HU"
                                                        'Ancien traduction_globale
                                                        champ = TermeSource
                                                        ' Mid from position 7 cuts the TEXTE_ prefix:
                                                        ' TEXTE_EN gives EN and TEXTE_SER gives SER. That
                                                        ' column is created if the table lacks it.
                                                        VerifierTableTraduction(Mid(TermeSource, 7))
                                                    Case Else
                                                        ligneExcel = lignesAImporter.Item(LigneTraduc)
                                                        ligneExcel = Trim(ligneExcel)
                                                        ' Any header line containing CODE anywhere is taken
                                                        ' as the parameter format. The raw line is split
                                                        ' again so the header names sit at the same
                                                        ' positions as the data fields.
                                                        If UCase(ligneExcel).Contains("CODE") Then
                                                            'Nouveau traduction_global
                                                            trouveTable = True
                                                            LigneNomsChamps.Add(Terme)
                                                            NumTexteFrChamp = 0
                                                            IndiceSeparation = InStr(ligneExcel, vbTab)
                                                            ligneExcel = Mid(ligneExcel, IndiceSeparation + 1)
                                                            ' Fields 1 to 6 after the first are read, and each
                                                            ' known name records its position. Any other name,
                                                            ' such as texte_EN, becomes the translation column,
                                                            ' with the last one winning. The exported header
                                                            ' texte_fr, Code, texte_EN, Nom_table, Langue,
                                                            ' Marque, Nom_champ gives Code 1, translation 2,
                                                            ' Nom_table 3, Langue 4, Marque 5, Nom_champ 6.
                                                            For indiceExcel = 1 To 6
                                                                IndiceSeparation = InStr(ligneExcel, vbTab)

                                                                If IndiceSeparation = 0 Then
                                                                    TermeSource = ligneExcel
                                                                Else
                                                                    TermeSource = Left(ligneExcel, IndiceSeparation - 1)
                                                                    ligneExcel = Mid(ligneExcel, IndiceSeparation + 1)
                                                                End If
                                                                LigneNomsChamps.Add(TermeSource)
                                                                Select Case UCase(TermeSource)
                                                                    Case "CODE"
                                                                        NumCodeTable = indiceExcel
                                                                    Case "NOM_TABLE"
                                                                        NumTableChamp = indiceExcel
                                                                    Case "NOM_CHAMP"
                                                                        NumNomChamp = indiceExcel
                                                                    Case "MARQUE"
                                                                        NumMarqueChamp = indiceExcel
                                                                    Case "LANGUE"
                                                                        NumLangueChamp = indiceExcel
                                                                    Case Else
                                                                        NumNomTradChamp = indiceExcel
                                                                End Select
                                                            Next
                                                        Else
                                                            ' The cursor is reset here because Exit Sub skips
                                                            ' the reset at the end of the method.
                                                            Mouse.OverrideCursor = Cursors.Arrow
                                                            MsgBox(Traduire("Ce fichier n'est pas un fichier de traduction !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                                                            Exit Sub
                                                        End If
                                                End Select

                                            Else
                                                If Terme <> "" Then
                                                    If Not trouveTable Then
                                                        ' For an old-format data row, the current value of
                                                        ' the chosen column is read for every row with this
                                                        ' French text.
                                                        sql = "Select " & champ & " from TRADUCTION where texte_fr = '" & Replace(Terme, "'", "''") & "' order by TEXTE_FR"
                                                        Dim TradLignes As IList = myTraductionConnector.GetAllLignes(sql)
                                                        Dim Trouve As Boolean = False
                                                        For Each TradLigne In TradLignes
                                                            Trouve = True
                                                            ' A translation is written only when it is
                                                            ' non-empty, differs from the French text, and
                                                            ' differs from the stored value ignoring case.
                                                            ' Stored "exit" with file value "Exit" leaves the
                                                            ' row unchanged. A file value "Quitter" for French
                                                            ' "Quitter" is skipped as untranslated.
                                                            If TermeSource <> Terme And UCase(TermeSource) <> UCase(TradLigne.Item(0).ToString) & "" And TermeSource <> "" Then
                                                                sql = "UPDATE TRADUCTION set " & champ & " = '" & Trim(Replace(TermeSource, "'", "''")) & "' where texte_fr = '" & Replace(Terme, "'", "''") & "'"
                                                                myTraductionConnector.LanceRequete(sql)
                                                            End If
                                                        Next

                                                        ' Unknown French texts are inserted only when the
                                                        ' user agreed. A line with no real translation
                                                        ' inserts an empty value in the language column.
                                                        If Not Trouve Then
                                                            If ajout Then
                                                                sql = "INSERT INTO TRADUCTION (texte_fr, " & champ & ") values ('" & Trim(Replace(Terme, "'", "''")) & "'"
                                                                If TermeSource <> Terme And TermeSource <> "" Then
                                                                    sql = sql & ",'" & Replace(TermeSource, "'", "''") & "')"
                                                                Else
                                                                    sql = sql & ",'')"
                                                                End If
                                                                myTraductionConnector.LanceRequete(sql)
                                                            End If
                                                        End If
                                                    Else
                                                        ' For a parameter data row, the raw line is split
                                                        ' into texte_fr plus six fields, at the positions
                                                        ' the header mapped. With fewer than seven fields,
                                                        ' the last one fills every remaining slot, because
                                                        ' ligneExcel stays unchanged once no tab remains:
                                                        ' "a<tab>b" gives a, b, b, b, b, b, b.
                                                        ligneExcel = lignesAImporter.Item(LigneTraduc)
                                                        ligneExcel = Trim(ligneExcel)

                                                        LigneNomsChamps.Add(Terme)
                                                        IndiceSeparation = InStr(ligneExcel, vbTab)
                                                        ligneExcel = Mid(ligneExcel, IndiceSeparation + 1)
                                                        For indiceExcel = 1 To 6
                                                            IndiceSeparation = InStr(ligneExcel, vbTab)

                                                            If IndiceSeparation = 0 Then
                                                                TermeSource = ligneExcel
                                                            Else
                                                                TermeSource = Left(ligneExcel, IndiceSeparation - 1)
                                                                ligneExcel = Mid(ligneExcel, IndiceSeparation + 1)
                                                            End If
                                                            LigneNomsChamps.Add(TermeSource)
                                                        Next
                                                        ' Rows with an empty translation are skipped, so an
                                                        ' import never blanks an existing name.
                                                        If LigneNomsChamps(NumNomTradChamp) <> "" Then

                                                            ' The row is looked up on the five key columns
                                                            ' exactly as the file gives them, including its own
                                                            ' Langue value.
                                                            Dim nouvelleTraduction = (From trad In db.Traduction
                                                                                  Where trad.Code = LigneNomsChamps(NumCodeTable) And
                                            trad.Nom_table = LigneNomsChamps(NumTableChamp) And
                                            trad.Langue = LigneNomsChamps(NumLangueChamp) And
                                            trad.Marque = LigneNomsChamps(NumMarqueChamp) And
                                            trad.Nom_champ = LigneNomsChamps(NumNomChamp)
                                                                                  Select trad).SingleOrDefault

                                                            If Not IsNothing(nouvelleTraduction) Then
                                                                nouvelleTraduction.Nom = LigneNomsChamps(NumNomTradChamp)
                                                            Else
                                                                Dim Nouvellem = New Traduction With {.Code = LigneNomsChamps(NumCodeTable),
                                                                                                 .Nom_table = LigneNomsChamps(NumTableChamp),
                                                                                                 .Langue = LigneNomsChamps(NumLangueChamp),
                                                                                                 .Marque = LigneNomsChamps(NumMarqueChamp),
                                                                                                 .Nom_champ = LigneNomsChamps(NumNomChamp),
                                                                                                 .Nom = LigneNomsChamps(NumNomTradChamp)}

                                                                db.Traduction.InsertOnSubmit(Nouvellem)
                                                            End If
                                                            ' In the text branch every matched row is submitted,
                                                            ' whether changed or not; the Excel branch submits
                                                            ' only when the name differs.
                                                            db.SubmitChanges()
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                        ' The counter advances on every line, including blank and
                                        ' failed ones, so the header must be the file's first
                                        ' line.
                                        colonneExcel = colonneExcel + 1
                                    Catch ex As Exception
                                        ' A failing line is logged, and the import continues with
                                        ' the next one.
                                        Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
                                    End Try
                                Next
                            Else
                                newExcel = 56
                                ExcelObjectOK = True
                                quitExcel = False
                                cancel = False

                                Try
                                    ' GetObject attaches to an Excel that is already running. Only
                                    ' when that fails is a new instance created, and quitExcel
                                    ' records that this instance must be quit afterwards.
                                    xlApp = GetObject(, "Excel.Application")
                                Catch exObtenir As Exception
                                    cancel = True
                                End Try
                                If cancel Then
                                    Try
                                        xlApp = CreateObject("Excel.Application")
                                        quitExcel = True
                                    Catch exCreer As Exception
                                        ' When Excel can be neither attached nor started, the
                                        ' import ends with the message further below.
                                        ExcelObjectOK = False
                                    End Try
                                End If
                                If ExcelObjectOK Then
                                    ' A workbook the user already has open is read as it is and left open.
                                    Dim dejaOuvert As Boolean = False
                                    Try
                                        ' Matching the workbook by full path, ignoring case, and
                                        ' activating it makes xlApp.Cells read that workbook.
                                        ' Workbooks.Open likewise makes a newly opened workbook
                                        ' active.
                                        For Each wb In xlApp.Workbooks
                                            If String.Equals(CStr(wb.FullName), Fichier.FileName, StringComparison.OrdinalIgnoreCase) Then
                                                wb.Activate()
                                                dejaOuvert = True
                                            End If
                                        Next wb
                                        If Not dejaOuvert Then xlApp.Workbooks.Open(Fichier.FileName)
                                    Catch exOuvrir As Exception
                                        ' An Excel started here is quit before the error is reported.
                                        If quitExcel Then
                                            xlApp.QUIT
                                            ReleaseObject(xlApp)
                                        End If
                                        ' The error passes on to the outer Catch, which logs it.
                                        Throw
                                    End Try
                                    ' xlApp.Cells addresses the active sheet. Cell A1 must read
                                    ' TEXTE_FR in any case, as BtnFichierClick writes it.
                                    ' Otherwise the workbook is closed without saving if it was
                                    ' opened here.
                                    If IsNothing(xlApp.Cells(1, 1).Value) OrElse UCase(xlApp.Cells(1, 1).Value.ToString) <> "TEXTE_FR" Then
                                        Mouse.OverrideCursor = Cursors.Arrow
                                        MsgBox(Traduire("Ce fichier n'est pas un fichier de traduction !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                                        If Not dejaOuvert Then xlApp.ActiveWorkbook.Close(False)
                                        If quitExcel Then
                                            xlApp.QUIT
                                            ReleaseObject(xlApp)
                                        End If

                                        Exit Sub
                                    End If
                                    colonneExcel = 1
                                    ' Each pass handles one row, and the loop ends after the first
                                    ' row whose column A is empty.
                                    Do While True
                                        Try
                                            LigneNomsChamps = New List(Of String)
                                            ' Column A holds the French text. Column B holds the
                                            ' translation, or on row 1 the format marker. Empty
                                            ' cells become "".
                                            If Not IsNothing(xlApp.Cells(colonneExcel, 1).Value) Then
                                                ligneExcel = xlApp.Cells(colonneExcel, 1).Value.ToString
                                            Else
                                                ligneExcel = ""
                                            End If
                                            If Not IsNothing(xlApp.Cells(colonneExcel, 2).Value) Then
                                                TermeSource = xlApp.Cells(colonneExcel, 2).Value.ToString
                                            Else
                                                TermeSource = ""
                                            End If

                                            SupprimerGuillemets(ligneExcel)
                                            SupprimerGuillemets(TermeSource)
                                            TermeSource = Trim(TermeSource)
                                            If colonneExcel = 1 Then 'Déterminer le type de fichier : ancien ou nouveau
                                                Select Case UCase(TermeSource)
                                                    Case "TEXTE_EN", "TEXTE_ES", "TEXTE_IT", "TEXTE_NL", "TEXTE_RU", "TEXTE_RS", "TEXTE_PL", "TEXTE_CZ", "TEXTE_TC", "TEXTE_GE", "TEXTE_SER", "TEXTE_HU"
                                                        'Ancien traduction_globale
                                                        champ = TermeSource
                                                        VerifierTableTraduction(Mid(TermeSource, 7))
                                                    Case Else
                                                        ' Unlike the text branch, only a B1 exactly equal to
                                                        ' CODE, in any case, selects the parameter format.
                                                        ' Columns B to G, numbered 1 to 6, are mapped the
                                                        ' same way, so an exported workbook gives Code 1,
                                                        ' translation 2, Nom_table 3, Langue 4, Marque 5,
                                                        ' Nom_champ 6.
                                                        If UCase(TermeSource) = "CODE" Then
                                                            'Nouveau traduction_global
                                                            trouveTable = True
                                                            LigneNomsChamps.Add(ligneExcel)
                                                            Dim ColLigneNom = 1
                                                            Do
                                                                ' Concatenating with "" turns an empty cell into an
                                                                ' empty string.
                                                                TermeSource = xlApp.Cells(colonneExcel, ColLigneNom + 1).Value & ""
                                                                LigneNomsChamps.Add(TermeSource)
                                                                Select Case UCase(TermeSource)
                                                                    Case "CODE"
                                                                        NumCodeTable = ColLigneNom
                                                                    Case "NOM_TABLE"
                                                                        NumTableChamp = ColLigneNom
                                                                    Case "NOM_CHAMP"
                                                                        NumNomChamp = ColLigneNom
                                                                    Case "MARQUE"
                                                                        NumMarqueChamp = ColLigneNom
                                                                    Case "LANGUE"
                                                                        NumLangueChamp = ColLigneNom
                                                                    Case Else
                                                                        NumNomTradChamp = ColLigneNom
                                                                End Select
                                                                ColLigneNom = ColLigneNom + 1
                                                            Loop Until ColLigneNom > 6
                                                        Else
                                                            Mouse.OverrideCursor = Cursors.Arrow
                                                            MsgBox(Traduire("Ce fichier n'est pas un fichier de traduction !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                                                            If Not dejaOuvert Then xlApp.ActiveWorkbook.Close(False)
                                                            If quitExcel Then
                                                                xlApp.QUIT
                                                                ReleaseObject(xlApp)
                                                            End If
                                                            Exit Sub
                                                        End If
                                                End Select
                                            Else
                                                ' Blank values in column A are skipped, and so are
                                                ' values that read as a date or a number, such as
                                                ' 12.
                                                If ligneExcel <> "" And Not IsDate(ligneExcel) And Not IsNumeric(ligneExcel) Then
                                                    If Not trouveTable Then
                                                        ' Same update rule as the text branch, with both
                                                        ' values trimmed before comparing and writing.
                                                        sql = "Select " & champ & " from TRADUCTION where texte_fr = '" & Replace(Trim(ligneExcel), "'", "''") & "' order by TEXTE_FR"
                                                        Dim TradLignes As IList = myTraductionConnector.GetAllLignes(sql)
                                                        Dim Trouve As Boolean = False
                                                        For Each TradLigne In TradLignes
                                                            Trouve = True
                                                            If TermeSource <> ligneExcel And UCase(TermeSource) <> UCase(TradLigne.Item(0).ToString) & "" And TermeSource <> "" Then
                                                                sql = "UPDATE TRADUCTION set " & champ & " = '" & Replace(Trim(TermeSource), "'", "''") & "' where texte_fr = '" & Replace(Trim(ligneExcel), "'", "''") & "'"
                                                                myTraductionConnector.LanceRequete(sql)
                                                            End If
                                                        Next
                                                        If Not Trouve Then
                                                            If ajout Then
                                                                sql = "INSERT INTO TRADUCTION (texte_fr, " & champ & ") values ('" & Trim(Replace(ligneExcel, "'", "''")) & "'"
                                                                If TermeSource <> ligneExcel And TermeSource <> "" Then
                                                                    sql = sql & ",'" & Replace(Trim(TermeSource), "'", "''") & "')"
                                                                Else
                                                                    sql = sql & ",'')"
                                                                End If
                                                                myTraductionConnector.LanceRequete(sql)
                                                            End If
                                                        End If
                                                    Else
                                                        ' Cells A to G fill positions 0 to 6, the layout the
                                                        ' header mapping refers to, and empty cells become
                                                        ' "".
                                                        LigneNomsChamps.Add(ligneExcel)
                                                        For indiceExcel = 1 To 6
                                                            If Not IsNothing(xlApp.Cells(colonneExcel, indiceExcel + 1).Value) Then
                                                                TermeSource = xlApp.Cells(colonneExcel, indiceExcel + 1).Value.ToString
                                                            Else
                                                                TermeSource = ""
                                                            End If
                                                            LigneNomsChamps.Add(TermeSource)
                                                        Next

                                                        If LigneNomsChamps(NumNomTradChamp) <> "" Then

                                                            Dim nouvelleTraduction = (From trad In db.Traduction
                                                                                  Where trad.Code = LigneNomsChamps(NumCodeTable) And
                                                                   trad.Nom_table = LigneNomsChamps(NumTableChamp) And
                                                                   trad.Langue = LigneNomsChamps(NumLangueChamp) And
                                                                   trad.Marque = LigneNomsChamps(NumMarqueChamp) And
                                                                   trad.Nom_champ = LigneNomsChamps(NumNomChamp)
                                                                                  Select trad).SingleOrDefault

                                                            If Not IsNothing(nouvelleTraduction) Then
                                                                ' An existing row is written only when its name
                                                                ' actually changes.
                                                                If nouvelleTraduction.Nom <> LigneNomsChamps(NumNomTradChamp) Then
                                                                    nouvelleTraduction.Nom = LigneNomsChamps(NumNomTradChamp)
                                                                    db.SubmitChanges()
                                                                End If
                                                            Else
                                                                Dim Nouvellem = New Traduction With {.Code = LigneNomsChamps(NumCodeTable),
                                                                                                 .Nom_table = LigneNomsChamps(NumTableChamp),
                                                                                                 .Langue = LigneNomsChamps(NumLangueChamp),
                                                                                                 .Marque = LigneNomsChamps(NumMarqueChamp),
                                                                                                 .Nom_champ = LigneNomsChamps(NumNomChamp),
                                                                                                 .Nom = LigneNomsChamps(NumNomTradChamp)}

                                                                db.Traduction.InsertOnSubmit(Nouvellem)
                                                                db.SubmitChanges()
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Catch ex As SqlCeException
                                            ' Only database errors are handled per row. The error
                                            ' is logged and, for the parameter format, the same
                                            ' conflicting-expression check as in the save is made,
                                            ' using the other term's FR row. Any other exception
                                            ' type ends the import through the outer Catch.
                                            Logger.ErrorWithoutMessage(ex, MethodInfo.GetCurrentMethod)
                                            Dim Rapport As Boolean = False

                                            If trouveTable Then
                                                Dim newTraductionDB = (From trad In db.Traduction
                                            Where trad.Nom = LigneNomsChamps(NumNomTradChamp) And
                                            trad.Nom_table = LigneNomsChamps(NumTableChamp) And
                                            trad.Langue = LigneNomsChamps(NumLangueChamp) And
                                            trad.Marque = LigneNomsChamps(NumMarqueChamp) And
                                            trad.Nom_champ = LigneNomsChamps(NumNomChamp)
                                            Select trad).SingleOrDefault

                                                If Not IsNothing(newTraductionDB) Then
                                                    If newTraductionDB.Code <> LigneNomsChamps(NumCodeTable) Then
                                                        Dim newTraductionSource = (From trad In db.Traduction
                                            Where trad.Code = newTraductionDB.Code And
                                            trad.Nom_table = LigneNomsChamps(NumTableChamp) And
                                            trad.Langue = "FR" And
                                            trad.Marque = LigneNomsChamps(NumMarqueChamp) And
                                            trad.Nom_champ = LigneNomsChamps(NumNomChamp)
                                            Select trad).SingleOrDefault

                                                        If Not IsNothing(newTraductionSource) Then
                                                            ' The message shows the existing translation and
                                                            ' then the French text of the current row, taken
                                                            ' from position NumTexteFrChamp, which is 0.
                                                            MsgBox(newTraductionDB.Nom & vbCr & LigneNomsChamps(NumTexteFrChamp) & vbCr _
                                               & Traduire("Vous avez traduit ces deux termes avec la même expression ", False, False, "") & """" &
                                               LigneNomsChamps(NumNomTradChamp) & """, " _
                                               & Traduire("impossible de traduire le deuxième terme !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                                                            Rapport = True
                                                        End If
                                                    End If
                                                End If
                                            End If
                                            ' Otherwise the database error text itself is shown,
                                            ' once per failing row.
                                            If Not Rapport Then MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)


                                            OpenBaseSandifeed(False)

                                        End Try

                                        colonneExcel = colonneExcel + 1

                                        ' The workbook ends at the first empty cell in column A.
                                        ' With data in A1 to A40, a blank A41 and more data from
                                        ' A42, rows 42 onward are never read.
                                        If IsNothing(xlApp.Cells(colonneExcel, 1).Value) Then
                                            ' This exit follows the same ownership rule as the
                                            ' others: only a workbook opened here is closed, and
                                            ' only an instance started here is quit.
                                            If Not dejaOuvert Then xlApp.ActiveWorkbook.Close(False)
                                            If quitExcel Then
                                                xlApp.QUIT
                                                ReleaseObject(xlApp)
                                            End If
                                            Exit Do
                                        End If

                                    Loop

                                Else
                                    Mouse.OverrideCursor = Cursors.Arrow
                                    ' Reached when Excel could be neither attached nor started.
                                    MsgBox(Traduire("Pas d'Excel pour récupérer ce fichier !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)


                                    Exit Sub
                                End If

                            End If
                            ' Shown after either branch completes without an early exit; per-row
                            ' failures do not prevent it.
                            MsgBox(Traduire("Récupération terminée !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Mouse.OverrideCursor = Cursors.Arrow
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
        End Try

        Mouse.OverrideCursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Ecriture du fichier traduction Txt ou Xls
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BtnFichierClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnExcelClick, ucBandeauButtons.BtnFichierClick
        ' Exports both grids into two files under REP_TEMP, legends first and parameters second,
        ' then offers to mail them. Both buttons share this handler, and the sender selects text
        ' files or workbooks. The headers are the ones BtnCompleterClick recognises, so an edited
        ' file can be imported back.
        EcritFunctionName(MethodInfo.GetCurrentMethod)
        Dim Indice As Integer, Retour As Integer
        Dim xlApp As Object = Nothing
        Dim xlSheet As Object
        Dim ExcelOuvert As Boolean
        Dim newExcel As Integer, cancel As Boolean = False, quitExcel As Boolean
        Dim FichierExcel(1) As String
        Dim Columns As Boolean, FichiersCrees As Boolean

        FichiersCrees = False
        Try
            ' Edits not yet saved block the export.
            If ModificationsApportees() Then
                MsgBox(Traduire("Enregistrez d'abord les changements !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                Exit Sub
            End If
            Dim Modif As Boolean = MsgBox(Traduire("Voulez-vous générer un fichier avec ces traductions ?", False, False, ""), MsgBoxStyle.YesNo, NOM_APPLI_AFFICHAGE) = MsgBoxResult.Yes
            If Modif Then
                Mouse.OverrideCursor = Cursors.Wait
                ' btnFichier selects tab-separated text; any other sender, here btnExcel, selects
                ' workbooks.
                Columns = sender.Equals(ucBandeauButtons.btnFichier)


                If Columns Then

                    ' Retour 0 writes the legend file and Retour 1 the parameter file.
                    ' FichierExcel keeps both paths for the final message and the mails.
                    For Retour = 0 To 1
                        Dim Ecriture As String
                        If Retour = 0 Then
                            FichierExcel(0) = REP_TEMP & "TRADUC.TXT"
                        Else
                            FichierExcel(1) = REP_TEMP & "TRADUC_PARAM.TXT"
                        End If

                        If File.Exists(FichierExcel(Retour)) Then
                            Try
                                ' A failed delete is ignored, since the StreamWriter opened with
                                ' append False overwrites the file anyway.
                                File.Delete(FichierExcel(Retour))
                            Catch ex As Exception
                            End Try
                        End If
                        Using sw As New StreamWriter(FichierExcel(Retour), False, Encoding.Default)
                            If Retour = 0 Then
                                ' The second header field, texte_XX, is what the text import
                                ' treats as the legend-format marker, provided XX is one of the
                                ' symbols listed there.
                                Ecriture = "texte_fr" & vbTab & "texte_" & ChampLangueDestination
                            Else
                                ' This header contains Code, which makes the text import use the
                                ' parameter format and map its columns from these names.
                                Ecriture = "texte_fr" & vbTab & "Code" & vbTab & "texte_" & ChampLangueDestination &
                                    vbTab & "Nom_table" & vbTab & "Langue" & vbTab & "Marque" & vbTab & "Nom_champ"
                            End If
                            sw.WriteLine(Ecriture)
                            If Retour = 0 Then
                                For Each Traduction As StructureTraduction In dgTraductionLegendes.ItemsSource
                                    Ecriture = Traduction.TexteFr & vbTab & Traduction.Traduction
                                    sw.WriteLine(Ecriture)
                                Next
                            Else
                                For Each TraductionP As StructureTraductionParametres In dgTraductionParametres.ItemsSource
                                    ' Langue is always written as the destination symbol. Each
                                    ' line ends with a tab after Nom_champ, and the import's
                                    ' seventh field stops at that tab.
                                    Ecriture = TraductionP.NomFr & vbTab & TraductionP.Code & vbTab
                                    Ecriture = Ecriture & TraductionP.Traduction & vbTab
                                    Ecriture = Ecriture & TraductionP.Nom_table & vbTab
                                    Ecriture = Ecriture & ChampLangueDestination & vbTab
                                    Ecriture = Ecriture & TraductionP.Marque & vbTab
                                    Ecriture = Ecriture & TraductionP.Nom_champ & vbTab
                                    sw.WriteLine(Ecriture)
                                Next
                            End If
                        End Using
                    Next
                    FichiersCrees = True
                    Mouse.OverrideCursor = Cursors.Arrow
                Else
                    For Retour = 0 To 1
                        If Retour = 0 Then
                            FichierExcel(0) = REP_TEMP & "TRADUC.XLS"
                        Else
                            FichierExcel(1) = REP_TEMP & "TRADUC_PARAM.XLS"
                        End If
                        ' Any existing workbook with that name is deleted first.
                        If Dir(FichierExcel(Retour)) <> "" Then
                            Kill(FichierExcel(Retour))
                        End If

                        newExcel = 56
                        ExcelOuvert = True
                        quitExcel = False
                        Try
                            cancel = False
                            xlApp = GetObject(, "Excel.Application")
                            ' ControleVersionExcel runs inside the same Try. If it throws, the
                            ' code behaves as if no Excel was running and starts a new instance.
                            ControleVersionExcel(xlApp)
                        Catch ex As Exception
                            cancel = True
                        End Try

                        If cancel Then
                            Try
                                xlApp = CreateObject("Excel.Application")
                                quitExcel = True
                            Catch ex As Exception
                                ExcelOuvert = False
                            End Try
                        End If
                        If ExcelOuvert Then
                            ' The new workbook becomes active, so ActiveSheet and ActiveWorkbook
                            ' below refer to it. Data starts on row 2, under the header.
                            xlApp.Workbooks.Add
                            xlSheet = xlApp.ActiveSheet
                            If Retour = 0 Then
                                xlSheet.Cells(1, 1).Value = "texte_fr"
                                xlSheet.Cells(1, 2).Value = "texte_" & ChampLangueDestination
                            Else
                                xlSheet.Cells(1, 1).Value = "texte_fr"
                                xlSheet.Cells(1, 2).Value = "Code"
                                xlSheet.Cells(1, 3).Value = "texte_" & ChampLangueDestination
                                xlSheet.Cells(1, 4).Value = "Nom_table"
                                xlSheet.Cells(1, 5).Value = "Langue"
                                xlSheet.Cells(1, 6).Value = "Marque"
                                xlSheet.Cells(1, 7).Value = "Nom_champ"
                            End If
                            Indice = 0
                            If Retour = 0 Then
                                For Each Traduction As StructureTraduction In dgTraductionLegendes.ItemsSource
                                    xlSheet.Cells(Indice + 2, 1).Value = Traduction.TexteFr
                                    xlSheet.Cells(Indice + 2, 2).Value = Traduction.Traduction
                                    Indice = Indice + 1
                                Next
                            Else
                                For Each TraductionP As StructureTraductionParametres In dgTraductionParametres.ItemsSource
                                    xlSheet.Cells(Indice + 2, 1).Value = TraductionP.NomFr
                                    xlSheet.Cells(Indice + 2, 2).Value = TraductionP.Code
                                    xlSheet.Cells(Indice + 2, 3).Value = TraductionP.Traduction
                                    xlSheet.Cells(Indice + 2, 4).Value = TraductionP.Nom_table
                                    xlSheet.Cells(Indice + 2, 5).Value = ChampLangueDestination
                                    xlSheet.Cells(Indice + 2, 6).Value = TraductionP.Marque
                                    xlSheet.Cells(Indice + 2, 7).Value = TraductionP.Nom_champ
                                    Indice = Indice + 1
                                Next
                            End If

                            ' When VERSION_EXCEL equals "2007", the file format newExcel is passed
                            ' explicitly; otherwise SaveAs uses the instance's default format.
                            If VERSION_EXCEL = "2007" Then
                                xlApp.ActiveWorkbook.SaveAs(FileName:=FichierExcel(Retour), FILEFORMAT:=newExcel)
                            Else
                                xlApp.ActiveWorkbook.SaveAs(FileName:=FichierExcel(Retour))
                            End If

                            ' The workbook is closed without prompting. The instance is quit only
                            ' when it was started here, so an Excel the user was already running
                            ' stays open.
                            xlApp.ActiveWorkbook.Close(False)
                            If quitExcel Then
                                xlApp.QUIT()
                                ReleaseObject(xlApp)
                            End If
                            ' FichiersCrees becomes True as soon as one workbook is saved, while
                            ' the message below names both paths.
                            FichiersCrees = True
                        Else
                            ' Without Excel, this message appears once for each file.
                            MsgBox(Traduire("Impossible de trouver EXCEL sur ce PC !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                        End If
                    Next

                End If
            End If
            Mouse.OverrideCursor = Cursors.Arrow
            If FichiersCrees Then

                MsgBox(FichierExcel(0) & " et " & FichierExcel(1) & " : " & Traduire("Fichiers créés !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)

                ' Answering No only shows where the files can be sent. Yes mails each file in its
                ' own message through EnvoieMessageParMail, with a subject naming the destination
                ' language and NOM_TECHNICIEN_BASE.
                If MsgBox(Traduire("Voulez-vous envoyer ces fichiers automatiquement par courriel ?", False, False, ""), MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.No Then
                    MsgBox(Traduire("Vous pouvez les envoyer en pièce jointe à traduction@editeur.example", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                Else
                    EnvoieMessageParMail("traduction@editeur.example", "Envoi de traduction légendes " & ChampLangueDestination & " par " & NOM_TECHNICIEN_BASE, "", FichierExcel(0), False, False)
                    EnvoieMessageParMail("traduction@editeur.example", "Envoi de traduction paramètres " & ChampLangueDestination & " par " & NOM_TECHNICIEN_BASE, "", FichierExcel(1), False, False)
                End If
            End If
            Exit Sub
        Catch ex As Exception
            ' Every failure here, including in text mode, gets this Excel message.
            MsgBox(Traduire("Impossible de générer les fichiers dans EXCEL !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Mouse.OverrideCursor = Cursors.Arrow
        End Try

        Mouse.OverrideCursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Shared by both grids: the save button is shown only while either grid differs from its
    ''' snapshot, so restoring a value by hand hides it again.
    ''' </summary>
    Private Sub DgTraductionCellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs) Handles dgTraductionLegendes.CellEditEnding, dgTraductionParametres.CellEditEnding
        EcritFunctionName(MethodInfo.GetCurrentMethod)
        If ModificationsApportees() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    ''' <summary>
    ''' Ensures TRADUCTION has a texte_&lt;langueAbbr&gt; column. The INFORMATION_SCHEMA count is 0
    ''' when the column is missing, and the column is then added as nvarchar(250). EN, for example,
    ''' checks texte_EN. It is called before legends are read and when a legend-format import names
    ''' its column.
    ''' </summary>
    Private Sub VerifierTableTraduction(ByVal langueAbbr As String)
        Dim ctx As String
        ctx = "Select Count(*) as Count From INFORMATION_SCHEMA.Columns where Table_Name = 'Traduction' and Column_Name = 'texte_" & langueAbbr & "'"
        Dim LigneNomChamps As IList = myTraductionConnector.GetAllLignes(ctx)
        For Each ligneNom In LigneNomChamps
            If ligneNom.Item(0) = 0 Then
                myTraductionConnector.LanceRequete("ALTER TABLE Traduction ADD texte_" & langueAbbr & " nvarchar(250)")
            End If
        Next

    End Sub

    ''' <summary>
    ''' Leaving the search box clears it. TxtRechercheTextChanged returns at once on empty text, so
    ''' the current selection is kept.
    ''' </summary>
    Private Sub TxtRechercheLostFocus(sender As Object, e As RoutedEventArgs) Handles txtRecherche.LostFocus
        EcritFunctionName(MethodInfo.GetCurrentMethod)
        txtRecherche.Text = ""
    End Sub

    Private Sub TxtRechercheTextChanged(sender As Object, e As TextChangedEventArgs) Handles txtRecherche.TextChanged
        EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' The search is case-insensitive and matches substrings. Each change restarts from the
        ' first row and stops at the first match, which is selected and scrolled into view.
        Dim termeRecherche As String = txtRecherche.Text.ToUpper
        If termeRecherche = "" Then
            Exit Sub
        End If
        ' The selected tab decides which grid is searched.
        If tabcrtlTraduction.SelectedItem.Equals(tabLegendes) Then

            For Each ligne As StructureTraduction In dgTraductionLegendes.ItemsSource
                ' Legend values are never Nothing after LireTraduction, so they are tested without
                ' guards.
                If ligne.TexteFr.ToString.ToUpper.Contains(termeRecherche) Or ligne.TexteSource.ToString.ToUpper.Contains(termeRecherche) Or ligne.Traduction.ToString.ToUpper.Contains(termeRecherche) Then
                    dgTraductionLegendes.SelectedItem = ligne
                    dgTraductionLegendes.ScrollIntoView(ligne)
                    Exit Sub
                End If
            Next
        Else
            For Each ligne As StructureTraductionParametres In dgTraductionParametres.ItemsSource

                ' NomFr always comes from the French row, but Traduction and NomSource are guarded
                ' because Traduction stays Nothing for untranslated parameters.
                If ligne.NomFr.ToString.ToUpper.Contains(termeRecherche) Or (Not IsNothing(ligne.Traduction) AndAlso ligne.Traduction.ToString.ToUpper.Contains(termeRecherche)) _
                                    Or (Not IsNothing(ligne.NomSource) AndAlso (ligne.NomSource.ToString.ToUpper.Contains(termeRecherche))) Then
                    dgTraductionParametres.SelectedItem = ligne
                    dgTraductionParametres.ScrollIntoView(ligne)
                    Exit Sub
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' After confirmation, two passes run while ParcourirProjet is True. In developer mode, the .vb
    ''' sources are scanned for literals passed to Traduire. Then every Page or Window type of this
    ''' assembly is constructed once, so its constructor code runs.
    ''' </summary>
    Private Sub BtnParcourirProjetClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnParcourirProjetClick
        EcritFunctionName(MethodInfo.GetCurrentMethod)
        If MsgBox(Traduire("Voulez-vous compléter la base traduction en parcourant toutes les formes du projet une nouvelle fois ?", False, False, ""), MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.No Then Exit Sub
        Mouse.OverrideCursor = Cursors.Wait
        ParcourirProjet = True


        If DEVELOPPEUR Then
            ' The source root is found by going up from APP_PATH: first to its parent, then three
            ' more levels.
            Dim Liste As List(Of String) = ChercherFichiers(Directory.GetParent(APP_PATH).Parent.Parent.Parent.FullName, "*.vb")
            For Each fichier As String In Liste
                Dim text As String = File.ReadAllText(fichier)
                ParcourirFichier(text)
            Next
        End If
        ' Ceci est une technique que vous pouvez utiliser pour obtenir à partir de Reflection un lien direct vers un Type
        Dim typeQuery = From s In AppDomain.CurrentDomain.GetAssemblies().ToList() From t In s.GetTypes() Where t.Assembly Is Me.GetType().Assembly Select t


        ' A page cannot be shown on its own, so each constructed page is briefly set as the
        ' Content of this WindowVide and then removed.
        Dim Vide = New WindowVide

        Dim thisType As Type
        For Each thisType In typeQuery
            ' Only types whose immediate base type is named Window or Page are constructed. Types
            ' with no base type or any other base, including pages built on a custom base class,
            ' are skipped.
            If IsNothing(thisType.BaseType) Then

            ElseIf Not (thisType.BaseType.Name = "Window" Or thisType.BaseType.Name = "Page") Then

            ElseIf thisType.BaseType.Name = "Page" Then
                ' GetConstructor with an empty type array looks for a public parameterless
                ' constructor, which each such page or window needs for this pass.
                Vide.Content = thisType.GetConstructor(New Type(-1) {}).Invoke(New Object() {})
                Vide.Content = Nothing
            Else

                ' Windows are created and closed without ever being shown.
                Dim MaWin = thisType.GetConstructor(New Type(-1) {}).Invoke(New Object() {})
                MaWin.Close()
            End If

        Next
        ParcourirProjet = False
        Mouse.OverrideCursor = Cursors.Arrow
        MsgBox(Traduire("Le projet a été parcouru dans son intégralité et la base complétée.", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
    End Sub

    ''' <summary>
    ''' Lists the files matching mask under path, breadth first. lstFolders acts as a queue: the
    ''' first folder is read, its subfolders are appended, and then it is removed.
    ''' </summary>
    Private Function ChercherFichiers(path As String, mask As String) As List(Of String)
        EcritFunctionName(MethodInfo.GetCurrentMethod)
        Dim lstFiles As New List(Of String)
        Dim lstFolders As New List(Of String)
        Dim nbExceptions As Integer = 0

        lstFiles.AddRange(Directory.GetFiles(path, mask))

        lstFolders.AddRange(Directory.GetDirectories(path))
        ' The exclusions compare exact strings built from path, so they remove only those names
        ' directly under path. Folders with the same names deeper down are still scanned.
        lstFolders.Remove(path & "\obj")
        lstFolders.Remove(path & "\.svn")
        lstFolders.Remove(path & "\.vs")
        lstFolders.Remove(path & "\_ReSharper.SandifeedTest")
        lstFolders.Remove(path & "\bin")
        lstFolders.Remove(path & "\SiteWeb")

        While lstFolders.Count <> 0
            ' Folders that cannot be read are counted and skipped, so one unreadable folder does
            ' not stop the listing.
            Try
                lstFiles.AddRange(Directory.GetFiles(lstFolders(0), mask))
            Catch ex As Exception
                nbExceptions = nbExceptions + 1
            End Try

            Try
                lstFolders.AddRange(Directory.GetDirectories(lstFolders(0)))
            Catch ex2 As Exception
                nbExceptions = nbExceptions + 1
            End Try

            lstFolders.RemoveAt(0)
        End While
        Return lstFiles
    End Function

    ''' <summary>
    ''' Finds each literal written as Traduire(" in text and passes it to Traduire with True as the
    ''' second argument. It then recurses on the rest after the closing quote, once per occurrence.
    ''' Traduire("Bonjour", False...) yields Bonjour. Because a literal ends at its first quote, a
    ''' doubled quote inside it cuts the text there.
    ''' </summary>
    Private Sub ParcourirFichier(text As String)
        EcritFunctionName(MethodInfo.GetCurrentMethod)
        Dim motCle As String = "Traduire("""
        If text.Contains("Traduire(""") Then
            Dim index As Integer = text.IndexOf(motCle)
            ' substr starts just after the opening quote, so the next quote found closes the
            ' literal.
            Dim substr As String = text.Substring(index + motCle.Length, text.Length - index - motCle.Length)
            index = substr.IndexOf("""")
            Dim traduction As String = substr.Substring(0, index)
            If traduction <> """" Then
                Traduire(traduction, True, False, "")
            End If
            Dim substrbis As String = substr.Substring(index + """".Length, substr.Length - index - """".Length)
            ParcourirFichier(substrbis)
        End If
    End Sub

    ''' <summary>
    ''' Removes the surrounding quotes from terme in place when it both starts and ends with a
    ''' quote, collapsing each doubled quote inside to one. Values not quoted at both ends are left
    ''' as they are.
    ''' </summary>
    Private Sub SupprimerGuillemets(ByRef terme As String)
        Dim TermeResultat As String
        Dim Caractere As String = ""
        Dim CaractereAvant As String

        If Left(terme, 1) = """" And Right(terme, 1) = """" Then
            TermeResultat = ""

            For I = 2 To Len(terme) - 1
                Caractere = Mid(terme, I, 1)
                CaractereAvant = Mid(terme, I + 1, 1)
                ' A quote is dropped when the next character is also a quote, so "a""b" becomes
                ' a"b. The look-ahead may read the closing quote itself.
                If Caractere <> """" Or (Caractere = """" And CaractereAvant <> """") Then

                    TermeResultat = TermeResultat & Caractere
                End If
            Next
            ' When the last inner character is a quote, it was dropped against the closing quote,
            ' so one is added back: "x""" gives x" rather than x. An input of "" or a lone " gives
            ' an empty string, because the loop does not run and Caractere stays empty.
            If Caractere = """" Then

                TermeResultat = TermeResultat & """" ' On veut conserver les guillemets
            End If
            terme = TermeResultat
        End If
    End Sub
#End Region

End Class
