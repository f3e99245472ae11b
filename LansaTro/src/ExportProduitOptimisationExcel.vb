' Builds an Excel workbook from product optimisation data by driving Excel through late-bound COM
' automation. ExtraireCDCLibra is the entry point: it loads the CDC when none is given and copies
' it and the model into this class and its base. It then clears the target file, sets fileExcel
' and the product, and calls GenererFichierExcel. That method starts Excel, adds a workbook and
' hands it to the subclass's GenererFichierExtraction to fill. It then saves to fileExcel, closes
' everything and quits Excel, so fileExcel and the product must be set before it runs. The style
' and cell helpers are for subclasses to use while filling the sheet.
Imports System.Windows.Input
Imports System.Drawing
Imports System.Collections.Generic
Imports System.LINQ
Imports LansaTro.Produits.Model

Public MustInherit Class ExportProduitOptimisationExcel
    Inherits ExportProduitOptimisation


#Region " Generer "

#Region " Excel "


    ''' <summary>
    ''' Hook that fills the new workbook. GenererFichierExcel ignores the Boolean it returns and
    ''' counts the call as successful only if it does not throw.
    ''' </summary>
    Friend MustOverride Function GenererFichierExtraction(ByVal wb As Object) As Boolean


#Region " Integration des données sur un fichier Excel "
#End Region
    ''' <summary>
    ''' Integration des données sur un fichier Excel
    ''' </summary>
    Private Function GenererFichierExcel(ByVal libra As Boolean) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' The outer Try is a last resort, so every return path, including this one, resets the
        ' cursor to Arrow and reports failure as False.
        Try
            Mouse.OverrideCursor = Cursors.Wait
            Dim _oExcel As Object = Nothing
            Dim _oBooks As Object
            Dim _oBook As Object
            Dim liste As List(Of String) = New List(Of String)()
            ' 51, the xlsx workbook format, is passed to SaveAs as FileFormat only when
            ' VERSION_EXCEL is "2007" or "2010". Other versions save in Excel's default format.
            Dim formatSave As Integer = 51
            ' oksave becomes True only when the extraction hook returns without throwing, and a
            ' later save or close failure sets it back to False.
            Dim oksave As Boolean = False
            Dim ok As Boolean = True

            Try
                'Start Excel and get Application object.
                GestionApplication.EcritLog("J'essaie de creer un istance d'excel")
                ' Fails when no Excel automation server is registered. The catch leaves _oExcel as
                ' Nothing and ok False, which leads to the translated message box and a False
                ' return.
                _oExcel = CreateObject("Excel.Application")
                GestionApplication.EcritLog("Excel app est creé")

            Catch ex As Exception
                GestionApplication.EcritLog("L'objet n'etait pas cree")
                Mouse.OverrideCursor = Cursors.Arrow
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                ok = False
            End Try

            If ok AndAlso Not IsNothing(_oExcel) Then
                Try
                    'Get a new workbook.
                    GestionApplication.EcritLog("Je recoit la liste des workbooks")
                    _oBooks = _oExcel.Workbooks
                    If Not IsNothing(_oBooks) Then
                        GestionApplication.EcritLog("La liste des workbooks n'est pas vide")
                        _oBook = _oExcel.Workbooks.Add
                        GestionApplication.EcritLog("Workbook a été ajouté")
                        Try
                            ' If the hook throws, the save below is still attempted, so a
                            ' partially filled workbook may be written even though the method
                            ' returns False.
                            GenererFichierExtraction(_oBook)
                            oksave = True
                        Catch exP As Exception
                            GestionApplication.EcritLog("Exception d'impression")
                            Mouse.OverrideCursor = Cursors.Arrow
                            Logger.ErrorMessage(exP, System.Reflection.MethodBase.GetCurrentMethod())
                            GestionApplication.EcritLog(exP.Message)
                            GestionApplication.EnvoieLog(True, False)
                            oksave = False
                        End Try

                        Try
                            If Not IsNothing(_oBook) Then
                                GestionApplication.EcritLog("J'essai de sauvegarder")
                                If Declarations.VERSION_EXCEL = "2007" Or Declarations.VERSION_EXCEL = "2010" Then
                                    ' The named FILEFORMAT argument is only valid through late
                                    ' binding because _oBook is typed Object.
                                    _oBook.SaveAs(FileName:=fileExcel, FILEFORMAT:=formatSave)
                                Else
                                    _oBook.SaveAs(FileName:=fileExcel)
                                End If

                                GestionApplication.EcritLog("Le fichier est sauvegarde")
                                ' False tells Excel not to save again, since SaveAs has already
                                ' written the file.
                                _oBook.Close(False)
                                'Ferme le fichier 
                                FunctionsApplication.ReleaseObject(_oBook)
                                GestionApplication.EcritLog("Woorkbook est ferme")
                                _oBooks.Close()
                                FunctionsApplication.ReleaseObject(_oBooks)
                                GestionApplication.EcritLog("Woorkbooks sont ferme")
                            End If
                        Catch exS As Exception
                            GestionApplication.EcritLog("Exception de fermeture")
                            ' Best-effort cleanup: closing the workbook may itself fail after a
                            ' save error, so any second exception is swallowed to keep the
                            ' original one for logging.
                            Try
                                If Not IsNothing(_oBook) Then
                                    _oBook.Close(False)
                                    FunctionsApplication.ReleaseObject(_oBook)
                                End If
                            Catch
                            End Try
                            Mouse.OverrideCursor = Cursors.Arrow
                            Logger.ErrorMessage(exS, System.Reflection.MethodBase.GetCurrentMethod())
                            GestionApplication.EcritLog(exS.Message)
                            GestionApplication.EnvoieLog(True, False)
                            oksave = False
                        End Try
                    Else
                        GestionApplication.EcritLog("La liste des workbooks est vide")
                    End If


                Catch ex3 As Exception
                    GestionApplication.EcritLog("Impossible de recevoir la liste des workbooks")
                    Logger.ErrorWithoutMessage(ex3, System.Reflection.MethodBase.GetCurrentMethod())
                    oksave = False
                End Try
                ' Reached after any outcome of the workbook steps, because their exceptions are
                ' caught above, so the Excel instance is quit whether or not the file was
                ' produced.
                GestionApplication.EcritLog("Je ferme excel")
                'Quitte Excel
                _oExcel.QUIT()
                'Ferme Excel
                FunctionsApplication.ReleaseObject(_oExcel)
                GestionApplication.EcritLog("Excel est ferme")
            Else
                GestionApplication.EcritLog("Impossible de lancer excel")
                Mouse.OverrideCursor = Cursors.Arrow


                FunctionsApplication.MsgBox(GestionTraduction.Traduire("Pas d'Excel pour récupérer ce fichier !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                Return False
            End If
            Mouse.OverrideCursor = Cursors.Arrow
            Return oksave

        Catch ex As Exception
            GestionApplication.EcritLog("Erreur d'excel")
            Mouse.OverrideCursor = Cursors.Arrow
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionApplication.EcritLog(ex.Message)
            GestionApplication.EnvoieLog(True, False)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Registers two named styles in the workbook that owns the sheet. "Entete" is bold white text
    ''' on a green fill, and "Table" is non-bold. ColorTranslator.ToOle converts each .NET colour
    ''' into the OLE colour integer that Excel's Color properties take.
    ''' </summary>
    Friend Sub CreateStyles(feuille As Object)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim st As Object = feuille.Application.ActiveWorkbook.Styles.Add("Entete")
        st.Font.Bold = True
        st.Font.Color = ColorTranslator.ToOle(System.Drawing.Color.White)
        st.Interior.Color = ColorTranslator.ToOle(System.Drawing.Color.FromArgb(133, 179, 63))
        st.HorizontalAlignment = -4108
        st.VerticalAlignment = 2


        st = feuille.Application.ActiveWorkbook.Styles.Add("Table")
        st.Font.Bold = False

    End Sub

    ''' <summary>
    ''' Creates the "Entete" and "Table" styles like CreateStyles and also applies them to a fixed
    ''' layout. The header cells are A1:B1, D1, D3 and G1:I1, and the raw-material and nutrient
    ''' tables start on row 2 under them.
    ''' </summary>
    Friend Sub SetStyles(feuille As Object, qteNutriments As Integer, qteMP As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim st As Object = feuille.Application.ActiveWorkbook.Styles.Add("Entete")
        st.Font.Bold = True
        st.Font.Color = ColorTranslator.ToOle(System.Drawing.Color.White)
        st.Interior.Color = ColorTranslator.ToOle(System.Drawing.Color.FromArgb(133, 179, 63))
        st.HorizontalAlignment = -4108
        st.VerticalAlignment = 2

        Dim stHeaderT As Object = feuille.Range(feuille.Cells(1, 1), feuille.Cells(1, 2))
        Dim stHeaderM As Object = feuille.Range(feuille.Cells(1, 4), feuille.Cells(1, 4))
        Dim stHeaderB As Object = feuille.Range(feuille.Cells(3, 4), feuille.Cells(3, 4))
        Dim StHeaderN As Object = feuille.Range(feuille.Cells(1, 7), feuille.Cells(1, 9))

        Dim listeHeaders = New List(Of Object)() From {stHeaderT, stHeaderM, stHeaderB, StHeaderN}
        For Each item In listeHeaders
            item.Style = "Entete"
        Next

        st = feuille.Application.ActiveWorkbook.Styles.Add("Table")
        st.Font.Bold = False

        ' The last row is the count plus one because the data starts below the header row. For
        ' example, qteMP = 5 gives A2:B6 and qteNutriments = 3 gives G2:I4. With a count of 0 the
        ' corners are rows 2 and 1, so Excel takes rows 1–2.
        Dim plageMatieresPremieres As Object = feuille.Range(feuille.Cells(2, 1), feuille.Cells(qteMP + 1, 2))
        Dim plageNutriments As Object = feuille.Range(feuille.Cells(2, 7), feuille.Cells(qteNutriments + 1, 9))

        Dim liste = New List(Of Object)() From {plageMatieresPremieres, plageNutriments}

        For Each c As Object In liste
            c.Style = "Table"
            ' A LineStyle of 1 draws a continuous border around every cell of the range, in the
            ' same green as the header fill.
            c.Borders.LineStyle = 1
            c.Borders.Color = ColorTranslator.ToOle(System.Drawing.Color.FromArgb(133, 179, 63))
        Next


        feuille.Columns(1).ColumnWidth = 41
        feuille.Columns(4).ColumnWidth = 40
        feuille.Columns(7).ColumnWidth = 21
        feuille.Range(feuille.Cells(2, 9), feuille.Cells(qteNutriments + 1, 9)).NumberFormat = "0.00"
    End Sub


    ''' <summary>
    ''' Writes one value into a single cell. Errors are logged and the log is sent instead of being
    ''' rethrown, so a subclass filling many cells continues after one fails.
    ''' </summary>
    Friend Sub PrintLigneExcel(feuille As Object, row As Integer, column As Integer, text As String)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            With feuille.Cells(row, column)
                .Value = text
            End With

        Catch ex As Exception
            GestionApplication.EcritLog(ex.Message)
            GestionApplication.EnvoieLog(True, False)
        End Try

    End Sub

    ' Template excel
    Dim templateExcelExtraction As String
    ' Fichier Excel généré
    Dim fileExcel As String
    ''' <summary>
    ''' Set by ExtraireCDCLibra before generation starts. When the caller passes no CDC,
    ''' cdcACalculer holds the one loaded from the base by product id.
    ''' </summary>
    Friend cdcACalculer As EvremexCDC
    Friend model As CDCEleveurModel

    Friend Sub ExtraireCDCLibra(nomFichier As String, produit As LansaTro.Produits.Model.ICompatibiliteProduit, cdcACalculer As EvremexCDC, model As CDCEleveurModel, libra As Boolean, startProcessus As Boolean)
        Try
            ' With no CDC supplied, one is loaded by product id. If that load also returns
            ' Nothing, the user is told and the method returns before any file is touched.
            If IsNothing(cdcACalculer) Then
                Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
                Dim caculateur As New CDCEleveurModel()
                cdcACalculer = caculateur.ChargerFromBase(produit.Id)
                If IsNothing(cdcACalculer) Then
                    FunctionsApplication.MsgBox(GestionTraduction.Traduire("Impossible de charger le produit", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                    Return
                End If
            End If

            Me.cdcACalculer = cdcACalculer
            Me.model = model
            ' The inherited fields of the same names are set too, for the base list builder.
            MyBase.cdcACalculer = cdcACalculer
            MyBase.model = model
            Dim repExecution As String = Declarations.REP_EXECUTABLE & "/Doc/"

            ' Si le répertoire de destination n'existe pas
            If Not System.IO.Directory.Exists(destinationPath) Then
                ' Créer le(s) répertoire(s)
                System.IO.Directory.CreateDirectory(destinationPath)
            End If


            ' Si le fichier cible existe
            If System.IO.File.Exists(destinationPath + destinationFileName) Then
                ' Supprimer le fichier
                System.IO.File.Delete(destinationPath + destinationFileName)
            End If

            ' Plain string concatenation, so destinationPath must already end with a path
            ' separator. The old file was deleted just before, so SaveAs writes to a path where no
            ' file exists.
            fileExcel = destinationPath + destinationFileName

            ' Stored before generation because the overridden GenererFichierExtraction receives
            ' only the workbook and must read the product from this instance.
            Me.produit = produit

            If GenererFichierExcel(libra) Then
                If startProcessus Then
                    ' Opens the saved file with the application the shell associates with it, and
                    ' only after GenererFichierExcel reported success.
                    Process.Start(fileExcel)
                End If
            End If

        Catch ex As Exception
            ' Any failure in preparing the directory, deleting the old file or generating is
            ' logged and sent rather than propagated to the caller.
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionApplication.EcritLog(ex.Message)
            GestionApplication.EnvoieLog(True, False)
        End Try

    End Sub
#End Region

#Region " Autres "

#End Region

#End Region


End Class
