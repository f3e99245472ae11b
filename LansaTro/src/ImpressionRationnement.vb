' Prints a ration assessment PDF: a title, the reference weight, the ration table and an optional
' image, followed by two graphs on the same page comparing supplies and needs at each weight step.
' The Set methods pass in the table, assessment collection and ration, and must be called before
' ImprimerFichierPDF, because drawing reads the fields directly. ImprimerGrapheEpuisette gathers
' one value list per curve, draws a frame with X ticks and lets ImprimerAxeOrdonnes graduate Y. It
' then plots a shaded band for needs and a dotted line for supplies. GetValeurDebut and
' GetValeurFin set the Y range.
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports LansaTro.Declarations

Partial Public Class ImpressionRationnement
    Inherits IImpression

    ''' <summary>
    ''' Set by SetTableauRationnement; its PoidsReference, table content and ListeLignes drive both
    ''' the summary and the graphs.
    ''' </summary>
    Dim _tableauRationnement As TableauRationnement
    Dim _bilanRationnement As BilanRationnementCollection
    Dim _rationEnCours As Ration
    Dim _evremexCouleurDark As Windows.Media.Color = Windows.Media.Color.FromRgb(245, 171, 56)
    Dim _evremexCouleurLight As Windows.Media.Color = Windows.Media.Color.FromRgb(251, 212, 84)

    Dim codeAtelier As Integer
    Dim formule As Integer

    Public Overrides Function GetImpressionName() As String
        Return "fileRationnement"
    End Function

    Public Sub SetTableauRationnement(tableauRationnement As TableauRationnement)
        _tableauRationnement = tableauRationnement
    End Sub

    Public Sub SetBilanRationnement(bilanRationnement As BilanRationnementCollection)
        _bilanRationnement = bilanRationnement
    End Sub

    Public Sub SetRation(ration As Ration)
        _rationEnCours = ration
    End Sub

    ''' <summary>
    ''' An exception in any of the three steps is logged and skips the steps after it. The graphs
    ''' are drawn on the page opened here, below the table.
    ''' </summary>
    Public Overrides Function ImprimerFichierPDF() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            doc.NewPage()

            ImprimerRationnement()
            ImprimerGrapheEpuisette(1)
            ImprimerGrapheEpuisette(2)

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

    End Function

    Private Sub ImprimerRationnement()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim estVide As Boolean = False
        Dim nbErreur As Integer = 0

        canvas.SetFontAndSize(bf_helv, 8)
        Dim hauteurTexte As Single = Utilities.PointsToMillimeters(8)
        Dim text = ""

        Dim textWidth As Single
        If LANGUE_ABBR = "FR" Then
            text = "Imprimé le " & Format(Now, "dd/MM/yyyy") & " à " & Format(Now, "HH:mm")
        Else
            text = Format(Now, "dd/MM/yyyy") & "   " & Format(Now, "HH:mm")
        End If

        textWidth = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(text, True))

        ' This is the same date stamp as the breeder list: it ends 5 mm from the right edge, with
        ' a French prefix when the language is FR.
        Me.AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, text, ConvertX(Utilities.PointsToMillimeters(doc.PageSize.Width) - textWidth - 5), ConvertY(5 + hauteurTexte), 0)

        canvas.SetFontAndSize(bf_helv_bold, 16)
        hauteurTexte = Utilities.PointsToMillimeters(16)
        text = Traduire("BILAN RATIONNEMENT")
        textWidth = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(text, True))

        Me.AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, text, ConvertX((Utilities.PointsToMillimeters(doc.PageSize.Width) - textWidth) / 2), ConvertY(10 + hauteurTexte), 0)

        canvas.SetFontAndSize(bf_helv, 14)
        hauteurTexte = Utilities.PointsToMillimeters(14)
        ' The reference weight is appended to the translated label and centred 18 mm down, under
        ' the title.
        text = Traduire("Poids référence : ") & _tableauRationnement.PoidsReference

        textWidth = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(text, True))

        Me.AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, text, ConvertX((Utilities.PointsToMillimeters(doc.PageSize.Width) - textWidth) / 2), ConvertY(18 + hauteurTexte), 0)

        Dim tableau As PdfPTable

        tableau = GetTableRationnement(_tableauRationnement, _bilanRationnement)

        ' The x origin is 5% of the page width in points, not a ConvertX value; the table's top
        ' sits 40 mm down.
        tableau.WriteSelectedRows(0, -1, doc.PageSize.Width * 0.1 / 2, ConvertY(40), canvas)



        ' GetURL may return Nothing, and then no image is added.
        Dim uri As Uri = GetURL()

        If Not IsNothing(uri) Then
            Dim image As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(uri)

            ' The fitting box keeps the image's own aspect ratio at full page width, so the image
            ' is scaled to the page width. For example, a 1000×500 image on a 595 pt page becomes
            ' 595×297.5.
            image.ScaleToFit(doc.PageSize.Width, (doc.PageSize.Width) * image.Height / image.Width)

            ' The image is centred horizontally at y 0, which iTextSharp takes as the bottom of
            ' the page.
            image.SetAbsolutePosition((doc.PageSize.Width - image.ScaledWidth) / 2, 0)

            doc.Add(image)
        End If

    End Sub

    ''' <summary>
    ''' noGraphe 1 plots the UFL fields and 2 plots PMS. Any other number leaves both value lists
    ''' and both labels empty.
    ''' </summary>
    Private Sub ImprimerGrapheEpuisette(noGraphe As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        'PARTIE DECLARATIONS
        Dim listeLibellesAbscisses As New List(Of Integer) 'liste des Abscisses
        Dim listeValeurs1 As New List(Of Single) 'Liste des valeurs
        Dim listeValeurs2 As New List(Of Single) 'Liste des valeurs
        Dim libelleValeurs1 As String = ""
        Dim libelleValeurs2 As String = ""

        Try
            Dim hauteurTexte As Single
            'Dans cette fonction on prépare les données pour tracer le graph sur une epuisette

            Dim bleuNil = Windows.Media.Color.FromRgb(80, 119, 149)
            Dim bleuECBefore = Windows.Media.Color.FromRgb(200, 223, 241)
            Dim vertRoDark = Windows.Media.Color.FromRgb(0, 128, 0)


            listeLibellesAbscisses = New List(Of Integer)
            listeValeurs1 = New List(Of Single)
            listeValeurs2 = New List(Of Single)

            ' There is one X position per table line, labelled by its weight, in table order.
            For Each ligneRation In _tableauRationnement.ListeLignes
                listeLibellesAbscisses.Add(ligneRation.Poids)
            Next

            Select Case noGraphe
                Case 1
                    For Each ligneRation In _tableauRationnement.ListeLignes
                        ' Graph 1 reads the UFL supply and need of each line's current step.
                        listeValeurs1.Add(ligneRation.RationLigne.EtapeEnCours.Donnees.Apports.UFL)
                        listeValeurs2.Add(ligneRation.RationLigne.EtapeEnCours.Donnees.Besoins.UFL)
                    Next

                    libelleValeurs1 = Traduire("Apport UFV")
                    libelleValeurs2 = Traduire("Besoin UFV")

                Case 2
                    For Each ligneRation In _tableauRationnement.ListeLignes
                        listeValeurs1.Add(ligneRation.RationLigne.EtapeEnCours.Donnees.Apports.SystemeProteique.PMS)
                        listeValeurs2.Add(ligneRation.RationLigne.EtapeEnCours.Donnees.Besoins.SystemeProteique.PMS)
                    Next

                    libelleValeurs1 = Traduire("Apport PMS")
                    libelleValeurs2 = Traduire("Besoin PMS")
            End Select

            Dim left, top, width, height As Single

            ' The frame is in millimetres: 21 mm margins left and right, 65 mm high, starting 105
            ' mm down for graph 1 and 190 mm for graph 2, so the two stack below the table. For
            ' example, a 210 mm page gives a 168 mm wide frame.
            left = 21
            If noGraphe = 1 Then
                top = 105
            Else
                top = 190
            End If
            height = 65
            width = Utilities.PointsToMillimeters(doc.PageSize.Width) - left * 2

            Dim rect As New Rectangle(ConvertX(left), ConvertY(top), ConvertX(width + left), ConvertY(top + height))

            ' The value 15 sets all four border flags.
            rect.Border = 15
            rect.BorderWidth = Utilities.MillimetersToPoints(0.3)
            doc.Add(rect)

            canvas.SetRGBColorFill(vertRoDark.R, vertRoDark.G, vertRoDark.B)
            canvas.SetFontAndSize(bf_helv, 12)
            ' The legend sits above the frame: the supply label in green at the left, and the need
            ' label in blue, right-aligned to the frame's right edge.
            Me.AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, libelleValeurs1, ConvertX(left + 2), ConvertY(top - 2), 0)

            canvas.SetRGBColorFill(bleuNil.R, bleuNil.G, bleuNil.B)
            canvas.SetFontAndSize(bf_helv, 12)
            Dim textWidth As Single = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(libelleValeurs2, True))
            Me.AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, libelleValeurs2, ConvertX(width + left - textWidth), ConvertY(top - 2), 0)

            ' Black is restored so the ticks and weight labels are not tinted.
            canvas.SetRGBColorFill(0, 0, 0)

            'Construction de l'axe X, c'est à dire les traits correspondant aux palliers de poids 
            Dim spacingX As Single
            ' With a single weight, spacingX stays 0 and every point sits on the left edge. For
            ' example, 8 weights on 168 mm give 24 mm steps.
            If listeLibellesAbscisses.Count > 1 Then spacingX = width / (listeLibellesAbscisses.Count - 1)


            'On construit l'axe X
            For i As Integer = 0 To listeLibellesAbscisses.Count - 1
                ' A zero-width rectangle with only a left border draws a 2 mm vertical tick across
                ' the frame's bottom edge at this weight.
                rect = New Rectangle(ConvertX(left + spacingX * i), ConvertY(top + height - 1), ConvertX(left + spacingX * i), ConvertY(top + height + 1))
                rect.Border = Rectangle.LEFT_BORDER
                rect.BorderWidth = Utilities.MillimetersToPoints(0.3)
                doc.Add(rect)

                ' The integer weight becomes the label text by implicit conversion.
                Dim label As String = listeLibellesAbscisses(i)

                canvas.SetFontAndSize(bf_helv, 10)
                hauteurTexte = Utilities.PointsToMillimeters(10)
                textWidth = Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(label, True))

                ' The label is centred under its tick, with its baseline one text height plus 2 mm
                ' below the frame.
                Me.AddTextAligned(iTextSharp.text.Element.ALIGN_LEFT, label, ConvertX(left + spacingX * i - textWidth / 2), ConvertY(top + height + 2 + hauteurTexte), 0)
            Next

            'On calcule axe Y en fonction des minima et maxima des courbes
            Dim valeurInitiale As Single = 0.95 * GetValeurDebut(listeValeurs1, listeValeurs2)
            ' The Y range takes 95% of the lowest value and 105% of the highest.
            ' ImprimerAxeOrdonnes repeats these four steps, and both must stay identical or the
            ' graduations stop matching the curves.
            Dim valeurFinale As Single = 1.05 * GetValeurFin(listeValeurs1, listeValeurs2)
            Dim spacingY As Single = GetSpacingY(valeurInitiale, valeurFinale, 6, False)
            ' A value v is placed at top + height − (v − valeurInitiale) / spacingY × scaleY. So
            ' valeurInitiale lands on the frame's bottom edge, and scaleY is the millimetres per
            ' graduation step.
            Dim scaleY As Single = GetScaleY(valeurInitiale, valeurFinale, spacingY, height)


            'Dessine les deux axes
            ImprimerAxeOrdonnes(height, width, listeValeurs1, listeValeurs2, left, top)

            ' Needs are drawn as a band: forward along 95% of each value, across to 105% of the
            ' last value, back along 105%, then closed, filled light blue and outlined dark blue.
            ' For example, a need of 10 spans 9.5 to 10.5.
            If Not IsNothing(listeValeurs2) AndAlso listeValeurs2.Count > 0 Then

                canvas.SetRGBColorStroke(bleuNil.R, bleuNil.G, bleuNil.B)
                canvas.SetRGBColorFill(bleuECBefore.R, bleuECBefore.G, bleuECBefore.B)

                Dim depassementHaut As Single = 0.95
                ' The path starts at the first point's lower edge, so closing it returns there.
                canvas.MoveTo(ConvertX(left), ConvertY(top + height - ((listeValeurs2(0) * depassementHaut) / spacingY - valeurInitiale / spacingY) * scaleY))

                For i As Integer = 0 To listeValeurs2.Count - 1
                    Dim canvasX As Single = left + i * spacingX
                    Dim canvasY As Single = top + height - ((listeValeurs2(i) * depassementHaut) / spacingY - valeurInitiale / spacingY) * scaleY

                    canvas.SetLineWidth(0.5)
                    canvas.LineTo(ConvertX(canvasX), ConvertY(canvasY))
                Next

                depassementHaut = 1.05
                canvas.LineTo(ConvertX(left + (listeValeurs2.Count - 1) * spacingX), ConvertY(top + height - ((listeValeurs2(listeValeurs2.Count - 1) * depassementHaut) / spacingY - valeurInitiale / spacingY) * scaleY))

                For i As Integer = listeValeurs2.Count - 1 To 0 Step -1
                    Dim canvasX As Single = left + i * spacingX
                    Dim canvasY As Single = top + height - ((listeValeurs2(i) * depassementHaut) / spacingY - valeurInitiale / spacingY) * scaleY

                    canvas.SetLineWidth(0.5)
                    canvas.LineTo(ConvertX(canvasX), ConvertY(canvasY))
                Next

                canvas.ClosePathFillStroke()
                canvas.Stroke()

            End If

            ' Supplies are a green polyline drawn after the band, so it is painted on top of it.
            If listeValeurs1.Count > 0 Then
                canvas.SetRGBColorStroke(vertRoDark.R, vertRoDark.G, vertRoDark.B)
                canvas.SetRGBColorFill(vertRoDark.R, vertRoDark.G, vertRoDark.B)

                canvas.MoveTo(ConvertX(left), ConvertY(top + height - ((listeValeurs1(0)) / spacingY - valeurInitiale / spacingY) * scaleY))

                For i As Integer = 0 To listeValeurs1.Count() - 1
                    Dim canvasX As Single = left + i * spacingX
                    Dim canvasY As Single = top + height - ((listeValeurs1(i)) / spacingY - valeurInitiale / spacingY) * scaleY

                    canvas.SetLineWidth(0.5)
                    canvas.LineTo(ConvertX(canvasX), ConvertY(canvasY))
                Next
            End If

            canvas.Stroke()
            canvas.ClosePath()

            'Dessin des petits box
            canvas.SetRGBColorFill(vertRoDark.R, vertRoDark.G, vertRoDark.B)
            ' Each supply point gets a filled green dot 2 mm across, bounded ±1 mm around the
            ' point.
            If listeValeurs1.Count > 0 Then
                For i As Integer = 0 To listeValeurs1.Count - 1
                    Dim canvasX As Single = left + i * spacingX
                    Dim canvasY As Single = top + height - ((listeValeurs1(i)) / spacingY - valeurInitiale / spacingY) * scaleY
                    canvas.Ellipse(ConvertX(canvasX - 1), ConvertY(canvasY + 1), ConvertX(canvasX + 1), ConvertY(canvasY - 1))
                    canvas.Fill()

                Next
            End If


        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the smallest value of the working list (listeValeurs1, or listeValeurs2 when noGraph
    ''' is non-zero) and of listeValeurs2. For example, {3,5} and {2,6} give 2. If the working list
    ''' is empty, the result is 0 whatever listeValeurs2 holds.
    ''' </summary>
    Private Function GetValeurDebut(listeValeurs1 As List(Of Single), listeValeurs2 As List(Of Single), Optional noGraph As Integer = 0) As Single
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim minValeur As Single
        Dim ListeTravail As List(Of Single)

        If noGraph = 0 Then
            ListeTravail = listeValeurs1
        Else
            ListeTravail = listeValeurs2
        End If

        If ListeTravail.Count > 0 Then
            minValeur = ListeTravail(0)

            For i As Integer = 0 To ListeTravail.Count - 1
                If ListeTravail(i) < minValeur Then minValeur = ListeTravail(i)
            Next

            If Not IsNothing(listeValeurs2) Then
                For i As Integer = 0 To listeValeurs2.Count - 1
                    If listeValeurs2(i) < minValeur Then minValeur = listeValeurs2(i)
                Next
            End If

        End If

        Return minValeur
    End Function

    ''' <summary>
    ''' Works like GetValeurDebut but for the largest value: {3,5} and {2,6} give 6, and an empty
    ''' working list gives 0.
    ''' </summary>
    Private Function GetValeurFin(listeValeurs1 As List(Of Single), listeValeurs2 As List(Of Single), Optional noGraph As Integer = 0) As Single
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim maxValeur As Single
        Dim ListeTravail As List(Of Single)

        If noGraph = 0 Then
            ListeTravail = listeValeurs1
        Else
            ListeTravail = listeValeurs2
        End If

        If ListeTravail.Count > 0 Then

            maxValeur = ListeTravail(0)

            For i As Integer = 0 To ListeTravail.Count - 1
                If ListeTravail(i) > maxValeur Then maxValeur = ListeTravail(i)
            Next

            If Not IsNothing(listeValeurs2) Then
                For i As Integer = 0 To listeValeurs2.Count - 1
                    If listeValeurs2(i) > maxValeur Then maxValeur = listeValeurs2(i)
                Next
            End If

        End If

        Return maxValeur
    End Function

    ''' <summary>
    ''' Graduates both sides of the frame with the Y scale the curves use (95% of the lowest to
    ''' 105% of the highest value).
    ''' </summary>
    Private Sub ImprimerAxeOrdonnes(height As Single, width As Single, listeValeurs1 As List(Of Single), listeValeurs2 As List(Of Single), left As Single, top As Single)
        Dim valeurInitiale As Single = 0.95 * GetValeurDebut(listeValeurs1, listeValeurs2)
        Dim valeurFinale As Single = 1.05 * GetValeurFin(listeValeurs1, listeValeurs2)
        Dim spacingY As Single = GetSpacingY(valeurInitiale, valeurFinale, 6, False)
        Dim scaleY As Single = GetScaleY(valeurInitiale, valeurFinale, spacingY, height)
        ' The same graduations are drawn at the frame's left edge and at left + width, its right
        ' edge; only the final flag differs between the two calls.
        ImprimerGraduationsY(valeurInitiale, spacingY, scaleY, height, left, top, False)
        ImprimerGraduationsY(valeurInitiale, spacingY, scaleY, height, left + width, top, True)
    End Sub
End Class
