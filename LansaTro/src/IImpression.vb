' Produces PDF reports with iTextSharp as an abstract base. Imprimer gets a file in REP_TEMP from
' GetNewFileName, which leaves an empty file so the existence check passes. InitialiserImpression
' then opens the stream, document, writer and canvas, the subclass's ImprimerFichierPDF draws the
' content, and the document is closed and the file opened in a viewer. Drawing helpers take
' millimetres from the top-left corner and turn them into PDF points from the bottom-left with
' ConvertX and ConvertY. The helpers share the document, canvas and font fields, so
' InitialiserImpression must run before any of them.
Imports iTextSharp.text.pdf
Imports iTextSharp.text
Imports System.IO
Imports System.Windows.Input

Public MustInherit Class IImpression

    Public nomFichierPDF As String

    Friend fichier As FileStream

    Friend doc As Document


    Friend canvas As PdfContentByte
    Friend nomImage As String = ""
    Friend pdfWriter As PdfWriter
    Friend TableHeight As Single
    Friend stamper As PdfStamper


    Friend helveticaBold As New Font(Font.HELVETICA, 10, Font.BOLD, BaseColor.BLACK)
    Friend helvetica As New Font(Font.HELVETICA, 10, Font.NORMAL, BaseColor.BLACK)
    Friend helveticaItalic As New Font(Font.HELVETICA, 10, Font.ITALIC, BaseColor.BLACK)
    Friend helveticaBoldItalic As New Font(Font.HELVETICA, 10, Font.BOLDITALIC, BaseColor.BLACK)

    ''' <summary>
    ''' Field initialisers run in declaration order, so the fonts above already exist here; later
    ''' size changes to those Font fields do not reach these base fonts.
    ''' </summary>
    Friend bf_helv_bold As BaseFont = helveticaBold.GetCalculatedBaseFont(False)
    Friend bf_helv As BaseFont = helvetica.GetCalculatedBaseFont(False)

    Friend bf_helv_italic As BaseFont = helveticaItalic.GetCalculatedBaseFont(False)
    Friend bf_helv_bold_italic As BaseFont = helveticaBoldItalic.GetCalculatedBaseFont(False)

    ''' <summary>
    ''' Imprimer le fichier de l'impression
    ''' </summary>
    ''' <param name="nomFichierImpression">chemin complet de l'impression (pour afficher le document)</param>
    ''' <param name="afficherFichier">si False le fichier final généré dans le repertoire des exe n'est pas affiché</param>
    ''' <remarks></remarks>
    Public Overridable Sub Imprimer(Optional ByVal nomFichierImpression As String = "", Optional ByVal afficherFichier As Boolean = True)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If nomFichierImpression = "" Then
            nomFichierPDF = GetNewFileName(GetImpressionName)
        Else
            nomFichierPDF = nomFichierImpression
        End If
        ' A caller-given path that does not exist ends the call with no output; the default path
        ' exists because GetNewFileName has just created it.
        If IO.File.Exists(nomFichierPDF) = False Then
            Exit Sub
        End If


        'recuperer doc à ce moment
        InitialiserImpression()

        ' Create new PDF document
        Try
            ' Errors from the subclass drawing are only logged, and the document is still closed
            ' below.
            ImprimerFichierPDF()
        Catch ex As Exception
            Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

        ' Closing the document completes the PDF and, with the writer's default settings, also
        ' closes fichier, so the file is whole before ShowFilePdf opens it.
        doc.Close()
        Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow
        If afficherFichier = True Then
            ShowFilePdf()
        End If
    End Sub

    ''' <summary>
    ''' Closes the document, then its file, each on its own, so a failed document close still
    ''' frees the file.
    ''' </summary>
    Friend Sub FermerDocumentEtFichier()
        Try
            doc.Close()
        Catch exDoc As Exception
        End Try
        Try
            fichier.Close()
        Catch exFichier As Exception
        End Try
    End Sub

    Public Overridable Sub InitialiserImpression()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' FileMode.Create truncates the empty file left by GetNewFileName, or replaces the
        ' existing file the caller named.
        fichier = New FileStream(nomFichierPDF, FileMode.Create)
        Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
        doc = New Document(GetPageRotation)
        ' The writer must be attached before doc.Open, and DirectContent is read after it; the
        ' Wait cursor set above is reset to Arrow by Imprimer.
        pdfWriter = PdfWriter.GetInstance(doc, fichier)
        ' Open the document to enable you to write to the document
        doc.Open()
        canvas = pdfWriter.DirectContent
    End Sub

    Public Sub AddTextAligned(ByVal alignment As Integer, ByVal text As String, ByVal x As Single, ByVal y As Single, ByVal rotation As Single)
        ' Empty text is skipped; otherwise the text uses the font last set on canvas, and x and y
        ' are PDF points, so they should come through ConvertX and ConvertY.
        If text = "" Then Exit Sub
        canvas.SaveState()
        canvas.BeginText()

        canvas.ShowTextAligned(alignment, text, x, y, rotation)
        canvas.EndText()

        canvas.RestoreState()
    End Sub

    Public MustOverride Function GetImpressionName() As String

    Public Overridable Function GetNomFichier() As String
        Return nomFichierPDF
    End Function

    Public Overridable Function GetPageRotation() As Rectangle
        ' InitialiserImpression builds the document from this size, so an override also changes
        ' the page height that ConvertY subtracts from.
        Return iTextSharp.text.PageSize.A4
    End Function

    Public MustOverride Function ImprimerFichierPDF() As Boolean
    Friend Sub ShowFilePdf()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' Starting a process on the file path opens it with the application associated with
            ' PDF files; a failure is only logged.
            System.Diagnostics.Process.Start(nomFichierPDF)
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

    End Sub

    ''' <summary>
    ''' retourne le nom de fichier pdf qui devra etre imprimé  
    ''' </summary>
    ''' <param name="fileName">nom du fichier</param>
    ''' <returns>nom complet du fichier</returns>
    ''' <remarks></remarks>
    Friend Function GetNewFileName(ByVal fileName As String) As String
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim fichierOk As Boolean = False
        Dim cpt As Integer = 0
        Dim f As FileStream = Nothing
        ' REP_TEMP is joined without a separator, so it must already end with one; for fileName
        ' "Bilan" the tries are Bilan.pdf, Bilan1.pdf, Bilan2.pdf and so on.
        Dim nomFichier As String = REP_TEMP & fileName & ".pdf"

        ' Tries name.pdf, then name1.pdf, name2.pdf and so on until one opens. This handles a file
        ' that is locked, for example one still open in a viewer; any other failure, such as a
        ' missing folder, is raised to the caller.
        While Not fichierOk
            Try
                If cpt = 0 Then
                    nomFichier = REP_TEMP & fileName & ".pdf"
                Else
                    nomFichier = REP_TEMP & fileName & CStr(cpt) & ".pdf"
                End If

                f = New FileStream(nomFichier, FileMode.Create)
                fichierOk = True
            Catch ex As Exception
                ' A failure on a file that does not exist cannot come from a lock, so it is
                ' rethrown instead of looping forever.
                If Not File.Exists(nomFichier) Then Throw
                fichierOk = False
                cpt += 1
            End Try
        End While
        ' Closing at once leaves an empty file that holds the name until InitialiserImpression
        ' reopens it.
        f.Close()
        Return nomFichier
    End Function
    Friend Function ConvertY(ByVal y As Single) As Single
        ' Turns a distance in mm from the top edge into points from the bottom: on A4, 842 points
        ' high, y = 10 mm gives 842 - 28.35 = 813.65.
        Return doc.PageSize.Height - Utilities.MillimetersToPoints(y)
    End Function

    Friend Function ConvertX(ByVal x As Single) As Single
        Return Utilities.MillimetersToPoints(x)
    End Function

    Friend Function GetURL() As Uri
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim url As Uri
        ' This local hides the nomImage field, which stays unchanged; Nothing is returned when no
        ' path is set or the file is missing, so callers must test the result.
        Dim nomImage = GestionInterfaces.ApplicationJalveLio.GetBandeauBasPas
        If nomImage <> "" Then
            If File.Exists(nomImage) Then
                url = New Uri(nomImage, UriKind.Absolute)
            Else
                url = Nothing
            End If
        Else
            url = Nothing
        End If
        Return url
    End Function

    ''' <summary>
    ''' Returns the height of one graduation step, graphHeight divided by the step count; an empty
    ''' range returns 1 so nothing divides by zero.
    ''' </summary>
    Friend Function GetScaleY(ByVal valeurDebut As Single, ByVal valeurFin As Single, ByVal spacingY As Single, ByVal graphHeight As Single)
        Dim ScaleY As Single
        If valeurFin <> valeurDebut Then
            If spacingY >= 1 Then

                ' For spacings of 1 or more, a range that is not a whole number of steps gets one
                ' extra step so the top value fits: 0 to 25 by 10 on a height of 90 gives 25 \ 10
                ' + 1 = 3 steps, scale 30.
                If ((valeurFin - valeurDebut) / spacingY - (valeurFin - valeurDebut) \ spacingY) > 0 Then
                    ScaleY = CSng(graphHeight / ((valeurFin - valeurDebut) \ spacingY + 1))

                Else
                    ' A whole number of steps is used as is: 0 to 30 by 10 on 90 also gives 3
                    ' steps, scale 30.
                    ScaleY = CSng(graphHeight / Math.Round((valeurFin - valeurDebut) / spacingY))
                End If
            Else
                ' Spacings below 1 use the exact quotient: 0 to 2 by 0.5 on 80 gives 4 steps,
                ' scale 20.
                ScaleY = graphHeight / ((valeurFin - valeurDebut) / spacingY)
            End If
        Else
            ScaleY = 1.0F
        End If
        Return ScaleY
    End Function

    Friend Function GetSpacingY(ByVal valeurDebut As Single, ByVal valeurFin As Single, Optional ByVal qtePas As Integer = 6, Optional ByVal onForce As Boolean = False)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' The step comes from RenvoiePas for the range and qtePas, six by default; the start value
        ' counts only through the difference.
        Return RenvoiePas(valeurFin - valeurDebut, qtePas, False)
    End Function

    Public Function GetTableRationnement(ByVal _tableauRationnement As TableauRationnement, ByVal _bilanRationnement As BilanRationnementCollection) As PdfPTable

        ' One column for the bilan names, one for the mixture quantity and one per ration line.
        Dim nbCols As Integer = _tableauRationnement.ListeLignes.Count + 2

        Dim table = New PdfPTable(nbCols)
        ' Reading doc.PageSize requires InitialiserImpression to have run first.
        table.TotalWidth = doc.PageSize.Width * 0.9

        With table
            ' Only 5 to 7 columns, that is 3 to 5 ration lines, get a double-width first column;
            ' other counts keep the table's equal widths.
            Select Case nbCols
                Case 5
                    .SetWidths(New Single() {2, 1, 1, 1, 1})
                Case 6
                    .SetWidths(New Single() {2, 1, 1, 1, 1, 1})
                Case 7
                    .SetWidths(New Single() {2, 1, 1, 1, 1, 1, 1})
            End Select

        End With


        ' These sizes change the shared Font fields, so later text in this instance drawn with
        ' helvetica or helveticaBold stays at 8 points.
        helvetica.Size = 8
        helveticaBold.Size = 8
        Dim cell As PdfPCell = New PdfPCell(New Phrase(Traduire("Composition en kg MB", False, False, ""), helveticaBold))
        cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
        cell.VerticalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
        table.AddCell(cell)

        cell = New PdfPCell(New Phrase(Traduire("Mélange", False, False, ""), helveticaBold))
        cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT
        cell.VerticalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
        table.AddCell(cell)

        For Each ligne In _tableauRationnement.ListeLignes
            Dim de As String = ligne.Poids & Traduire("kgPV", False, False, "")
            cell = New PdfPCell(New Phrase(de, helveticaBold))
            cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_CENTER
            cell.VerticalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
            table.AddCell(cell)


        Next


        ' One row per bilan: name, mixture quantity with at most one decimal, then one value per
        ' ration line.
        For Each bilan In _bilanRationnement


            cell = New PdfPCell(New Phrase(bilan.Nom, helveticaBold))
            cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_RIGHT
            cell.VerticalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
            table.AddCell(cell)

            cell = New PdfPCell(New Phrase(Format(bilan.QuantiteMelange, "#0.#"), helvetica))
            cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_RIGHT
            cell.VerticalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
            table.AddCell(cell)


            ' Values come only from Valeur1 to Valeur5, cut to the number of ration lines; a
            ' missing value gets a blank cell so later values stay under their own headers.
            For Each el In New Single?() {bilan.Valeur1, bilan.Valeur2, bilan.Valeur3, bilan.Valeur4, bilan.Valeur5}.Take(nbCols - 2)
                If Not IsNothing(el) Then
                    Dim chaine = "#0.00"
                    ' Values above 500 drop trailing zeros: 12.5 prints as 12.50, but 612.5 prints
                    ' as 612.5.
                    If CSng(el) > 500 Then
                        chaine = "#0.##"
                    End If

                    cell = New PdfPCell(New Phrase(Format(el, chaine), helvetica))
                    cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_RIGHT
                    cell.VerticalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
                    table.AddCell(cell)
                Else
                    cell = New PdfPCell(New Phrase(" ", helvetica))
                    cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_RIGHT
                    cell.VerticalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
                    table.AddCell(cell)
                End If

            Next

        Next
        Return table
    End Function

    ''' <summary>
    ''' Draws the graduations of a Y axis on the frame edge at x (in mm): a 2 mm tick every spacingY
    ''' from valeurDebut, scaleY mm apart, labelled outside the frame (left, or right with aDroite).
    ''' </summary>
    Friend Sub ImprimerGraduationsY(valeurDebut As Single, spacingY As Single, scaleY As Single, height As Single, x As Single, top As Single, aDroite As Boolean)
        ' A zero or negative scale gives no usable tick count, so nothing is drawn.
        If scaleY <= 0 Then Return
        ' The font is set before measuring, since GetEffectiveStringWidth and AddTextAligned both
        ' use the canvas font; hauteurTexte is 10 points in mm, about 3.53.
        canvas.SetFontAndSize(bf_helv, 10)
        Dim hauteurTexte As Single = Utilities.PointsToMillimeters(10)
        ' Ticks run upward from the frame bottom: height 90 and scaleY 30 give k = 0 to 3, at top
        ' + 90, 60, 30 and top.
        For k As Integer = 0 To CInt(Math.Floor(height / scaleY))
            Dim y As Single = top + height - k * scaleY
            ' A zero-height rectangle with only its top border drawn makes a 2 mm horizontal line
            ' centred on x.
            Dim tick As New Rectangle(ConvertX(x - 1), ConvertY(y), ConvertX(x + 1), ConvertY(y))
            tick.Border = Rectangle.TOP_BORDER
            tick.BorderWidth = Utilities.MillimetersToPoints(0.3)
            doc.Add(tick)
            Dim label As String = Format(valeurDebut + k * spacingY, "##0.##")
            Dim textWidth As Single = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(label, True))
            Dim xTexte As Single = If(aDroite, x + 2, x - 2 - textWidth)
            ' Lowering the baseline by half the text height centres the label on its tick; on the
            ' left side the label ends 2 mm before the axis.
            AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, label, ConvertX(xTexte), ConvertY(y + hauteurTexte / 2), 0)
        Next
    End Sub
End Class
