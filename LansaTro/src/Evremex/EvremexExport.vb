' Builds an Excel workbook from the supplied formula lines, then saves it to the desktop and opens
' it. It drives Excel through late-bound COM objects, reusing a running instance or starting one.
' Two sheets are written: "Références" lists bases, mixes and presentations, and "Formules" has
' header rows plus one row per line. The formulas sheet gets list validations that point back to
' the reference columns, so the reference sheet must keep columns A, C and E and start at row 2.
' ExporterFormules is the only public entry point; the output path is fixed in the constructor and
' may change extension when the file is saved.
Imports LansaTro.Evremex.Model
Namespace Evremex
Public Class EvremexExport

    Private _nomFichierExport As String
    Private _pathExport As String
    ''' <summary>
    ''' Full output path shown to the user. ImprimerFormules may rewrite its extension to .xls
    ''' before saving, so later messages show the name actually written.
    ''' </summary>
    Private _fileExcel As String
    ''' <summary>
    ''' The lists are kept by reference from the caller and only read. _ligneEntete sets the
    ''' nutrient and mode-d'emploi column layout that every line in _listeLignes is expected to
    ''' match.
    ''' </summary>
    Private _listeLignes As List(Of EvremexLigne)
    Private _listeMixes As List(Of Model.Mix)
    Private _ligneEntete As EvremexLigne
    Private _listeBases As List(Of Model.Base)
    Private _listePresentations As List(Of Model.Presentation)
    Private _listeAteliers As List(Of Atelier)

    ''' <summary>
    ''' Only stores the data and works out the target path from the current time, so each export
    ''' made in a different minute gets its own file name.
    ''' </summary>
    Public Sub New(listeLignes As List(Of EvremexLigne), listeMixes As List(Of Model.Mix), ligneEntete As EvremexLigne, listeBases As List(Of Model.Base), listePresentations As List(Of Model.Presentation), listeAteliers As List(Of Atelier))
        _listeLignes = listeLignes
        _listeMixes = listeMixes
        _ligneEntete = ligneEntete
        _listeBases = listeBases
        _listePresentations = listePresentations
        _listeAteliers = listeAteliers

        _pathExport = REP_BUREAU
        Dim maintenant As DateTime = DateTime.Now

        ' The prefix depends on the Icownic flag. For example, an export at 14:05 gives a name
        ' like "Nutriments EvreMex - 03 mars 2025 à 14.05.xlsx", with the month name from the
        ' current culture.
        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            _nomFichierExport = "Nutriments Minéraux - " & Format(maintenant, "dd MMMM yyyy") & " " & Traduire("à") & " " & Format(maintenant, "HH.mm") & ".xlsx"
        Else
            _nomFichierExport = "Nutriments EvreMex - " & Format(maintenant, "dd MMMM yyyy") & " " & Traduire("à") & " " & Format(maintenant, "HH.mm") & ".xlsx"
        End If


        ' The path is joined with "/" instead of IO.Path.Combine, so it relies on Windows
        ' accepting a forward slash as a separator.
        _fileExcel = _pathExport & "/" & _nomFichierExport
    End Sub

    ''' <summary>
    ''' Runs the whole export and reports the result in a message box. Every failure reported by
    ''' ImprimerFormules, including a missing Excel, ends in the same "file busy" message.
    ''' </summary>
    Public Sub ExporterFormules()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If ImprimerFormules() Then
            ' The cursor is reset in both branches so that any wait cursor set by the caller is
            ' cleared before the modal message appears.
            System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow
            MsgBox(Traduire("Extraction terminée") & " : " & _fileExcel)
        Else
            System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow
            MsgBox(Traduire("Impossible de supprimer ou générer le fichier, il doit être occupé") & " : (" & _fileExcel & ")")
        End If
    End Sub

    'permet d'imprimer dans le fichier Excel 
    Private Function ImprimerFormules() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim xlApp As Object = Nothing
        Dim xlClasseur As Object
        Dim FormatConversion As Integer
        Dim hProcess As Process
        Dim oExcel As Boolean
        Dim lExcelLance As Boolean
        ' Set when no running Excel instance could be attached. lExcelLance then records whether
        ' this method started Excel itself, which decides later whether Quit is called.
        Dim lExcelWasNotRunning As Boolean = False
        Dim NameExcel() As String
        Dim Trouver As String

        Try

            Dim ListeTrouvee As New List(Of String)()

            ' Used only as the FileFormat argument in the branch that also switches the extension
            ' to .xls.
            FormatConversion = 56

            'Windows
            oExcel = True
            lExcelLance = False
            lExcelWasNotRunning = False

            ' Attaching to an already open Excel first means a user's open workbooks are never
            ' closed by this export.
            Try
                xlApp = GetObject(, "Excel.Application")
            Catch ex As Exception
                lExcelWasNotRunning = True
            End Try

            If lExcelWasNotRunning Then
                Try
                    ' Excel is started only when none is running, and only then marked as ours to
                    ' quit. If this also fails, oExcel is False and the user is told Excel cannot
                    ' be found.
                    xlApp = CreateObject("Excel.Application")
                    lExcelLance = True
                Catch ex As Exception
                    oExcel = False
                End Try
            End If

            If oExcel Then
                ''''''''''''''''''''''''''''''''''''''''''
                'Creation du classeur excel
                ''''''''''''''''''''''''''''''''''''''''''
                Dim excelBook = xlApp.Workbooks.Add
                'ajout feuille de donnée
                For i As Integer = 1 To 2 Step 1
                    ' Adds two worksheets to the new workbook. The sheets are then picked by
                    ' position, 1 and 2, not by any name the workbook gives them by default.
                    excelBook.Worksheets.Add()
                Next

                'on renomme les feuilles
                Dim feuilleReference As Object = excelBook.Sheets(2)
                ' The reference sheet must be named exactly "Références", because the validation
                ' formulas in the Ajouter* methods refer to it by that name.
                feuilleReference.Name = "Références"
                Dim feuilleLigne As Object = excelBook.Sheets(1)
                feuilleLigne.Name = "Formules"

                'On imprime la feuille de references
                If Not PrintReferences(feuilleReference) Then Throw New InvalidOperationException("PrintReferences")

                'on imprime la feuille des formules
                If Not PrintLignes(feuilleLigne) Then Throw New InvalidOperationException("PrintLignes")

                ' Reaching this point means both sheets were printed. A False from PrintReferences
                ' or PrintLignes throws into the outer Catch, which cleans up and returns False.
                If Declarations.VERSION_EXCEL = "2007" Or Declarations.VERSION_EXCEL = "2010" Then
                    ' For these configured versions the file is written as .xls. _fileExcel is
                    ' updated first so that Process.Start and the message box use the real name.
                    _fileExcel = IO.Path.ChangeExtension(_fileExcel, ".xls")
                    excelBook.SaveAs(FileName:=_fileExcel, FILEFORMAT:=FormatConversion)
                Else
                    excelBook.SaveAs(FileName:=_fileExcel)
                End If

                ' Closes without a save prompt, since SaveAs has already written the file.
                excelBook.Close(False)
                'Fermeture de l'application Excel
                If lExcelLance Then
                    ' Only an Excel instance started here is quit and released. An instance found
                    ' running is left open.
                    xlApp.QUIT()
                    ReleaseObject(xlApp)
                    lExcelLance = False
                End If

                ' Opens the saved file through its shell file association, which usually launches
                ' Excel again to show it.
                Process.Start(_fileExcel)

            Else
                ' Returning False here also triggers the generic failure message in
                ' ExporterFormules, so the user sees two messages.
                MsgBox(Traduire("Impossible de trouver EXCEL sur ce PC !"))
                Return False
            End If


            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionApplication.EcritLog(ex.Message)
            GestionApplication.EnvoieLog(True, False)

            ' On an error, only an Excel this method launched is shut down. Alerts are turned off
            ' so Quit cannot stop on a save prompt, and errors during cleanup are ignored.
            If lExcelLance AndAlso xlApp IsNot Nothing Then
                Try
                    xlApp.DisplayAlerts = False
                    xlApp.QUIT()
                    ReleaseObject(xlApp)
                Catch
                End Try
            End If

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes three name lists, in columns A, C and E, each below a header in row 1. The validation
    ''' formulas expect this layout: with 3 bases, the names fill A2:A4 and the base dropdown source
    ''' is "$A$2:$A$4".
    ''' </summary>
    Private Function PrintReferences(ByVal feuille As Object) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try

            ' Nothing is written without a header line. The method still returns True, leaving the
            ' sheet empty.
            If Not IsNothing(_ligneEntete) Then
                'NUTRIMAX/OPTIMIX
                feuille.Cells(1, 1).Value = Traduire("Base")

                For i As Integer = 0 To _listeBases.Count - 1 Step 1
                    feuille.Cells(2 + i, 1).Value = _listeBases(i).Nom
                Next

                feuille.Cells(1, 3).Value = Traduire("Options")
                For i As Integer = 0 To _listeMixes.Count - 1 Step 1
                    feuille.Cells(2 + i, 3).Value = _listeMixes(i).Nom
                Next

                feuille.Cells(1, 5).Value = Traduire("Présentations")
                For i As Integer = 0 To _listePresentations.Count - 1 Step 1
                    feuille.Cells(2 + i, 5).Value = _listePresentations(i).Nom
                Next
            End If
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionApplication.EcritLog(ex.Message)
            GestionApplication.EnvoieLog(True, False)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Header rows are laid out as follows: row 1 holds codes and is hidden at the end, row 2 group
    ''' titles, row 3 names and row 4 units. Data starts at row 5. Columns 1 to 4 are fixed, then N
    ''' nutrients, M mode-d'emploi columns, one base column and MaxMixes mix columns.
    ''' </summary>
    Private Function PrintLignes(ByVal feuille As Object) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            If Not IsNothing(_listeLignes) Then
                'NUTRIMAX/OPTIMIX
                feuille.Cells(2, 1).Value = Traduire("Nom du produit")


                ' Column 3 lines up with the product style range (columns 1 to 3).
                feuille.Cells(2, 2).Value = Traduire("Type de Présentation")

                feuille.Cells(2, 3).Value = Traduire("Code produit")

                feuille.Cells(2, 4).Value = Traduire("Obsolete")

                ' Without a header line only the four fixed titles in row 2 are written, and no
                ' lines are printed.
                If Not IsNothing(_ligneEntete) Then
                    'produit nutriment
                    For j As Integer = 0 To _ligneEntete.ListeNutriments.Count - 1
                        ' Nutrient j goes in column 5+j. Its code goes in the hidden row 1, its
                        ' name in row 3 and its unit in row 4.
                        feuille.Cells(1, 5 + j).Value = _ligneEntete.ListeNutriments(j).CodeNutriment '1
                        feuille.Cells(3, 5 + j).Value = _ligneEntete.ListeNutriments(j).Nom '2
                        feuille.Cells(4, 5 + j).Value = _ligneEntete.ListeNutriments(j).NomUnite '3
                    Next


                    ' Styling and validation errors are caught locally. They show a message but do
                    ' not stop the data from being written.
                    Try
                        Dim stylebox1 As Object
                        ' Styles are registered on the application's ActiveWorkbook, expected to
                        ' be the workbook just created. Adding a style name that already exists
                        ' there would throw and skip the rest of this block.
                        stylebox1 = feuille.Application.ActiveWorkbook.Styles.Add("Entete")
                        stylebox1.Font.Bold = True
                        stylebox1.Font.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.White)
                        stylebox1.Interior.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.FromArgb(24, 138, 128))
                        stylebox1.HorizontalAlignment = -4108
                        stylebox1.VerticalAlignment = 2


                        Dim stylebox As Object
                        stylebox = feuille.Range(feuille.Cells(2, 1), feuille.Cells(4, 1))
                        Dim stylebox2 As Object
                        stylebox2 = feuille.Range(feuille.Cells(2, 2), feuille.Cells(4, 2))
                        Dim stylebox3 As Object
                        stylebox3 = feuille.Range(feuille.Cells(2, 3), feuille.Cells(4, 3))
                        Dim stylebox4 As Object
                        stylebox4 = feuille.Range(feuille.Cells(2, 4), feuille.Cells(4, 4))
                        Dim stylebox5 As Object
                        ' Example with N=3, M=2 and MaxMixes=4: "Nutriments" spans row 2, columns
                        ' 5 to 7.
                        stylebox5 = feuille.Range(feuille.Cells(2, 5), feuille.Cells(2, 5 + _ligneEntete.ListeNutriments.Count - 1))

                        Dim stylebox6 As Object
                        ' Example continued: "Modes d'emploie" spans columns 5+N to 4+N+M, that is
                        ' 8 to 9.
                        stylebox6 = feuille.Range(feuille.Cells(2, 5 + _ligneEntete.ListeNutriments.Count), feuille.Cells(2, 4 + _ligneEntete.ListeNutriments.Count + _ligneEntete.ListeModeEmploie.Count))
                        Dim stylebox7 As Object
                        ' A single cell, column 5+N+M (10 in the example), which is the base
                        ' column that AjouterValidationBase targets.
                        stylebox7 = feuille.Range(feuille.Cells(2, 5 + _ligneEntete.ListeNutriments.Count + _ligneEntete.ListeModeEmploie.Count), feuille.Cells(2, 5 + _ligneEntete.ListeNutriments.Count + _ligneEntete.ListeModeEmploie.Count))

                        Dim stylebox8 As Object
                        ' Mix header span, columns 6+N+M to 5+N+M+MaxMixes, that is 11 to 14 in
                        ' the example.
                        stylebox8 = feuille.Range(feuille.Cells(2, 6 + _ligneEntete.ListeNutriments.Count + _ligneEntete.ListeModeEmploie.Count), feuille.Cells(2, 5 + _ligneEntete.ListeNutriments.Count + _ligneEntete.ListeModeEmploie.Count + ConfigMineral.MaxMixes()))

                        ' stylebox7 is left out of the merge because it is a single cell. It only
                        ' gets the style below.
                        For Each s In {stylebox, stylebox2, stylebox3, stylebox4, stylebox5, stylebox6, stylebox8}
                            s.MergeCells = True
                            s.Style = "Entete"
                        Next

                        stylebox7.Style = "Entete"
                        stylebox5.Value = Traduire("Nutriments")
                        stylebox6.Value = Traduire("Modes d'emploie")
                        stylebox7.Value = Traduire("Base")

                        If GestionInterfaces.ApplicationJalveLio.Icownic Then
                            stylebox8.Value = GestionTraduction.TraduireIcownic("OPTION par formule")
                        Else
                            stylebox8.Value = GestionTraduction.TraduireCaltalin("MIX par formule")
                        End If


                        ' These run after the headers are styled and rely on _ligneEntete to place
                        ' the base and mix columns. Each covers data rows 5 to 200, whatever the
                        ' number of lines.
                        AjouterValidationMixes(feuille)
                        AjouterValidationBase(feuille)
                        AjouterValidationPresentation(feuille)
                        AjouterValidationObsolete(feuille)


                        ' Creating a style for a cell
                        Dim cs As Object
                        cs = feuille.Application.ActiveWorkbook.Styles.Add("Produits")
                        cs.Font.Bold = True

                        cs.Interior.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.FromArgb(209, 247, 243))

                        Dim styleboxget As Object
                        Dim styleboxset As Object
                        ' Rows 3 and 4 from column 5 to 5+N+M+MaxMixes (14 in the example) get the
                        ' lighter product style.
                        styleboxget = feuille.Range(feuille.Cells(3, 5), feuille.Cells(4, 4 + _ligneEntete.ListeNutriments.Count + _ligneEntete.ListeModeEmploie.Count + ConfigMineral.MaxMixes() + 1))
                        styleboxset = styleboxget
                        styleboxset.Style = "Produits"

                        ' Style Obsolete
                        feuille.Application.ActiveWorkbook.Styles.Add("Obsolete").Interior.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.FromArgb(220, 220, 220))

                        ' With no lines, rows 5 to 200 are styled so the empty template still
                        ' shows where products go. Otherwise only the rows that will hold data are
                        ' styled.
                        If _listeLignes.Count = 0 Then
                            Dim styleboxget2 As Object
                            Dim styleboxset2 As Object
                            styleboxget2 = feuille.Range(feuille.Cells(5, 1), feuille.Cells(200, 3))
                            styleboxset2 = styleboxget2
                            styleboxset2.Style = "Produits"
                        Else
                            Dim styleboxget2 As Object
                            Dim styleboxset2 As Object
                            styleboxget2 = feuille.Range(feuille.Cells(5, 1), feuille.Cells(_listeLignes.Count + 4, 3))
                            styleboxset2 = styleboxget2
                            styleboxset2.Style = "Produits"
                        End If

                    Catch ex As Exception
                        ' Shows the Excel error to the user, then carries on writing headers and
                        ' rows without the styles and validations.
                        FunctionsApplication.MsgBox(ex.Message)
                    End Try

                    ' Atelier headers fill the columns after the nutrients. The group title width
                    ' uses ListeModeEmploie.Count, so the two counts must match for the headers to
                    ' line up.
                    For j As Integer = 0 To _listeAteliers.Count - 1
                        feuille.Cells(1, 5 + _ligneEntete.ListeNutriments.Count + j).Value = _listeAteliers(j).Code_atelier '1
                        feuille.Cells(3, 5 + _ligneEntete.ListeNutriments.Count + j).Value = _listeAteliers(j).NomTraduction  '3
                        ' The unit in row 4 is always the literal "g/jour", the same for every
                        ' atelier.
                        feuille.Cells(4, 5 + _ligneEntete.ListeNutriments.Count + j).Value = "g/jour" '4
                    Next

                    ' Hidden row 1 marks the base column with the literal "Base", as nutrient and
                    ' atelier columns carry codes.
                    feuille.Cells(1, 5 + _ligneEntete.ListeNutriments.Count + _ligneEntete.ListeModeEmploie.Count).Value = "Base"

                    For j As Integer = 0 To ConfigMineral.MaxMixes() - 1
                        ' Hidden row 1 numbers the mix columns from 1. For example, the third mix
                        ' column gets 3 here and "Mix 3" (or "Option 3") in row 3.
                        feuille.Cells(1, (6 + _ligneEntete.ListeNutriments.Count + _ligneEntete.ListeModeEmploie.Count) + j).Value = (j + 1)

                        Dim nom As String
                        If GestionInterfaces.ApplicationJalveLio.Icownic Then
                            nom = "Option " & (j + 1)
                        Else
                            nom = "Mix " & (j + 1)
                        End If
                        feuille.Cells(3, (6 + _ligneEntete.ListeNutriments.Count + _ligneEntete.ListeModeEmploie.Count) + j).Value = nom '3

                    Next

                    ' Line i goes in row 5+i. Its column positions come from the line's own
                    ' nutrient and mode counts, so a line with different counts from _ligneEntete
                    ' shifts out of its headers.
                    For i As Integer = 0 To _listeLignes.Count - 1 Step 1

                        feuille.Cells(5 + i, 1).Value = _listeLignes(i).Nom
                        feuille.Cells(5 + i, 2).Value = _listeLignes(i).Presentation.Nom
                        ' Lines without a product leave the code cell blank and do not fail.
                        If Not IsNothing(_listeLignes(i).Produit) Then
                            feuille.Cells(5 + i, 3).Value = _listeLignes(i).Produit.CodeGescom
                        End If
                        ' Writes the Boolean directly. Column 4 is limited by the VRAI/FAUX list
                        ' validation.
                        feuille.Cells(5 + i, 4).Value = _listeLignes(i).Formule.Obsolete '3


                        'produit nutriment
                        For j As Integer = 0 To _listeLignes(i).ListeNutriments.Count - 1
                            feuille.Cells(5 + i, 5 + j).Value = _listeLignes(i).ListeNutriments(j).Valeur '1
                        Next

                        'produit mode d'emploie
                        For j As Integer = 0 To _listeLignes(i).ListeModeEmploie.Count - 1
                            feuille.Cells(5 + i, 5 + _listeLignes(i).ListeNutriments.Count + j).Value = _listeLignes(i).ListeModeEmploie(j).Valeur '1
                        Next

                        'produit base
                        feuille.Cells(5 + i, 5 + _listeLignes(i).ListeNutriments.Count + _listeLignes(i).ListeModeEmploie.Count).Value = _listeLignes(i).Base.Nom '1

                        For j As Integer = 0 To ConfigMineral.MaxMixes() - 1
                            ' Mix slot j goes in column 6+N+M+j, and RenvoieNomMix returns "" for
                            ' an unused slot.
                            feuille.Cells(5 + i, 5 + _listeLignes(i).ListeNutriments.Count + _listeLignes(i).ListeModeEmploie.Count + 1 + j).Value = RenvoieNomMix(_listeLignes(i), j)  '1
                        Next

                        ' Obsolete rows are greyed from column 5 to the last mix column. The first
                        ' four identifying columns keep the product style.
                        If _listeLignes(i).Formule.Obsolete Then
                            Dim stylebox8 As Object
                            stylebox8 = feuille.Range(feuille.Cells(5 + i, 5), feuille.Cells(5 + i, 5 + _listeLignes(i).ListeNutriments.Count + _listeLignes(i).ListeModeEmploie.Count + ConfigMineral.MaxMixes()))
                            stylebox8.Style = "Obsolete"
                        End If

                    Next
                    ' Hides the code row so that only the readable headers show. The codes remain
                    ' in the file.
                    feuille.Rows(1).Hidden = True

                    ' Widens only the fixed identifying columns. Nutrient and mix columns keep
                    ' Excel's default width.
                    feuille.Columns(1).ColumnWidth = 21
                    feuille.Columns(2).ColumnWidth = 21
                    feuille.Columns(3).ColumnWidth = 18
                End If
            End If
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionApplication.EcritLog(ex.Message)
            GestionApplication.EnvoieLog(True, False)

            Return False
        End Try
    End Function


    ''' <summary>
    ''' Limits every mix cell, rows 5 to 200 and columns 6+N+M to 5+N+M+MaxMixes, to a dropdown
    ''' taken from the mix names in Références column C.
    ''' </summary>
    Private Sub AjouterValidationMixes(ByVal feuille As Object)
        Dim xlrRangeFormula As Object = feuille.Range(feuille.Cells(5, 5 + _ligneEntete.ListeNutriments.Count + _ligneEntete.ListeModeEmploie.Count + 1), feuille.Cells(200, 5 + _ligneEntete.ListeNutriments.Count + _ligneEntete.ListeModeEmploie.Count + ConfigMineral.MaxMixes()))
        Dim sProducts As String = ""
        For Each Product In _listeMixes
            sProducts &= Product.Nom & ","
        Next
        If sProducts.Length > 0 Then
            sProducts = Left(sProducts, sProducts.Length - 1)
        End If
        ' Existing validation is deleted first, because Add fails on a range that already has one.
        ' For example, with 5 mixes the source is "=Références!$C$2:$C$6", matching
        ' PrintReferences starting at row 2.
        With xlrRangeFormula.Validation
            .Delete()
            ' Set rule and input message
            .Add(Type:=3, AlertStyle:=1, Operator:=1, Formula1:="=Références!$C$2:$C$" & (_listeMixes.Count + 1))
            .IgnoreBlank = True
            .InCellDropdown = True
            .InputTitle = ""
            .ErrorTitle = ""
            .InputMessage = ""
            .ErrorMessage = ""
            .ShowInput = True
            .ShowError = True
        End With
    End Sub

    ''' <summary>
    ''' Applies the same list rule to the single base column 5+N+M, rows 5 to 200, sourced from
    ''' Références column A, with a range one row longer than the number of bases.
    ''' </summary>
    Private Sub AjouterValidationBase(ByVal feuille As Object)
        Dim xlrRangeFormula As Object = feuille.Range(feuille.Cells(5, 5 + _ligneEntete.ListeNutriments.Count + _ligneEntete.ListeModeEmploie.Count), feuille.Cells(200, 5 + _ligneEntete.ListeNutriments.Count + _ligneEntete.ListeModeEmploie.Count))
        Dim sProducts As String = ""
        For Each Product In _listeBases
            sProducts &= Product.Nom & ","
        Next
        If sProducts.Length > 0 Then
            sProducts = Left(sProducts, sProducts.Length - 1)
        End If

        With xlrRangeFormula.Validation
            .Delete()
            ' Set rule and input message
            .Add(Type:=3, AlertStyle:=1, Operator:=1, Formula1:="=Références!$A$2:$A$" & (_listeBases.Count + 1))
            .IgnoreBlank = True
            .InCellDropdown = True
            .InputTitle = ""
            .ErrorTitle = ""
            .InputMessage = ""
            .ErrorMessage = ""
            .ShowInput = True
            .ShowError = True
        End With
    End Sub

    ''' <summary>
    ''' Presentation cells in column 2 get a dropdown from Références column E, sized as
    ''' _listePresentations.Count + 1.
    ''' </summary>
    Private Sub AjouterValidationPresentation(ByVal feuille As Object)
        Dim xlrRangeFormula As Object = feuille.Range(feuille.Cells(5, 2), feuille.Cells(200, 2))

        With xlrRangeFormula.Validation
            .Delete()
            ' Set rule and input message
            .Add(Type:=3, AlertStyle:=1, Operator:=1, Formula1:="=Références!$E$2:$E$" & (_listePresentations.Count + 1))
            .IgnoreBlank = True
            .InCellDropdown = True
            .InputTitle = ""
            .ErrorTitle = ""
            .InputMessage = ""
            .ErrorMessage = ""
            .ShowInput = True
            .ShowError = True
        End With
    End Sub

    ''' <summary>
    ''' Column 4, rows 5 to 200, only accepts the two listed values.
    ''' </summary>
    Private Sub AjouterValidationObsolete(ByVal feuille As Object)
        Dim xlrRangeFormula As Object = feuille.Range(feuille.Cells(5, 4), feuille.Cells(200, 4))

        With xlrRangeFormula.Validation
            .Delete()
            ' The list is given inline instead of as a range. These are the French Boolean names,
            ' which match how a written Boolean appears under a French Excel.
            .Add(Type:=3, AlertStyle:=1, Operator:=1, Formula1:="VRAI,FAUX")
            .IgnoreBlank = True
            .InCellDropdown = True
            .InputTitle = ""
            .ErrorTitle = ""
            .InputMessage = ""
            .ErrorMessage = ""
            .ShowInput = True
            .ShowError = True
        End With
    End Sub


    ''' <summary>
    ''' Reads the mix number from the decimal digits of CodeFormule: digit noMix gives the 1-based
    ''' position in _listeMixes. For example, CodeFormule 203 gives "203", so slot 0 returns the
    ''' name of mix 2, slot 1 returns "" for digit 0, and slot 3 is out of range, caught, and
    ''' returns "".
    ''' </summary>
    Private Function RenvoieNomMix(ligne As EvremexLigne, noMix As Integer) As String
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim res As String = ""
        Try
            Dim formuleMix As String = ligne.Formule.CodeFormule.ToString()

            ' A formula code of 0 means no mixes at all, so every slot is blank.
            If ligne.Formule.CodeFormule = 0 Then
                Return ""
            End If

            'on récupère le code du mix en cours
            Dim codeMix As Integer = Val(formuleMix(noMix))

            ' A zero digit marks an empty slot.
            If codeMix = 0 Then
                Return ""
            End If


            ' The loop amounts to using _listeMixes(codeMix - 1). A digit larger than the list
            ' count finds no match and falls through to "".
            For j As Integer = 0 To _listeMixes.Count - 1
                If codeMix = j + 1 Then
                    Return _listeMixes(j).Nom
                End If
            Next
        Catch ex As Exception
        End Try

        ' Reached on no match or on any caught error, such as a slot index past the last digit.
        ' The caller then writes an empty cell.
        Return res
    End Function

End Class
End Namespace
