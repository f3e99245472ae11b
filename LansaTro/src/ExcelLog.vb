''' <summary>
''' Exports a ration to a temporary Excel workbook through late-bound COM automation, then opens the
''' saved file. LogRation is the entry point. It stores the ration, attaches to Excel or starts it,
''' writes a header row on the first sheet, and then adds a parameters sheet, a criteria sheet and a
''' ration sheet in that order. The ration sheet is filled indirectly: PrintRation points shared
''' fields at the new sheet and raises a flag while the ration recalculates, and AddRationLigne
''' appends a row only while that flag is set. All of this state lives in the one lazily created
''' shared instance.
''' </summary>
Public Class ExcelLog
#Region "Singleton"
    ''' <summary>
    ''' ExecutionAndPublication lets only one thread build the instance, even when several threads
    ''' read Instance at the same time.
    ''' </summary>
    Private Shared ReadOnly _instance As Lazy(Of ExcelLog) _
            = New Lazy(Of ExcelLog)(Function() New ExcelLog(), Threading.LazyThreadSafetyMode.ExecutionAndPublication)

    Public Shared ReadOnly Property Instance As ExcelLog
        Get
            Return _instance.Value
        End Get
    End Property
#End Region

    Private rationEnCours As Ration
    ''' <summary>
    ''' The target sheet and row cursor used by AddRationLigne; they only mean something between
    ''' PrintRation setting them and the flag being cleared.
    ''' </summary>
    Private _feuilleEnCours As Object
    Private _enteteEnCours As String
    Private _valeurEnCours As String
    Private _counterEnCours As Integer
    ''' <summary>
    ''' Gates AddRationLigne; it stays false except during PrintRation's recalculation.
    ''' </summary>
    Private _printEnCours As Boolean = False

    Public Sub LogRation(ration As Ration)
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        rationEnCours = ration
        Dim fic As New Microsoft.Win32.OpenFileDialog
        Dim cheminFichier As String = ""

        Dim Erreur As Boolean

        Dim formatExcel As Integer

        Dim ws As Object

        Dim ListChamps As New List(Of String)

        Dim excelApp As Object
        Dim fichierTemp As String

        Dim Objexcel_Charg As Boolean

        ' The output file is removed first; if it cannot be deleted, the user sees the error
        ' message and the export stops.
        fichierTemp = REP_TEMP + "test.xls"
        If FileSystem.Dir(fichierTemp) <> "" Then
            Try
                FileSystem.Kill(fichierTemp)
            Catch ex As Exception
                FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
                Exit Sub
            End Try
        End If

        formatExcel = 56
        Dim ok As Boolean = True
        Objexcel_Charg = False
        Dim close As Boolean
        Try
            Erreur = False
            ' GetObject with no path attaches to an Excel that is already running; any failure
            ' here, including one from ControleVersionExcel, falls through to starting a new
            ' instance.
            excelApp = GetObject(, "Excel.Application")
            ControleVersionExcel(excelApp)
        Catch ex As Exception
            Erreur = True
        End Try

        If Erreur = True Then
            ' Démarrer une nouvelle application Excel.
            Try
                excelApp = CreateObject("Excel.Application")
                ' Records that this method started Excel, so the Finally block quits only an
                ' instance it created and leaves an Excel the user already had open.
                Objexcel_Charg = True
            Catch ex As Exception
                ok = False
            End Try
        End If
        If ok = True Then
            ' Header labels go on the first sheet of the new workbook; column 3 is left blank.
            excelApp.Workbooks.Add()
            ws = excelApp.ActiveSheet
            ws.Cells(1, 1).Value = "texte_fr"
            ws.Cells(1, 2).Value = "Code"
            ws.Cells(1, 4).Value = "Nom_table"
            ws.Cells(1, 5).Value = "Langue"
            ws.Cells(1, 6).Value = "Marque"
            ws.Cells(1, 7).Value = "Nom_champ"
            Try
                ' Sheets.Add inserts before the active sheet, so the tabs end up ordered Ration,
                ' Critères, Calcul, then the header sheet.
                PrintCalculParametres(excelApp)
                PrintCalculCriteres(excelApp)
                PrintRation(excelApp)
                If VERSION_EXCEL = "2007" Or VERSION_EXCEL = "2010" Then
                    excelApp.ActiveWorkbook.SaveAs(FileName:=fichierTemp, FILEFORMAT:=formatExcel)
                Else
                    excelApp.ActiveWorkbook.SaveAs(FileName:=fichierTemp)
                End If
                excelApp.ActiveWorkbook.Close(False)
            Finally
                ' The flag is also cleared here, so a failure during recalculation cannot leave
                ' AddRationLigne writing into a workbook that is being closed.
                _printEnCours = False
                If Objexcel_Charg = True Then
                    excelApp.DisplayAlerts = False
                    excelApp.QUIT()
                    ReleaseObject(excelApp)
                End If
            End Try
            ' This is reached only when saving succeeded; an exception above propagates after the
            ' cleanup and skips the opening of the file.
            Process.Start(fichierTemp)
            close = True
        Else
            FunctionsApplication.MsgBox(Traduire("Impossible de trouver EXCEL sur ce PC !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
        End If
    End Sub

    Private Sub PrintCalculParametres(excel As Object)
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Fills rows 1 to 7 of the Calcul sheet, one label and value pair per row.
        Dim counter As Integer = 1
        Dim sheet As Object = excel.ActiveWorkbook.Sheets.Add()
        sheet.Name = "Calcul"
        AddInfo(sheet, "Eleveur", rationEnCours.EleveurX.Nom_exploitation, counter)
        AddInfo(sheet, "Atelier", rationEnCours.ProductionX.AtelierX.Nom, counter)
        AddInfo(sheet, "Production", rationEnCours.ProductionX.Nom, counter)
        AddInfo(sheet, "Race", rationEnCours.RaceX.Nom, counter)
        AddInfo(sheet, "Niveau", rationEnCours.NiveauX.Nom, counter)
        AddInfo(sheet, "Ideal System", CStr(rationEnCours.CorrectionViewModel.IdealSystem.Value), counter)
        AddInfo(sheet, "Dispertion elevee", CStr(rationEnCours.Dispersion_elevee.Value), counter)
    End Sub

    ''' <summary>
    ''' Writes the label in column 1 and the value in column 2 of row counter, then advances counter
    ''' by reference so that successive calls stack rows; counter 3 writes row 3 and leaves 4.
    ''' </summary>
    Private Sub AddInfo(feuille As Object, entete As String, valeur As String, ByRef counter As Integer)
        feuille.Cells(counter, 1).Value = entete
        feuille.Cells(counter, 2).Value = valeur
        counter += 1
    End Sub

    Private Sub PrintCalculCriteres(excel As Object)
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim counter As Integer = 1
        Dim sheet As Object = excel.ActiveWorkbook.Sheets.Add()
        sheet.Name = "Critères"
        ' The three lists share counter, so each section starts directly below the previous one.
        PrintListeCriteres(sheet, "Criteres production", rationEnCours.CriteresViewModel.ListeCalculCritere, counter)
        PrintListeCriteres(sheet, "Criteres éconimiques", rationEnCours.CriteresViewModel.ListeCalculCritereEconomique, counter)
        PrintListeCriteres(sheet, "Criteres élevage", rationEnCours.CriteresViewModel.ListeCalculCritereElevage, counter)
    End Sub

    Private Sub PrintListeCriteres(feuille As Object, nom As String, list As IList, ByRef counter As Integer)
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' An empty list adds nothing; otherwise it writes a title row, one row per criterion and a
        ' blank separator, so two criteria starting at row 1 fill rows 1 to 4 and leave counter at
        ' 5.
        If list.Count > 0 Then
            AddInfo(feuille, nom, "", counter)
            For Each critereTemp As Object In list
                Dim nomCritere As String
                ' Items are late-bound; anything that is neither of the first two types is read as
                ' having CritereElevageX.
                If TypeOf (critereTemp) Is CalculCritere Then
                    nomCritere = critereTemp.CritereX.Nom
                ElseIf TypeOf (critereTemp) Is CalculCritereEconomique Then
                    nomCritere = critereTemp.CritereEconomiqueX.Nom
                Else
                    nomCritere = critereTemp.CritereElevageX.Nom
                End If
                AddInfo(feuille, nomCritere, critereTemp.Valeur, counter)
            Next
            AddInfo(feuille, "", "", counter)
        End If
    End Sub

    Private Sub PrintRation(excel As Object)
        Dim counter As Integer = 1
        Dim sheet As Object = excel.ActiveWorkbook.Sheets.Add()
        sheet.Name = "Ration"
        ' Publishes the sheet and a fresh row-1 cursor for AddRationLigne, which writes only while
        ' the flag is raised around RecalculeTout.
        _feuilleEnCours = sheet
        _counterEnCours = counter
        _printEnCours = True
        rationEnCours.RecalculeTout()
        _printEnCours = False
    End Sub

    Public Sub AddRationLigne(textLog As String)
        ' Calls made outside a PrintRation pass are ignored; each accepted line takes column 1 of
        ' the next row.
        If _printEnCours = True Then
            AddInfo(_feuilleEnCours, textLog, "", _counterEnCours)
        End If
    End Sub

End Class
