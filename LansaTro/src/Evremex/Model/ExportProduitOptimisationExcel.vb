' Builds an Excel workbook through late-bound COM calls for product optimisation exports.
' ExtraireCDCLibra resolves the recipe parameters, prepares the destination path and calls
' GenererFichierExcel. GenererFichierExcel starts Excel, adds a workbook, hands it to the
' subclass's GenererFichierExtraction, saves it to fileExcel and quits Excel. Subclasses can fill
' sheets with PrintLigneExcel and format them with CreateStyles or SetStyles. The fields
' cdcACalculer, produit and fileExcel are set by ExtraireCDCLibra before generation starts, so
' that call order must hold.
Imports System.Reflection
Imports System.Drawing

Namespace Evremex.Model
Public MustInherit Class ExportProduitOptimisationExcel
    Inherits ExportProduitOptimisation

    ''' <summary>
    ''' Subclasses implement this to write the export's content into the workbook passed in. Its
    ''' Boolean result is ignored by the caller, so only an exception marks the export as failed.
    ''' </summary>
    Friend MustOverride Function GenererFichierExtraction(wb As Object) As Boolean

    ''' <summary>
    ''' Returns True only when the subclass filled the workbook and the save and close steps
    ''' succeeded. Returns False when Excel cannot be started, after showing the user a message box.
    ''' </summary>
    Private Function GenererFichierExcel(libra As Boolean) As Boolean

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait

            ' Declared without a type, so it is an Object and every call on it binds late at run
            ' time.
            Dim xlApp = Nothing

            Dim Workbooks = New List(Of String)

            Dim FORMAT_XLSX = 51

            ' created records whether the file was produced, while IsCreate records whether an
            ' Excel instance could be started.
            Dim created As Boolean = False
            Dim IsCreate As Boolean = True

            ' Start a new workbook 

            Try
                EcritLog("J'essaie de creer un istance d'excel")
                ' Starting Excel by its ProgID throws when it is not installed or registered. The
                ' catch turns that into IsCreate = False, which leads to the message box below.
                xlApp = CreateObject("Excel.Application")
                EcritLog("Excel app est creé")
            Catch ex As System.Exception
                EcritLog("L'objet n'etait pas cree")
                System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow
                ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                IsCreate = False
            End Try

            If (IsCreate AndAlso Not IsNothing(xlApp)) Then

                Try

                    EcritLog("Je recoit la liste des workbooks")
                    Dim xlWorkbooks = xlApp.Workbooks
                    If Not IsNothing(xlWorkbooks) Then
                        EcritLog("La liste des workbooks n'est pas vide")
                        ' The new workbook becomes the active one, which CreateStyles and
                        ' SetStyles rely on because they reach it through
                        ' Application.ActiveWorkbook.
                        Dim xlWorkbook = xlApp.Workbooks.Add()
                        EcritLog("Workbook a été ajouté")
                        'ajout des feuilles de calcul  

                        'Je fais l'impression
                        Try
                            ' An exception from the subclass is logged, but the workbook is still
                            ' saved and closed below. A partially filled file can therefore reach
                            ' disk while the function returns False.
                            GenererFichierExtraction(xlWorkbook)
                            created = True
                        Catch ex As System.Exception
                            EcritLog("Exception d'impression")
                            System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow
                            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                            EcritLog(ex.Message)
                            EnvoieLog()
                            created = False
                        End Try

                        'enregistrer le fichier et quitter excel  
                        Try
                            If Not IsNothing(xlWorkbook) Then
                                EcritLog("J'essai de sauvegarder")
                                ' For the version strings "2007" or "2010" the xlsx format is
                                ' requested explicitly. Any other value lets Excel choose the
                                ' format from its defaults.
                                If VERSION_EXCEL = "2007" Or VERSION_EXCEL = "2010" Then
                                    xlWorkbook.SaveAs(FileName:=fileExcel, FILEFORMAT:=FORMAT_XLSX)
                                Else
                                    xlWorkbook.SaveAs(FileName:=fileExcel)
                                End If
                                EcritLog("Le fichier est sauvegarde")
                                ' Close(False) closes without prompting, since the file was just
                                ' saved. ReleaseObject then drops the COM reference so the Excel
                                ' process can end after Quit.
                                xlWorkbook.Close(False)
                                ReleaseObject(xlWorkbook)
                                EcritLog("Woorkbook est ferme")
                                xlWorkbooks.Close()
                                ReleaseObject(xlWorkbooks)
                                EcritLog("Woorkbooks sont ferme")
                            End If
                        Catch ex As System.Exception
                            EcritLog("Exception de fermeture")
                            ' This close is best effort and swallows its own errors, so the
                            ' exception reported is the one from the save or close.
                            Try
                                If Not IsNothing(xlWorkbook) Then
                                    xlWorkbook.Close(False)
                                    ReleaseObject(xlWorkbook)
                                End If
                            Catch
                            End Try
                            System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow
                            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                            EcritLog(ex.Message)
                            EnvoieLog()
                            created = False
                        End Try
                    Else
                        EcritLog("La liste des workbooks est vide")
                    End If
                Catch ex As System.Exception
                    EcritLog("Impossible de recevoir la liste des workbooks")
                    ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                    created = False
                End Try

                EcritLog("Je ferme excel")
                ' Quit runs whether the workbook steps succeeded or failed, so Excel is not left
                ' running once a workbook was attempted.
                xlApp.QUIT()
                ReleaseObject(xlApp)
                EcritLog("Excel est ferme")

            Else
                EcritLog("Impossible de lancer excel")
                System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow
                MsgBox(Traduire("Pas d'Excel pour récupérer ce fichier !"))
                Return False
            End If

            System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow

            Return created

        Catch ex As System.Exception
            EcritLog("Erreur d'excel")
            System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            EcritLog(ex.Message)
            EnvoieLog()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds the "Entete" and "Table" named styles to the active workbook without applying them.
    ''' Both this method and SetStyles add the same style names, so only one of them should run on a
    ''' given workbook.
    ''' </summary>
    Friend Sub CreateStyles(feuille As Object)

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim xlStyleEntete = feuille.Application.ActiveWorkbook.Styles.Add("Entete")
        xlStyleEntete.Font.Bold = True
        ' ColorTranslator.ToOle produces the OLE colour integer that Excel's Color properties
        ' expect.
        xlStyleEntete.Font.Color = ColorTranslator.ToOle(Color.White)
        xlStyleEntete.Interior.Color = ColorTranslator.ToOle(Color.FromArgb(133, 179, 63))
        xlStyleEntete.HorizontalAlignment = -4108
        xlStyleEntete.VerticalAlignment = 2


        Dim xlStyleTable = feuille.Application.ActiveWorkbook.Styles.Add("Table")
        xlStyleTable.Font.Bold = False

    End Sub

    ''' <summary>
    ''' Applies the header style to three two-column blocks (A1:B1, D1:E1 and G1:H1). It then
    ''' applies the table style with green borders to the bodies under A:B and G:H, sized by qteMP
    ''' and qteNutriments. No body is styled under D:E.
    ''' </summary>
    Friend Sub SetStyles(feuille As Object, qteNutriments As Integer, qteMP As Integer)

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim xlStyleEntete = feuille.Application.ActiveWorkbook.Styles.Add("Entete")
        xlStyleEntete.Font.Bold = True
        xlStyleEntete.Font.Color = ColorTranslator.ToOle(Color.White)
        xlStyleEntete.Interior.Color = ColorTranslator.ToOle(Color.FromArgb(133, 179, 63))
        xlStyleEntete.HorizontalAlignment = -4108
        xlStyleEntete.VerticalAlignment = 2
        Dim xlCellNom As Object = feuille.Range(feuille.Cells(1, 1), feuille.Cells(1, 2))
        Dim xlCellRecette As Object = feuille.Range(feuille.Cells(1, 4), feuille.Cells(1, 5))
        Dim xlCellMP As Object = feuille.Range(feuille.Cells(1, 7), feuille.Cells(1, 8))

        For Each xlCell As Object In {xlCellNom, xlCellRecette, xlCellMP}
            xlCell.Style = "Entete"
        Next

        Dim xlStyleTable = feuille.Application.ActiveWorkbook.Styles.Add("Table")
        xlStyleTable.Font.Bold = False
        ' The table body starts under the header. For example, qteMP = 3 covers rows 2 to 4. With
        ' 0, only row 2 is covered, so the header row keeps its style.
        Dim xlCellRecetteQte As Object = feuille.Range(feuille.Cells(2, 1), feuille.Cells(Math.Max(qteMP, 1) + 1, 2))
        ' Follows the same sizing rule as the block above. For example, qteNutriments = 5 covers
        ' G2:H6.
        Dim xlCellNutriQte As Object = feuille.Range(feuille.Cells(2, 7), feuille.Cells(Math.Max(qteNutriments, 1) + 1, 8))


        For Each xlCell As Object In {xlCellRecetteQte, xlCellNutriQte}
            xlCell.Style = "Table"
            xlCell.Borders.LineStyle = 1
            xlCell.Borders.Color = ColorTranslator.ToOle(Color.FromArgb(133, 179, 63))
        Next


        ' Widths are in Excel character units. Only column 7 of the G:H block is widened.
        feuille.Columns(1).ColumnWidth = 41
        feuille.Columns(2).ColumnWidth = 41
        feuille.Columns(7).ColumnWidth = 21

    End Sub

    ''' <summary>
    ''' écrit une ligne dans le fichier excel
    ''' </summary>
    ''' <param name="feuille">Where write</param>
    ''' <param name="text">what to write</param>
    Friend Sub PrintLigneExcel(feuille As Object, row As Integer, column As Integer, text As String)

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            ' Row and column are 1-based Excel indices. A failure is logged and sent but not
            ' rethrown, so one bad cell does not stop the rest of the export.
            feuille.Cells(row, column).Value = text
        Catch ex As System.Exception
            EcritLog(ex.Message)
            EnvoieLog()
        End Try

    End Sub

    ''' <summary>
    ''' Méthode utilisée lors de la demande d'extraction
    ''' </summary>
    Friend Sub ExtraireCDCLibra(nomFichier As String, produit As LansaTro.Produits.Model.ICompatibiliteProduit, cdcACalculer As LansaTro.Evremex.DAO.EvremexRecetteParametres, libra As Boolean, startProcessus As Boolean)

        Try


            ' When no parameters are passed, the product's current ones are used instead. If
            ' produit itself is Nothing, the resulting exception goes to the catch at the end.
            If IsNothing(cdcACalculer) Then
                EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
                cdcACalculer = produit.EvremexEnCours
                If IsNothing(cdcACalculer) Then
                    MsgBox(Traduire("Impossible de charger le produit"))
                    Return
                End If
            End If

            ' Stored on the instance because GenererFichierExcel receives none of these values as
            ' arguments.
            Me.cdcACalculer = cdcACalculer

            Dim repOrigine As String = REP_EXECUTABLE & "/Doc/"
            ' The directory is created if it is missing, and an existing file of the same name is
            ' deleted before saving. Because the path is built by plain concatenation,
            ' destinationPath must end with a separator.
            If Not IO.Directory.Exists(destinationPath) Then IO.Directory.CreateDirectory(destinationPath)

            'creation du fichier excel
            If IO.File.Exists(destinationPath & destinationFileName) Then IO.File.Delete(destinationPath & destinationFileName)

            fileExcel = destinationPath & destinationFileName
            Me.produit = produit

            'creation du fichier
            If GenererFichierExcel(libra) Then

                If startProcessus Then
                    ' The file is started only when generation returned True, so a failed or
                    ' partial export is never opened.
                    Process.Start(fileExcel)
                End If

            End If

        Catch ex As System.Exception
            ' Errors from the path and file steps end up here and are reported and logged. Nothing
            ' is rethrown to the caller.
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            EcritLog(ex.Message)
            EnvoieLog()
        End Try

    End Sub

End Class
End Namespace
