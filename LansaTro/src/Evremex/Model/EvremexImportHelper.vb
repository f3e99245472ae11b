' Reads a sheet of mineral formulas through Excel automation and turns each data row into an
' EvremexImportHelper stored in listeProduits. ImporterFormules lets the user pick a workbook.
' RecupererFichiers then attaches to Excel or starts it, and opens that workbook.
' ImporterFichierEvremex parses the workbook's first sheet. Parsing maps the sheet's columns onto
' the nutrient, Atelier, Base, Mix and Presentation lists given to the constructor, so those lists
' must be filled before ImporterFormules is called. Each parse replaces listeProduits with a new
' list, and a parse that fails part way can leave that list partly filled.
Imports Caltalin
Imports LansaTro.Evremex.DAO

Namespace Evremex.Model
    Public Class EvremexImport

        ''' <summary>
        ''' Full path chosen in the dialog; RecupererFichiers compares it with workbooks already
        ''' open in Excel, or opens it.
        ''' </summary>
        Private _fileExcel As String
        Private _listeProduits As List(Of EvremexImportHelper)
        ''' <summary>
        ''' Nutrients in database order; each product's ListeNutriments gets one slot per entry, in
        ''' this same order.
        ''' </summary>
        Private _listeNutriments As List(Of LansaTro.Nutriment)

        Private _listeAteliers As List(Of Atelier)
        Private _listeBases As List(Of Base)
        Private _listeMixes As List(Of Mix)
        Private _listePresentations As List(Of Presentation)
        ''' <summary>
        ''' Codes of _listeNutriments in the same order, taken once at construction.
        ''' </summary>
        Private _ordreNutrimetsBase As List(Of Integer)
        ''' <summary>
        ''' For each nutrient category column of the sheet, in sheet order, the index in
        ''' _listeNutriments of the nutrient with that header code; rebuilt on every parse.
        ''' </summary>
        Private _ordreCorrespondance As List(Of Integer)
        Public Property listeProduits As List(Of EvremexImportHelper)
            Get
                Return _listeProduits
            End Get
            Set(value As List(Of EvremexImportHelper))
                _listeProduits = value
            End Set
        End Property


        Public Property ListeNutriments As List(Of LansaTro.Nutriment)
            Get
                Return _listeNutriments
            End Get
            Set(value As List(Of LansaTro.Nutriment))
                _listeNutriments = value
            End Set
        End Property

        Public Sub New(nutriments As List(Of LansaTro.Nutriment), listeAteliers As List(Of Atelier), _
                       listeBases As List(Of Base), _
                       listeMixes As List(Of Mix), _
                       listePresentations As List(Of Presentation))
            _listeNutriments = nutriments
            _ordreNutrimetsBase = (From source In _listeNutriments Select source.Code_nutriment).ToList

            _listeAteliers = listeAteliers
            _listeBases = listeBases
            _listeMixes = listeMixes
            _listePresentations = listePresentations

        End Sub

        ''' <summary>
        ''' Returns True only when a file was chosen and fully parsed. Cancelling the dialog, a
        ''' missing Excel and a parse failure all return False, and any message shown comes from the
        ''' methods below.
        ''' </summary>
        Friend Function ImporterFormules() As Boolean
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

            'lance le dialogue de selection des fichiers
            Dim fileDia = New Microsoft.Win32.OpenFileDialog

            Try
                Try

                    With fileDia
                        .Filter = "Fichiers Excel (*.xlsx *.xls)|*.xlsx;*.xls"
                        .FilterIndex = 0
                        .Multiselect = False
                        .Title = GestionTraduction.Traduire("Choisissez un fichier", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant)
                        .InitialDirectory = IO.Path.GetFullPath(Declarations.REP_BUREAU)
                    End With

                    ' ShowDialog returns a nullable Boolean, and only True (a file chosen and
                    ' confirmed) goes on.
                    If fileDia.ShowDialog Then
                        ' These read the dialog's validation options, which are on by default and
                        ' make the dialog itself refuse a path or file that does not exist.
                        If fileDia.CheckPathExists Then
                            If (fileDia.CheckFileExists) Then
                                ' The wait cursor stays until one of the Arrow assignments resets
                                ' it.
                                System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
                                _fileExcel = fileDia.FileName

                                If RecupererFichiers() Then
                                    System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow
                                    FunctionsApplication.MsgBox(GestionTraduction.Traduire("Récupération terminée !", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant), MsgBoxStyle.OkOnly, Nothing)
                                    Return True
                                End If


                            End If
                        End If
                    End If


                Catch ex As Exception
                    System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow
                    Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                End Try
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            End Try
            ' Reached on cancel and on every failure, so the wait cursor is reset before False is
            ' returned.
            System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow
            Return False
        End Function

        ''' <summary>
        ''' Returns True only when ImporterFichierEvremex returned True. Excel is used through late
        ''' binding: a running instance is reused, otherwise a new one is started and later quit. If
        ''' Excel cannot be started at all, the user is told and False is returned.
        ''' </summary>
        Private Function RecupererFichiers() As Boolean

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

            Dim feuillesRation As Object

            Dim LibWasNotLoaded As Boolean = False
            Dim doesExcelExist As Boolean = True
            Dim BibliothèqueChargée As Boolean = False

            Dim ErreurRecup As Boolean = False

            Dim objBook As Object = Nothing
            Dim dejaOuvert As Boolean = False

            Try
                Dim range As Object

                Dim ObjXll As Object = Nothing

                Dim NombreLignes As Integer
                Dim NombreColonnes As Integer


                Try

                    ' GetObject with only a class name attaches to a running Excel and throws when
                    ' none is running; that exception is the signal to start one.
                    ObjXll = GetObject(, "Excel.Application")

                Catch ex As Exception
                    LibWasNotLoaded = True
                End Try

                If (LibWasNotLoaded) Then
                    Try
                        ObjXll = CreateObject("Excel.Application")
                        ' Records that this method started the Excel instance, so only an instance
                        ' it started is quit at the end and a user's own Excel session stays open.
                        BibliothèqueChargée = True
                    Catch ex As Exception 'bibliothèque non chargée
                        doesExcelExist = False
                    End Try
                End If

                If doesExcelExist Then

                    Try

                        For Each wb In ObjXll.Workbooks
                            ' Full paths are compared case-insensitively, so a workbook the user
                            ' already has open is reused instead of being opened again.
                            If String.Equals(CStr(wb.FullName), _fileExcel, StringComparison.OrdinalIgnoreCase) Then
                                objBook = wb
                                dejaOuvert = True
                                Exit For
                            End If
                        Next wb

                        If Not dejaOuvert Then
                            objBook = ObjXll.Workbooks.Open(_fileExcel)
                        End If

                        ' Only the first sheet of the workbook is read.
                        feuillesRation = objBook.Sheets(1)

                        ErreurRecup = ImporterFichierEvremex(feuillesRation)

                    Catch ex As Exception
                        ' An automation error is logged and sent, and execution still reaches the
                        ' close and quit steps below. ErreurRecup stays False.
                        Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                        GestionApplication.EcritLog(ex.Message)
                        GestionApplication.EnvoieLog(True, False)
                    End Try

                    ' Closes without saving, so the source file is never modified by the import.
                    ' A workbook that was already open in Excel is left open.
                    If objBook IsNot Nothing AndAlso Not dejaOuvert Then
                        objBook.Close(False)
                    End If

                    If (BibliothèqueChargée) Then
                        ObjXll.QUIT()
                        FunctionsApplication.ReleaseObject(ObjXll)
                    End If
                Else

                    ' The cursor is reset before the message box so the user sees a normal
                    ' pointer.
                    System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow
                    FunctionsApplication.MsgBox(GestionTraduction.Traduire("Pas d'Excel pour récupérer ce fichier !", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant), MsgBoxStyle.OkOnly, Nothing)
                    Return False

                End If

                ' True only when ImporterFichierEvremex succeeded. Any exception while reading
                ' leaves it False.
                Return ErreurRecup

            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                GestionApplication.EcritLog(ex.Message)
                GestionApplication.EnvoieLog(True, False)
                Return False

            End Try

        End Function

        ''' <summary>
        ''' Row 1 holds header codes from column 5 on, and each row from 5 on holds one product.
        ''' Columns 1 to 4 are product name, presentation name, code and obsolete flag. Then come
        ''' the nutrient category columns, one column per Atelier, one base column and
        ''' ConfigMineral.MaxMixes() mix columns. Only the number of category columns varies; it is
        ''' derived from the header count. Returns True on success, and False after showing a
        ''' message on any exception.
        ''' </summary>
        Private Function ImporterFichierEvremex(feuilleRation As Object) As Boolean
            Dim nbRows As Object
            Dim nbcols As Integer

            Dim decalageEvremex As Integer

            Dim indexDebutCategories As Integer = 5
            Dim indexFinCategories As Integer
            Dim indexDebutAteliers As Integer
            Dim indexFinAteliers As Integer
            Dim indexDebutBases As Integer
            Dim indexDebutMixes As Integer
            Dim indexFinMixes As Integer

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

            Try
                Dim usedRange As Object = feuilleRation.UsedRange
                nbRows = usedRange.Rows.Count
                nbcols = usedRange.Columns.Count

                ' The Value of a multi-cell range is a 1-based two-dimensional array relative to
                ' the range's top-left cell, so this layout assumes the used area starts at A1.
                Dim values(,) As Object = usedRange.Value

                Dim indexCategories As New List(Of Integer)

                Dim indexAteliers As New List(Of Integer)
                Dim indexDes As New List(Of String)

                Dim nbrAteliers = _listeAteliers.Count
                Dim nbrMixes As Integer = ConfigMineral.MaxMixes()
                Dim nbrPresentations As Integer = 1

                listeProduits = New List(Of EvremexImportHelper)

                ' Starts at 4 so that the count equals the last used column when every header from
                ' column 5 is filled; each blank header cell lowers it by one.
                Dim nbrNutriments As Integer = 4
                'compte nombe de nutriments: 
                For colNutriment = 5 To nbcols
                    If Not IsNothing(values(1, colNutriment)) Then
                        nbrNutriments = nbrNutriments + 1

                    End If
                Next colNutriment

                ' Example with 3 ateliers, MaxMixes 2 and 10 category columns: 16 filled headers
                ' give nbrNutriments 20 and decalageEvremex 20-2-3-1-5 = 9. That yields categories
                ' 5..14, ateliers 15..17, base 18 and mixes 19..20.
                decalageEvremex = nbrNutriments - nbrMixes - nbrAteliers - nbrPresentations - 5

                indexDebutCategories = 5
                indexFinCategories = indexDebutCategories + decalageEvremex
                indexDebutAteliers = indexFinCategories + 1
                indexFinAteliers = indexDebutAteliers + nbrAteliers - 1

                indexDebutBases = indexFinAteliers + 1

                ' nbrPresentations (1) serves as the width of the base block; the presentation
                ' itself is read from column 2.
                indexDebutMixes = indexDebutBases + nbrPresentations
                indexFinMixes = indexDebutMixes + nbrMixes - 1

                indexCategories = New List(Of Integer)

                For rowCategorie = indexDebutCategories To indexFinCategories
                    If (Not IsNothing(values(1, rowCategorie))) Then

                        ' Header cells are converted to Integer nutrient codes; a non-numeric
                        ' header throws and ends the parse with the error message.
                        indexCategories.Add(values(1, rowCategorie))
                    End If
                Next rowCategorie

                For rowAtelier = indexDebutAteliers To indexFinAteliers
                    If (Not IsNothing(values(1, rowAtelier))) Then

                        ' Atelier header codes are collected the same way, but product values for
                        ' ateliers are read by column position, not by these codes.
                        indexAteliers.Add(values(1, rowAtelier))
                    End If
                Next rowAtelier

                'cherche les index des nutriments dans la rations evremex par rapport à la base de données
                _ordreCorrespondance = New List(Of Integer)
                ' For category i, the first nutrient with the same code wins. Example: headers 12
                ' and 7, with nutrients coded 7, 9, 12, give _ordreCorrespondance 2, 0.
                For i = 0 To indexCategories.Count - 1
                    For compteurNutriments = 0 To _listeNutriments.Count - 1
                        If indexCategories(i) = _listeNutriments(compteurNutriments).Code_nutriment Then
                            _ordreCorrespondance.Add(compteurNutriments)
                            Exit For
                        End If
                    Next compteurNutriments
                Next i


                ' Data starts at row 5, so rows 2 to 4 are never read, and a row whose first cell
                ' is empty is skipped.
                For RowCourante = 5 To nbRows
                    Dim celluleTest = values(RowCourante, 1)
                    If Not IsNothing(celluleTest) Then

                        Dim nom As String = values(RowCourante, 2)
                        ' Val reads leading digits and gives 0 for text, so a non-numeric code
                        ' becomes 0 rather than failing; codeProduit then stores the number as
                        ' text.
                        Dim nbAlea As Integer = CInt(Val(values(RowCourante, 3)))
                        Dim obsolete = values(RowCourante, 4)
                        Dim produit = New EvremexImportHelper

                        produit.NomProduit = celluleTest
                        produit.codeProduit = nbAlea
                        produit.Obsolete = obsolete

                        produit.listeModesEmploie = New List(Of Double?)
                        produit.ListeNutriments = New List(Of Double?)
                        produit.ListeMixes = New List(Of Mix)

                        'rechrche du type de presentation:
                        For Each pres In _listePresentations

                            ' With no Presentation whose name equals column 2, TypePresentation
                            ' stays Nothing.
                            If pres.Nom = nom Then

                                produit.TypePresentation = pres
                                Exit For

                            End If

                        Next pres
                        Dim listeNutrimentsTmp As New List(Of Double?)


                        For col = indexDebutCategories To indexFinCategories
                            ' Empty cells become Nothing; non-numeric text throws when converted
                            ' to Double? and ends the parse with the error message.
                            listeNutrimentsTmp.Add(values(RowCourante, col))
                        Next col

                        'transfère les valeurs d'apres le taleau de correspondance
                        Dim valeursNutriments(_listeNutriments.Count - 1) As Double?
                        ' The array has one slot per entry of _listeNutriments, and slots for
                        ' nutrients without a sheet column keep Nothing.
                        For numNutriment = 0 To listeNutrimentsTmp.Count - 1
                            ' Each sheet value goes to the database slot stored in
                            ' _ordreCorrespondance. A header code that matches no nutrient, or a
                            ' blank category header, makes _ordreCorrespondance shorter than
                            ' listeNutrimentsTmp. This line then throws, and the file is reported
                            ' as not being a formula file.
                            valeursNutriments(_ordreCorrespondance(numNutriment)) = listeNutrimentsTmp(numNutriment)
                        Next numNutriment
                        produit.ListeNutriments.AddRange(valeursNutriments)

                        For colMDE = indexDebutAteliers To indexFinAteliers
                            ' One entry per atelier column in sheet order, with Nothing for an
                            ' empty cell.
                            produit.listeModesEmploie.Add(values(RowCourante, colMDE))
                        Next colMDE

                        ' The range covers only the base column. The first Base with that name is
                        ' kept, and Base stays Nothing when no name matches.
                        For colBase = indexDebutBases To indexDebutBases
                            For Each base In _listeBases
                                If base.Nom = values(RowCourante, colBase) Then
                                    produit.Base = base
                                    Exit For
                                End If
                            Next base
                        Next colBase
                        ' A mix cell that matches no Mix adds nothing, so ListeMixes can hold
                        ' fewer than MaxMixes entries and later mixes lose their column position.
                        For index = indexDebutMixes To indexFinMixes

                            For Each mix In _listeMixes
                                If mix.Nom = values(RowCourante, index) Then

                                    produit.ListeMixes.Add(mix)
                                    Exit For
                                End If
                            Next mix
                        Next index
                        listeProduits.Add(produit)
                    End If

                Next RowCourante

                ' listeProduits is created before the loop, so a sheet with no data rows still
                ' returns True with an empty list.
                If (IsNothing(listeProduits)) Then
                    Return False
                End If

                Return True

            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                GestionApplication.EcritLog(ex.Message)
                GestionApplication.EnvoieLog(True, False)

                ' The message text depends only on which application interface is active.
                If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
                    FunctionsApplication.MsgBox(GestionTraduction.TraduireIcownic("Ce fichier n'est pas un fichier des formules minéraux !"), MsgBoxStyle.OkOnly, Nothing)
                Else
                    FunctionsApplication.MsgBox(GestionTraduction.TraduireCaltalin("Ce fichier n'est pas un fichier des formules Evremex !"), MsgBoxStyle.OkOnly, Nothing)
                End If

                Return False
            End Try

        End Function

    End Class

    ''' <summary>
    ''' One parsed sheet row. ListeNutriments has one slot per nutrient, in the order of the list
    ''' given to EvremexImport. listeModesEmploie holds one value per atelier column, and ListeMixes
    ''' only the mixes whose name matched.
    ''' </summary>
    Public Class EvremexImportHelper
        Private _nomProduit As String
        Private _typePresentation As Presentation
        ''' <summary>
        ''' Filled from the Integer read in column 3, so it holds that number as text.
        ''' </summary>
        Private _codeProduit As String
        ''' <summary>
        ''' Column 4 cell as read, converted to String without interpretation.
        ''' </summary>
        Private _obsolete As String
        Private _listeNutriments As List(Of Double?)
        Private _base As Base
        Private _listeModesEmploie As List(Of Double?)
        Private _listeMixes As List(Of Mix)

        Public Property NomProduit As String
            Get
                Return _nomProduit
            End Get
            Set(value As String)
                _nomProduit = value
            End Set
        End Property

        Public Property TypePresentation As Presentation
            Get
                Return _typePresentation
            End Get
            Set(value As Presentation)
                _typePresentation = value
            End Set
        End Property

        Public Property codeProduit As String
            Get
                Return _codeProduit
            End Get
            Set(value As String)
                _codeProduit = value
            End Set
        End Property

        Public Property Obsolete As String
            Get
                Return _obsolete
            End Get
            Set(value As String)
                _obsolete = value
            End Set
        End Property

        Public Property ListeNutriments As List(Of Double?)
            Get
                Return _listeNutriments
            End Get
            Set(value As List(Of Double?))
                _listeNutriments = value
            End Set
        End Property

        Public Property Base As Base
            Get
                Return _base
            End Get
            Set(value As Base)
                _base = value
            End Set
        End Property

        Public Property listeModesEmploie As List(Of Double?)
            Get
                Return _listeModesEmploie
            End Get
            Set(value As List(Of Double?))
                _listeModesEmploie = value
            End Set
        End Property

        Public Property ListeMixes As List(Of Mix)
            Get
                Return _listeMixes
            End Get
            Set(value As List(Of Mix))
                _listeMixes = value
            End Set
        End Property
    End Class
End Namespace
