' Builds a printable A4 PDF listing of products and opens it with the system's default viewer.
' ImprimerListeProduits does the whole job in one pass: it finds a writable temporary file name,
' draws a date stamp and a title directly on the page, fills an iTextSharp table whose columns
' depend on the product location, then writes that table page by page. Positions are given in
' millimetres from the top-left corner and turned into PDF points by ConvertX and ConvertY.
' ConvertY reads the page size from the doc field, so it only works once a document has been
' created. AddTextAligned draws single lines of text on the shared canvas field.
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Data.Linq
Imports System.Data.Linq.SqlClient
Imports System.Windows.Input
Public Class ImpressionProduits
    ''' <summary>
    ''' Created anew by each print call; ConvertY reads its page height, so it must be set before
    ''' any coordinate conversion.
    ''' </summary>
    Private doc As Document
    ''' <summary>
    ''' Direct content of the writer; text and table rows are drawn on it at absolute positions
    ''' rather than flowed through the document.
    ''' </summary>
    Private canvas As PdfContentByte
    Private nomImage As String = ""
    Private pdfWriter As PdfWriter
    Private TableHeight As Single
    Private stamper As PdfStamper
    ''' <summary>
    ''' The four fonts are fields whose Size is changed during printing (10 for headers, 8 for
    ''' rows), so each call sets the sizes it needs before using them.
    ''' </summary>
    Private helveticaBold As Font = New Font(Font.HELVETICA, 10, Font.BOLD, BaseColor.BLACK)
    Private helvetica As Font = New Font(Font.HELVETICA, 10, Font.NORMAL, BaseColor.BLACK)
    Private helveticaItalic As Font = New Font(Font.HELVETICA, 10, Font.ITALIC, BaseColor.BLACK)
    Private helveticaBoldItalic As Font = New Font(Font.HELVETICA, 10, Font.BOLDITALIC, BaseColor.BLACK)
    ''' <summary>
    ''' Field initialisers run in order, so the fonts above already exist here; these base fonts are
    ''' used to measure text widths and to draw on the canvas.
    ''' </summary>
    Private bf_helv_bold As BaseFont = helveticaBold.GetCalculatedBaseFont(False)
    Private bf_helv As BaseFont = helvetica.GetCalculatedBaseFont(False)
    Private bf_helv_italic As BaseFont = helveticaItalic.GetCalculatedBaseFont(False)
    Private bf_helv_bold_italic As BaseFont = helveticaBoldItalic.GetCalculatedBaseFont(False)

    Public Sub ImprimerListeProduits(ByVal typeProduit As EnumsApplication.Location,
            ByVal listeProduits As List(Of Produits.Model.ProduitMetier))
        ' The wait cursor is put back to the arrow before each return below.
        Mouse.OverrideCursor = Cursors.Wait
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim ecritureOK As Boolean = False
        Dim num As Integer = 0
        Dim fs As System.IO.FileStream = Nothing
        Dim nomFichier As String = REP_TEMP + "file.pdf"
        ' Tries file.pdf, then file1.pdf, file2.pdf and so on, keeping the first name that can be
        ' created. A failure on a name that already exists, such as a PDF still open in a viewer,
        ' moves on to the next number.
        While ecritureOK = False
            Try
                If num = 0 Then
                    fs = New System.IO.FileStream(REP_TEMP + "file.pdf", IO.FileMode.Create)
                    nomFichier = REP_TEMP + "file.pdf"
                Else
                    fs = New System.IO.FileStream(REP_TEMP + "file" + CStr(num) + ".pdf", System.IO.FileMode.Create)
                    nomFichier = REP_TEMP + "file" + CStr(num) + ".pdf"
                End If
                ecritureOK = True
            Catch ex As Exception
                ' Any other failure, such as a missing folder, is reported and nothing is printed.
                If Not System.IO.File.Exists(If(num = 0, REP_TEMP + "file.pdf", REP_TEMP + "file" + CStr(num) + ".pdf")) Then
                    Mouse.OverrideCursor = Cursors.Arrow
                    Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                    Exit Sub
                End If
                ecritureOK = False
                num = num + 1
            End Try
        End While
        Mouse.OverrideCursor = Cursors.Wait
        ' A4 in iTextSharp is 595 by 842 points; the document is opened and a page started before
        ' anything is drawn on the canvas.
        doc = New Document(PageSize.A4)
        pdfWriter = PdfWriter.GetInstance(doc, fs)
        doc.Open()
        canvas = pdfWriter.DirectContent
        doc.NewPage()
        ' set default font
        canvas.SetFontAndSize(bf_helv, 8)
        ' The font size is converted to millimetres and added to the top margin, so the baseline
        ' sits one text height below it and the text does not run off the top edge.
        Dim textHeight As Single = Utilities.PointsToMillimeters(8)
        Dim texteDate As String
        If LANGUE_ABBR = "FR" Then
            texteDate = "Imprimé le " + Format(Now, "dd/MM/yyyy") + " à " + Format(Now, "HH:mm")
        Else
            texteDate = Format(Now, "dd/MM/yyyy") + "   " + Format(Now, "HH:mm")
        End If
        ' Width is measured in points and converted, so the date ends 5 mm from the right edge: x
        ' is page width minus text width minus 5.
        Dim w As Single = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(texteDate, True))
        AddTextAligned(PdfContentByte.ALIGN_LEFT, texteDate, ConvertX(Utilities.PointsToMillimeters(doc.PageSize.Width) - w - 5), ConvertY(5.0F + textHeight), 0)
        canvas.SetFontAndSize(bf_helv_bold, 16)
        textHeight = Utilities.PointsToMillimeters(16)
        Dim texteEspece As String
        ' The title depends on the location; for regional products the wording switches to clients
        ' when GestionInterfaces.ApplicationJalveLio.Icownic() returns True.
        Select Case typeProduit
            Case EnumsApplication.Location.ELEVEUR
                texteEspece = GestionTraduction.Traduire("Liste des produits des éleveurs", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant)
            Case EnumsApplication.Location.REGIONAL
                If GestionInterfaces.ApplicationJalveLio.Icownic() Then
                    texteEspece = GestionTraduction.Traduire("Liste des produits des clients", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant)
                Else
                    texteEspece = GestionTraduction.Traduire("Liste des produits régionaux", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant)
                End If
            Case EnumsApplication.Location.NATIONAL
                texteEspece = GestionTraduction.Traduire("Liste des produits nationaux", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant)
            Case EnumsApplication.Location.MONDIAL
                texteEspece = GestionTraduction.Traduire("Liste des produits mondiaux", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant)
        End Select
        Dim C As Single = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(texteEspece, True))
        ' Centred: the left edge is half the leftover width, (page width - title width) / 2, in
        ' millimetres.
        AddTextAligned(PdfContentByte.ALIGN_LEFT, texteEspece, ConvertX((Utilities.PointsToMillimeters(doc.PageSize.Width) - C) / 2), ConvertY(10.0F + textHeight), 0)
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Ecriture de la liste
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Determination du nombre de colonnes de la liste
        Dim table As PdfPTable
        ' The column count matches the headers kept below: 5 for breeder products, 4 without the
        ' breeder column for regional and national, and 3 without breeder and price for worldwide.
        ' Widths are relative, so in 1:5:5:5:1 the number and price columns each get a seventeenth
        ' of the width. Total width is the page less 20 mm, matching the 10 mm left offset used
        ' when writing.
        Select Case typeProduit
            Case EnumsApplication.Location.ELEVEUR
                table = New PdfPTable(5)
                table.TotalWidth = doc.PageSize.Width - ConvertX(20)
                table.SetWidths(New Single() {1, 5, 5, 5, 1})
            Case EnumsApplication.Location.REGIONAL, EnumsApplication.Location.NATIONAL
                table = New PdfPTable(4)
                table.TotalWidth = doc.PageSize.Width - ConvertX(20)
                table.SetWidths(New Single() {1, 5, 5, 1})
            Case EnumsApplication.Location.MONDIAL
                table = New PdfPTable(3)
                table.TotalWidth = doc.PageSize.Width - ConvertX(20)
                table.SetWidths(New Single() {1, 5, 5})
            Case Else
                table = New PdfPTable(1)
        End Select
        helvetica.Size = 10
        helveticaBold.Size = 10
        For Each titre As String In {"№", "Libellé", "Type", "Eleveur", "Prix"}
            ' Keeps Eleveur only for breeder products and drops Prix for worldwide ones, so the
            ' header count equals the column count chosen above.
            If (titre <> "Eleveur" Or typeProduit = EnumsApplication.Location.ELEVEUR) AndAlso (titre <> "Prix" Or typeProduit <> EnumsApplication.Location.MONDIAL) Then
                Dim cell As New PdfPCell(New Phrase(GestionTraduction.Traduire(titre, False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant), helveticaBold))
                cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
                cell.VerticalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
                cell.Border = Rectangle.TOP_BORDER + Rectangle.LEFT_BORDER
                ' The last column also gets a right border: Prix normally, or Type when a
                ' worldwide list ends there.
                If titre = "Prix" Then
                    cell.Border = Rectangle.TOP_BORDER + Rectangle.LEFT_BORDER + Rectangle.RIGHT_BORDER
                End If
                If typeProduit = EnumsApplication.Location.MONDIAL And titre = "Type" Then
                    cell.Border = Rectangle.TOP_BORDER + Rectangle.LEFT_BORDER + Rectangle.RIGHT_BORDER
                End If
                cell.PaddingTop = 5
                cell.PaddingBottom = 5
                table.AddCell(cell)
            End If
        Next
        ' Rows use 8 point text; the shared fonts are shrunk only after the header cells have been
        ' built.
        helvetica.Size = 8
        helveticaBold.Size = 8
        Dim i As Integer = 1
        For Each produit As Produits.Model.ProduitMetier In listeProduits
            Select Case typeProduit
                Case EnumsApplication.Location.ELEVEUR
                    NutrimentProduitRepository.RenvoieMSProduit(produit.GetCodeProduit(), CODE_TECHNICIEN_BASE, CODE_REGION_BASE)
                Case EnumsApplication.Location.REGIONAL
                    BaseRepository.NutrimentProduitRegionalRepository.RenvoieMSProduitRegional(produit.GetCodeProduit(), CODE_REGION_BASE)
                Case EnumsApplication.Location.NATIONAL
                    NutrimentProduitNationalRepository.RenvoieMSProduitNational(produit.GetCodeProduit(), CODE_PAYS_BASE)
            End Select

            ' Each product must add exactly one cell per column, because PdfPTable fills rows cell
            ' by cell; the empty cells added below keep later columns from shifting.
            Dim cell As New PdfPCell(New Phrase(CStr(i), helvetica))
            cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
            cell.VerticalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
            table.AddCell(cell)
            cell = New PdfPCell(New Phrase(produit.ProduitPropriete.Nom.Nom, helvetica))
            cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
            cell.VerticalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
            table.AddCell(cell)
            ' A missing category prints as an empty cell.
            If Not IsNothing(produit.ProduitPropriete.Categorie) Then
                cell = New PdfPCell(New Phrase(produit.ProduitPropriete.Categorie.Nom, helvetica))
            Else
                cell = New PdfPCell(New Phrase("", helvetica))
            End If
            cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
            cell.VerticalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
            table.AddCell(cell)
            If typeProduit = EnumsApplication.Location.ELEVEUR Then
                If Not IsNothing(produit.TechniciensProprietes.Eleveur) Then
                    cell = New PdfPCell(New Phrase(produit.TechniciensProprietes.Eleveur.Nom, helvetica))
                Else
                    cell = New PdfPCell(New Phrase("", helvetica))
                End If
                cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
                cell.VerticalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
                table.AddCell(cell)
            End If
            ' The price shows with three decimals only when GetPrixMsChoisi is true, so 0.1234
            ' prints as 0.123; otherwise an empty cell holds its place. Worldwide lists have no
            ' price column at all.
            If typeProduit <> EnumsApplication.Location.MONDIAL AndAlso produit.ProprietesRation.GetPrixMsChoisi() Then
                cell = New PdfPCell(New Phrase(Format(produit.ProprietesRation.GetPrixAffichage(), "0.000"), helvetica))
                cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
                cell.VerticalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
                table.AddCell(cell)
            ElseIf typeProduit <> EnumsApplication.Location.MONDIAL Then
                cell = New PdfPCell(New Phrase("", helvetica))
                cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
                cell.VerticalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
                table.AddCell(cell)
            End If


            i = i + 1
        Next
        ' Rows per page: 60, or 50 for breeder lists.
        Dim nbLigeParPage As Integer = 60
        If typeProduit = EnumsApplication.Location.ELEVEUR Then
            nbLigeParPage = 50
        End If
        ' Row 0 is the header, so product k sits in table row k. Each page reprints the header at
        ' 25 mm and writes rows i*n+1 up to derniereLigne, with an exclusive end index. With 130
        ' products and 60 per page, nbPage is 2 and the pages hold products 1-60, 61-120 and
        ' 121-130.
        If listeProduits.Count > nbLigeParPage Then
            Dim nbPage As Integer = listeProduits.Count \ nbLigeParPage
            For i = 0 To nbPage
                Dim derniereLigne As Integer = (i * nbLigeParPage) + nbLigeParPage
                ' The last page is clamped to the length of the list.
                If listeProduits.Count < derniereLigne Then
                    derniereLigne = listeProduits.Count
                End If
                table.WriteSelectedRows(0, 1, ConvertX(10), ConvertY(25), canvas)
                table.WriteSelectedRows((i * nbLigeParPage) + 1, derniereLigne + 1, ConvertX(10), ConvertY(30), canvas)
                ' A new page is started only while products remain, so no blank page follows the
                ' last one.
                If derniereLigne < listeProduits.Count Then
                    doc.NewPage()
                End If
            Next
        Else
            ' Short lists are written in one go, from the header row to the end (-1 means through
            ' the last row).
            table.WriteSelectedRows(0, -1, ConvertX(10), ConvertY(25), canvas)
        End If
        ' Closing the document finishes the PDF; this has to happen before the file is opened.
        doc.Close()
        Mouse.OverrideCursor = Cursors.Arrow
        Try
            ' Opens the file with the program associated with PDF files; a failure is logged and
            ' the file stays in the temporary folder.
            Process.Start(nomFichier)
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
        Mouse.OverrideCursor = Cursors.Arrow
    End Sub
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'convert the y coordinate from general format (top left system) 
    'to iTextSharp format (left lower system)
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Private Function ConvertY(ByVal y As Single) As Single
        ' Turns millimetres from the top into points from the bottom, where PDF places its origin;
        ' ConvertY(0) gives the page height, 842 on A4.
        Return doc.PageSize.Height - Utilities.MillimetersToPoints(y)
    End Function
    Private Function ConvertX(ByVal x As Single) As Single
        ' Converts millimetres from the left edge to points; the x origin is the same in both
        ' systems.
        Return Utilities.MillimetersToPoints(x)
    End Function
    '''''''''''''''''''''''''''''''''''
    'AddTextAligned accept one more variable, rotation
    '''''''''''''''''''''''''''''''''''

    Public Sub AddTextAligned(ByVal alignment As Integer, ByVal text As String, ByVal x As Single, ByVal y As Single, ByVal rotation As Single)
        ' Empty text draws nothing. SaveState and RestoreState stop this call from leaving state
        ' changes on the shared canvas, and ShowTextAligned must sit between BeginText and
        ' EndText.
        If text <> "" Then
            canvas.SaveState()
            canvas.BeginText()
            canvas.ShowTextAligned(alignment, text, x, y, rotation)
            canvas.EndText()
            canvas.RestoreState()
        End If
    End Sub

End Class
