' Draws a landscape A4 PDF report of one breeder's milk results for one type code, with up to four
' line charts placed two per page. The caller fills the state through the five setters and then
' calls ImprimerFichierPDF. That method picks the type colour and the page count, and hands each
' page to ImprimerPageEpuisette. The page method draws the header, banner, frame and footer logos,
' and calls ImprimerGrapheEpuisette for the charts of that page. Each chart queries dated
' readings, lays out a month or year axis, and plots one or two series on a range from
' GetValeurDebut and GetValeurFin. ImprimerAxeOrdonnes recomputes that same range to draw the
' graduations, so the two must stay in step.
Imports System.IO
Imports System.Reflection
Imports System.Windows.Resources
Imports System.Windows.Media
Imports System.Data.Linq.SqlClient
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.Utilities

Partial Public Class ImpressionEpuisette
    Inherits IImpression

    ''' <summary>
    ''' Colour of the type code, used for the title, the banner band and the page frame.
    ''' ImprimerFichierPDF sets it before any page is drawn, and only for type codes 2, 3 and 4.
    ''' </summary>
    Private EpuisetteCouleur As Color

    ''' <summary>
    ''' All of this state is read during ImprimerFichierPDF, so each setter must be called first.
    ''' Each entry of _listeGraphes is a chart code from 1 to 4, and its position decides the place:
    ''' 0 and 1 go left and right on page 1, and 2 and 3 go left and right on page 2.
    ''' </summary>
    Private _typeEpuisette As TypeEpuisette
    ''' <summary>
    ''' Only Nom_exploitation is read from it, for the page header.
    ''' </summary>
    Private _eleveur As Eleveur
    ''' <summary>
    ''' Inclusive bounds on the reading date in every chart query.
    ''' </summary>
    Private _dateDebut As Date
    Private _dateFin As Date
    Private _listeGraphes As List(Of Integer)

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub SetTypeEpuisette(ByVal typeEpuisette As TypeEpuisette)
        _typeEpuisette = typeEpuisette
    End Sub

    Public Sub SetEleveur(ByVal eleveur As Eleveur)
        _eleveur = eleveur
    End Sub

    Public Sub SetDateDebut(ByVal dateDebut As Date)
        _dateDebut = dateDebut
    End Sub

    Public Sub SetDateFin(ByVal dateFin As Date)
        _dateFin = dateFin
    End Sub

    Public Sub SetListeGraphes(ByVal listeGraphes As List(Of Integer))
        _listeGraphes = listeGraphes
    End Sub

    Public Overrides Function GetImpressionName() As String
        Return "fileEpuisette"
    End Function

    Public Overrides Function GetPageRotation() As Rectangle
        ' Landscape A4 is about 297 by 210 mm; the half-page chart widths and the footer positions
        ' below are sized from this page.
        Return PageSize.A4.Rotate
    End Function

    Public Overrides Function ImprimerFichierPDF() As Boolean

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())

        Dim indexPage As Integer = 0

        ' Type codes 3, 4 and 2 each get a colour; any other code leaves EpuisetteCouleur with the
        ' value it already held.
        Select Case _typeEpuisette.Code_type_epuisette
            Case 3
                EpuisetteCouleur = Color.FromRgb(117, 175, 219)
            Case 4
                EpuisetteCouleur = Color.FromRgb(32, 157, 161)
            Case 2
                EpuisetteCouleur = Color.FromRgb(0, 128, 0)
        End Select

        Dim NombrePages As Integer
        ' One or two charts fit on one page, and three or four charts take two pages. Any other
        ' count leaves NombrePages at 0, so no page is drawn.
        Select Case _listeGraphes.Count
            Case 1, 2
                NombrePages = 1
            Case 3, 4
                NombrePages = 2
        End Select

        ' NewPage comes before each page is drawn, and the number passed is 1 or 2, which is what
        ' ImprimerPageEpuisette uses to split the charts.
        For indexPage = 0 To NombrePages - 1
            doc.NewPage()
            ImprimerPageEpuisette(indexPage + 1)
        Next
    End Function

    Private Sub ImprimerPageEpuisette(ByVal noPage As Integer)

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        ' Any exception is logged and swallowed, so a failing step leaves the page partly drawn
        ' and the next page is still attempted.
        Try
            canvas.SetFontAndSize(bf_helv_bold, 16)
            ' The y figures count down from the top edge in millimetres. The baseline is set one
            ' text height below the 10 mm mark, so the top of the farm name lands near 10 mm.
            Dim hauteurTexte = PointsToMillimeters(16)
            AddTextAligned(0, _eleveur.Nom_exploitation, ConvertX(8), ConvertY(10 + hauteurTexte), 0)
            canvas.SetRGBColorFill(EpuisetteCouleur.R, EpuisetteCouleur.G, EpuisetteCouleur.B)
            canvas.SetFontAndSize(bf_helv_bold, 22)
            hauteurTexte = PointsToMillimeters(22)
            Dim drawText As String = TraitementChaines.Traduire("Résultats laitiers de votre troupeau")
            ' The title is centred by subtracting its measured width from the page width and
            ' halving the rest. For example, a 120 mm title on the 297 mm page starts at 88.5 mm.
            Dim textWidth As Single = PointsToMillimeters(canvas.GetEffectiveStringWidth(drawText, True))
            AddTextAligned(0, drawText, ConvertX((PointsToMillimeters(doc.PageSize.Width) - textWidth) / 2), ConvertY(15 + hauteurTexte), 0)
            ' The fill goes back to black so that the later text is not drawn in the type colour.
            canvas.SetRGBColorFill(0, 0, 0)


            ' The banner image is chosen by the same type codes as the colour; any other code
            ' keeps the previous nomImage.
            Select Case _typeEpuisette.Code_type_epuisette
                Case 3
                    nomImage = "VL.png"
                Case 4
                    nomImage = "BL.jpg"
                Case 2
                    nomImage = "CL.jpg"
            End Select

            If File.Exists(REP_APPLI & "/Images/Logos/" & nomImage) Then
                Dim uri As Uri = New Uri(REP_APPLI & "/Images/Logos/" & nomImage, UriKind.Absolute)
                Dim gif As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(uri)
                ' Scales the banner to the full page width while keeping its aspect ratio, so its
                ' height follows from the image proportions.
                gif.ScaleToFit(doc.PageSize.Width, doc.PageSize.Width * gif.Height / gif.Width)
                ' Centred horizontally; its top edge sits 25 mm below the page top, and its bottom
                ' edge one scaled height lower.
                gif.SetAbsolutePosition((doc.PageSize.Width - gif.ScaledWidth) / 2, ConvertY(PointsToMillimeters(gif.ScaledHeight) + 25))
                doc.Add(gif)

                ' Unless LOGO_SOCIETE matches the one excluded value, a rectangle in the type
                ' colour is laid over the banner from its left edge to the 70 mm mark, across its
                ' full height. Border 15 turns on all four sides.
                If LOGO_SOCIETE <> "CYNOBEX" Then
                    Dim cellule As New iTextSharp.text.Rectangle(((doc.PageSize.Width - gif.ScaledWidth) / 2), ConvertY(25), ConvertX(70), ConvertY(PointsToMillimeters(gif.ScaledHeight) + 25))
                    cellule.BackgroundColor = New BaseColor(EpuisetteCouleur.R, EpuisetteCouleur.G, EpuisetteCouleur.B)
                    cellule.Border = 15
                    doc.Add(cellule)
                End If
            End If

            ' Page frame 10 mm in from each side and from 68 mm to 180 mm down, bordered 1 mm
            ' thick in the type colour. The chart boxes sit inside it, between 78 and 171 mm.
            Dim rectangle As New Rectangle(ConvertX(10), ConvertY(68), ConvertX(PointsToMillimeters(doc.PageSize.Width) - 10), ConvertY(180))
            rectangle.BorderColor = New BaseColor(EpuisetteCouleur.R, EpuisetteCouleur.G, EpuisetteCouleur.B)
            rectangle.Border = 15
            rectangle.BorderWidth = MillimetersToPoints(1)
            doc.Add(rectangle)

            ' Page 1 shows positions 0 and 1, or only position 0 when one chart is asked for. Page
            ' 2 shows position 2 and, if present, position 3.
            If noPage = 1 Then
                For indexGraphe As Integer = 0 To Math.Min(1, _listeGraphes.Count - 1)
                    ImprimerGrapheEpuisette(indexGraphe)
                Next
            Else
                For indexGraphe As Integer = 2 To _listeGraphes.Count - 1
                    ImprimerGrapheEpuisette(indexGraphe)
                Next
            End If

            ' The footer logo path is the application folder joined to the returned logo path, and
            ' the logo is drawn only when that file exists.
            Dim image As String = REP_APPLI + GestionInterfaces.ApplicationJalveLio.GetLogoPath
            If image <> "" Then
                If File.Exists(image) Then
                    Dim uri As Uri = New Uri(image, UriKind.Absolute)
                    Dim gif As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(uri)
                    ' The width cap is 550 mm. hauteurMax is 24 mm times cap divided by width, so
                    ' any image narrower than the cap gets a 24 mm height. A wider image gets a
                    ' smaller height: a 3000 pt image against the cap of about 1559 pt gives about
                    ' 12.5 mm.
                    Dim largeurMax As Single = MillimetersToPoints(550)
                    If gif.Width < largeurMax Then
                        largeurMax = gif.Width
                    End If
                    Dim hauteurMax As Single = MillimetersToPoints(24) * (largeurMax / gif.Width)
                    ' The width is derived from the target height and the aspect ratio, so the
                    ' height is what binds ScaleToFit.
                    gif.ScaleToFit(hauteurMax * gif.Width / gif.Height, hauteurMax)
                    ' The bottom edge is at 190 mm plus the height, minus 6 mm, which puts the
                    ' logo's top about 184 mm down, just below the page frame.
                    gif.SetAbsolutePosition(ConvertX(10), ConvertY(190 + PointsToMillimeters(gif.ScaledHeight) - 6))
                    doc.Add(gif)

                    ' The second logo is tried only when the first one was drawn. Its path is used
                    ' as returned, with no application folder prefix.
                    image = GestionInterfaces.ApplicationJalveLio.GetIdealSystem
                    If image <> "" Then
                        uri = New Uri(image, UriKind.Absolute)
                        gif = iTextSharp.text.Image.GetInstance(uri)
                        ' Fixed 14 mm height with the width taken from the aspect ratio; its top
                        ' edge is 190 mm down and its left edge 100 mm in.
                        gif.ScaleToFit(MillimetersToPoints(14) * gif.Width / gif.Height, MillimetersToPoints(14))
                        gif.SetAbsolutePosition(ConvertX(100), ConvertY(190 + PointsToMillimeters(gif.ScaledHeight)))
                        doc.Add(gif)
                    End If
                End If
            End If


            canvas.SetFontAndSize(bf_helv, 10)
            hauteurTexte = PointsToMillimeters(10)
            ' Footer line whose top sits about 6 mm above the bottom edge, starting 190 mm from
            ' the left.
            AddTextAligned(0, TraitementChaines.Traduire("Document non contractuel"), ConvertX(190), ConvertY(PointsToMillimeters(doc.PageSize.Height) - 6 + hauteurTexte), 0)
            ' The French layout adds words around the date and time, and other languages get the
            ' bare date and time. Both versions start 45 mm from the right edge.
            If LANGUE_ABBR = "FR" Then
                AddTextAligned(0, "le " & Format(Now, "dd/MM/yyyy") & " à " & Format(Now, "HH:mm"), ConvertX(PointsToMillimeters(doc.PageSize.Width) - 45), ConvertY(PointsToMillimeters(doc.PageSize.Height) - 6 + hauteurTexte), 0)
            Else
                AddTextAligned(0, Format(Now, "dd/MM/yyyy") & "   " & Format(Now, "HH:mm"), ConvertX(PointsToMillimeters(doc.PageSize.Width) - 45), ConvertY(PointsToMillimeters(doc.PageSize.Height) - 6 + hauteurTexte), 0)
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod())
        End Try

    End Sub
    ''' <summary>
    ''' Draws the chart at position noGraphe of _listeGraphes. It fills one or two dated series from
    ''' the database, places the chart box by position and builds the x ticks from the date span. It
    ''' then strokes each series as a line and marks each reading with a dot.
    ''' </summary>
    Private Sub ImprimerGrapheEpuisette(ByVal noGraphe As Integer)

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())

        ' listeDates runs in parallel with listeValeurs1 for the first series, and listeDates2
        ' with listeValeurs2 for the second. Index i of a date list belongs to index i of its
        ' value list.
        Dim listeDates As New List(Of Date)
        Dim listeDates2 As New List(Of Date)
        Dim listeValeurs1 As New List(Of Single)
        Dim listeValeurs2 As New List(Of Single)

        Dim labelAxeX As String = ""
        Dim labelAxeY As String = ""

        ' True only for chart code 1. For that chart the second series gets its own vertical scale
        ' instead of sharing one with the first series.
        Dim isStadeLactation As Boolean = False

        Try
            ' Series 2 colour also paints the right-hand caption; series 1 colour paints the
            ' left-hand caption, the first line and its dots.
            Dim couleurValeurs2 As Color = Color.FromRgb(117, 175, 219)
            Dim couleurValeurs As Color = Color.FromRgb(0, 128, 0)
            Select Case _listeGraphes(noGraphe)
                ' Each query joins a reading to its parameter rows on reading code, user and
                ' region. It keeps the given type, the inclusive date span and the base technician
                ' and region, and returns value and date in date order. Only the parameter code
                ' differs between queries.
                Case 1
                    ' Lait brut
                    Dim q1 = (From pe In db.ParametreEpuisette _
                                            , e In db.Epuisette _
                                            Where e.Code_type_epuisette = _typeEpuisette.Code_type_epuisette _
                                                And e.Date_releve >= _dateDebut And e.Date_releve <= _dateFin _
                                                And pe.Code_parametre = 13 _
                                            And e.Code_user = CODE_TECHNICIEN_BASE _
                                                And e.Code_region_user = CODE_REGION_BASE _
                                                And e.Code_epuisette = pe.Code_epuisette _
                                                And e.Code_user = pe.Code_user _
                                                And e.Code_region_user = pe.Code_region_user _
                                          Select pe.Valeur, e.Date_releve _
                                          Order By Date_releve)
                    ' ToList runs the query at this point, so the loops below read plain lists.
                    Dim liste1Ordonnes = q1.ToList
                    Dim q2 = (From pe In db.ParametreEpuisette _
                                            , e In db.Epuisette _
                                            Where e.Code_type_epuisette = _typeEpuisette.Code_type_epuisette _
                                                And e.Date_releve >= _dateDebut And e.Date_releve <= _dateFin _
                                                And pe.Code_parametre = 14 _
                                            And e.Code_user = CODE_TECHNICIEN_BASE _
                                                And e.Code_region_user = CODE_REGION_BASE _
                                                And e.Code_epuisette = pe.Code_epuisette _
                                                And e.Code_user = pe.Code_user _
                                                And e.Code_region_user = pe.Code_region_user _
                                          Select pe.Valeur, e.Date_releve _
                                          Order By Date_releve)
                    Dim liste2Ordonnes = q2.ToList

                    ' Each series keeps the dates of its own readings, so the second series is
                    ' plotted against listeDates2 and each of its points sits at its own date.
                    For Each item In liste1Ordonnes
                        listeDates.Add(item.Date_releve)
                        listeValeurs1.Add(item.Valeur)
                    Next
                    For Each item In liste2Ordonnes
                        listeDates2.Add(item.Date_releve)
                        listeValeurs2.Add(item.Valeur)
                    Next

                    ' The two labels serve as captions for the two series: labelAxeX is printed
                    ' top left in the series 1 colour, and labelAxeY top right in the series 2
                    ' colour.
                    labelAxeX = TraitementChaines.Traduire("Stade de lactation") & TraitementChaines.Traduire(" (mois)")
                    labelAxeY = TraitementChaines.Traduire("Lait brut") & TraitementChaines.Traduire(" (kg/j)")
                    isStadeLactation = True

                ' isStadeLactation stays False here, so both series share one vertical range.
                Case 2
                    ' Taux butyreux
                    Dim q1 = (From pe In db.ParametreEpuisette _
                                            , e In db.Epuisette _
                                            Where e.Code_type_epuisette = _typeEpuisette.Code_type_epuisette _
                                                And e.Date_releve >= _dateDebut And e.Date_releve <= _dateFin _
                                                And pe.Code_parametre = 15 _
                                            And e.Code_user = CODE_TECHNICIEN_BASE _
                                                And e.Code_region_user = CODE_REGION_BASE _
                                                And e.Code_epuisette = pe.Code_epuisette _
                                                And e.Code_user = pe.Code_user _
                                                And e.Code_region_user = pe.Code_region_user _
                                          Select pe.Valeur, e.Date_releve _
                                          Order By Date_releve)
                    Dim liste1Ordonnes = q1.ToList
                    Dim q2 = (From pe In db.ParametreEpuisette _
                                            , e In db.Epuisette _
                                            Where e.Code_type_epuisette = _typeEpuisette.Code_type_epuisette _
                                                And e.Date_releve >= _dateDebut And e.Date_releve <= _dateFin _
                                                And pe.Code_parametre = 16 _
                                            And e.Code_user = CODE_TECHNICIEN_BASE _
                                                And e.Code_region_user = CODE_REGION_BASE _
                                                And e.Code_epuisette = pe.Code_epuisette _
                                                And e.Code_user = pe.Code_user _
                                                And e.Code_region_user = pe.Code_region_user _
                                          Select pe.Valeur, e.Date_releve _
                                          Order By Date_releve)
                    Dim liste2Ordonnes = q2.ToList

                    listeDates = New List(Of Date)
                    listeValeurs1 = New List(Of Single)
                    listeValeurs2 = New List(Of Single)

                    For Each item In liste1Ordonnes
                        listeDates.Add(item.Date_releve)
                        listeValeurs1.Add(item.Valeur)
                    Next
                    For Each item In liste2Ordonnes
                        listeDates2.Add(item.Date_releve)
                        listeValeurs2.Add(item.Valeur)
                    Next

                    labelAxeX = TraitementChaines.Traduire("Taux Butyreux") & TraitementChaines.Traduire(" (g/kg)")
                    labelAxeY = TraitementChaines.Traduire("Taux protéique") & TraitementChaines.Traduire(" (g/kg)")

                ' Single-series chart: listeValeurs2 and listeDates2 stay empty, so only the first
                ' series is drawn and no right-hand caption is printed.
                Case 3
                    ' Cellules somatiques
                    Dim q = (From pe In db.ParametreEpuisette _
                                            , e In db.Epuisette _
                                            Where e.Code_type_epuisette = _typeEpuisette.Code_type_epuisette _
                                                And e.Date_releve >= _dateDebut And e.Date_releve <= _dateFin _
                                                And pe.Code_parametre = 17 _
                                            And e.Code_user = CODE_TECHNICIEN_BASE _
                                                And e.Code_region_user = CODE_REGION_BASE _
                                                And e.Code_epuisette = pe.Code_epuisette _
                                                And e.Code_user = pe.Code_user _
                                                And e.Code_region_user = pe.Code_region_user _
                                          Select pe.Valeur, e.Date_releve _
                                          Order By Date_releve)
                    Dim listeOrdonnes = q.ToList

                    listeDates = New List(Of Date)
                    listeValeurs1 = New List(Of Single)
                    For Each item In listeOrdonnes
                        listeDates.Add(item.Date_releve)
                        listeValeurs1.Add(item.Valeur)
                    Next

                    labelAxeX = TraitementChaines.Traduire("Celulles somatiques") & TraitementChaines.Traduire(" (x1000/mL)")

                Case 4
                    ' Efficacité alimentaire
                    Dim q = (From pe In db.ParametreEpuisette _
                                            , e In db.Epuisette _
                                            Where e.Code_type_epuisette = _typeEpuisette.Code_type_epuisette _
                                                And e.Date_releve >= _dateDebut And e.Date_releve <= _dateFin _
                                                And pe.Code_parametre = 27 _
                                            And e.Code_user = CODE_TECHNICIEN_BASE _
                                                And e.Code_region_user = CODE_REGION_BASE _
                                                And e.Code_epuisette = pe.Code_epuisette _
                                                And e.Code_user = pe.Code_user _
                                                And e.Code_region_user = pe.Code_region_user _
                                          Select pe.Valeur, e.Date_releve _
                                          Order By Date_releve)
                    Dim listeOrdonnes = q.ToList

                    listeDates = New List(Of Date)
                    listeValeurs1 = New List(Of Single)
                    For Each item In listeOrdonnes
                        listeDates.Add(item.Date_releve)
                        listeValeurs1.Add(item.Valeur)
                    Next

                    labelAxeX = TraitementChaines.Traduire("Efficacité alimentaire") & TraitementChaines.Traduire(" (lait corrigé/kg MSI)")

            End Select

            Dim decalageGraphe As Single
            ' Positions 0 and 2 take the left half, starting at 21 mm. Positions 1 and 3 take the
            ' right half, starting 9 mm past the page middle, which is about 157.5 mm on landscape
            ' A4.
            If noGraphe = 0 Or noGraphe = 2 Then
                decalageGraphe = 21
            Else
                decalageGraphe = 9 + (PointsToMillimeters(doc.PageSize.Width) / 2)
            End If

            ' The chart box starts 78 mm down and is 93 mm tall. Its width is half the page minus
            ' 30 mm, about 118.5 mm here, so a left box ends near 139.5 mm.
            Dim hauteurPageMillimetre As Single = 78
            Dim rectangle As New Rectangle(ConvertX(decalageGraphe), ConvertY(hauteurPageMillimetre), ConvertX(decalageGraphe + (PointsToMillimeters(doc.PageSize.Width) / 2) - 18 - 6 - 6), ConvertY(hauteurPageMillimetre + 93))
            rectangle.Border = 15
            rectangle.BorderWidth = MillimetersToPoints(0.3)
            doc.Add(rectangle)

            'RECTANGLE UTILE GRAPHE 
            Dim hauteurUtileMillimetre As Single = 93
            ' The plot area is the box itself: x ticks span its full width, and values map onto
            ' its full height.
            Dim largeurUtileMillimetre As Single = (PointsToMillimeters(doc.PageSize.Width) / 2) - 18 - 6 - 6


            'LABELS AXES
            canvas.SetRGBColorFill(couleurValeurs.R, couleurValeurs.G, couleurValeurs.B)
            canvas.SetFontAndSize(bf_helv, 12)
            ' The caption sits 2 mm above the box, left-aligned at the left edge. The second
            ' caption is right-aligned by subtracting its measured width from the right edge minus
            ' 2 mm.
            AddTextAligned(0, labelAxeX, ConvertX(decalageGraphe + 2), ConvertY(hauteurPageMillimetre - 2), 0)
            If labelAxeY <> "" Then
                canvas.SetRGBColorFill(couleurValeurs2.R, couleurValeurs2.G, couleurValeurs2.B)
                canvas.SetFontAndSize(bf_helv, 12)
                Dim labelWidth As Single = PointsToMillimeters(canvas.GetEffectiveStringWidth(labelAxeY, True))
                AddTextAligned(0, labelAxeY, ConvertX(decalageGraphe + (PointsToMillimeters(doc.PageSize.Width) / 2) - 18 - 6 - 6 - 2 - labelWidth), ConvertY(hauteurPageMillimetre - 2), 0)
            End If
            canvas.SetRGBColorFill(0, 0, 0)

            ' listeDeMois holds the tick labels: month numbers when the span fits in twelve
            ' months, and year numbers otherwise.
            Dim listeDeMois As New List(Of Single)
            ' With no first-series date, no tick is made and dateSpacing stays 0.
            Dim currentDate As Date = Date.Now
            Dim maxDate As Date = Date.Now
            If listeDates.Count > 0 Then
                currentDate = listeDates(0)
                maxDate = listeDates(0)
                ' The earliest and latest dates are taken over both series, so both series share
                ' one time axis.
                For Each date_item As Date In listeDates.Concat(listeDates2)
                    If currentDate > date_item Then
                        currentDate = date_item
                    End If
                    If maxDate < date_item Then
                        maxDate = date_item
                    End If
                Next
                ' One month is added to the latest date, so the last reading's month start plus
                ' its day share still falls before the final tick.
                maxDate = maxDate.AddMonths(1)
                ' Example: readings from day 10 of month 3 to day 20 of month 7 of one year give a
                ' maxDate in month 8, which is within twelve months, so ticks 3 to 8 are made. A
                ' span from month 10 to month 2 of the next year gives ticks 10, 11, 12, 1, 2 and
                ' 3.
                If DateAdd("m", 12, currentDate) >= maxDate Then
                    If maxDate.Year = currentDate.Year Then
                        For i = currentDate.Month To maxDate.Month
                            listeDeMois.Add(i)
                        Next
                    Else
                        For i = currentDate.Month To 12
                            listeDeMois.Add(i)
                        Next
                        For i = 1 To maxDate.Month
                            listeDeMois.Add(i)
                        Next
                    End If
                Else
                    ' Longer spans get one tick per calendar year, from the first year to the year
                    ' of maxDate.
                    For i = currentDate.Year To maxDate.Year
                        listeDeMois.Add(i)
                    Next

                End If
            End If

            Dim dateSpacing As Single
            If listeDeMois.Count > 1 Then
                ' The full plot width is divided into count minus 1 gaps, so the first tick sits
                ' on the left edge and the last on the right. With the six ticks above, the
                ' spacing is 118.5 / 5 = 23.7 mm; with a single tick it stays 0.
                dateSpacing = largeurUtileMillimetre / (listeDeMois.Count - 1)
            End If
            For i As Integer = 0 To listeDeMois.Count - 1
                ' A zero-width rectangle with Border 4, the left side only, draws a vertical tick
                ' 2 mm tall across the bottom edge of the box.
                rectangle = New Rectangle(ConvertX(decalageGraphe + dateSpacing * (i)), ConvertY(hauteurPageMillimetre + hauteurUtileMillimetre - 1), ConvertX(decalageGraphe + dateSpacing * (i)), ConvertY(hauteurPageMillimetre + hauteurUtileMillimetre + 1))
                rectangle.Border = 4
                rectangle.BorderWidth = MillimetersToPoints(0.3)
                doc.Add(rectangle)

                Dim stringLabel As String
                ' In month mode each label gets a year. When maxDate's month is before the first
                ' month, months from the first month onward take the first year and smaller months
                ' take the last. Otherwise, months above maxDate's month take the first year and
                ' the rest take maxDate's year.
                If DateAdd("m", 12, currentDate) >= maxDate Then
                    If maxDate.Month < currentDate.Month Then
                        If listeDeMois(i) >= currentDate.Month Then
                            stringLabel = listeDeMois(i) & " - " & currentDate.Year
                        Else
                            stringLabel = listeDeMois(i) & " - " & maxDate.Year
                        End If
                    Else
                        If listeDeMois(i) > maxDate.Month Then
                            stringLabel = listeDeMois(i) & " - " & currentDate.Year
                        Else
                            stringLabel = listeDeMois(i) & " - " & maxDate.Year
                        End If
                    End If
                Else
                    stringLabel = listeDeMois(i)
                End If
                Dim hauteurTexte As Single
                ' Six or more ticks switch to a 6.5 pt font so that neighbouring labels fit. Each
                ' label is centred on its tick, 2 mm below the box.
                If listeDeMois.Count < 6 Then
                    canvas.SetFontAndSize(bf_helv, 10)
                    hauteurTexte = PointsToMillimeters(10)
                Else
                    canvas.SetFontAndSize(bf_helv, 6.5)
                    hauteurTexte = PointsToMillimeters(6.5)
                End If
                Dim labelWidth As Single = PointsToMillimeters(canvas.GetEffectiveStringWidth(stringLabel, True))
                AddTextAligned(0, stringLabel, ConvertX(decalageGraphe + dateSpacing * (i) - (labelWidth / 2)), ConvertY(hauteurPageMillimetre + hauteurUtileMillimetre + 2 + hauteurTexte), 0)
            Next

            ' The range comes from the first series, widened by the second unless isStadeLactation
            ' is set. GetSpacingY turns it into a step, and GetScaleY gives the millimetres per
            ' step. These are the same calls ImprimerAxeOrdonnes makes for the graduations.
            Dim valeurDebut As Single = GetValeurDebut(listeValeurs1, listeValeurs2, isStadeLactation)
            Dim valeurFin As Single = GetValeurFin(listeValeurs1, listeValeurs2, isStadeLactation)

            Dim spacingY As Single = GetSpacingY(valeurDebut, valeurFin, 6, False)
            Dim scaleY As Single = GetScaleY(valeurDebut, valeurFin, spacingY, hauteurUtileMillimetre)

            ImprimerAxeOrdonnes(isStadeLactation, hauteurUtileMillimetre, largeurUtileMillimetre, listeValeurs1, listeValeurs2, decalageGraphe, hauteurPageMillimetre)

            canvas.SetRGBColorStroke(couleurValeurs.R, couleurValeurs.G, couleurValeurs.B)
            canvas.SetRGBColorFill(couleurValeurs.R, couleurValeurs.G, couleurValeurs.B)

            ' The path starts at the x of the earliest date on the axis, and LineTo then joins
            ' each reading in date order. The stroke is issued once, after the loop.
            If listeValeurs1.Count > 0 Then
                If DateAdd("m", 12, currentDate) >= maxDate Then
                    canvas.MoveTo(ConvertX(decalageGraphe + (currentDate.Day / 30) * dateSpacing), ConvertY(hauteurPageMillimetre + hauteurUtileMillimetre - ((listeValeurs1(0) / spacingY) - (valeurDebut / spacingY)) * scaleY))
                Else
                    canvas.MoveTo(ConvertX(decalageGraphe + (currentDate.Month / 12) * dateSpacing), ConvertY(hauteurPageMillimetre + hauteurUtileMillimetre - ((listeValeurs1(0) / spacingY) - (valeurDebut / spacingY)) * scaleY))
                End If

                For i = 0 To listeValeurs1.Count - 1
                    Dim hauteurCourante As Single
                    If DateAdd("m", 12, currentDate) >= maxDate Then
                        ' In month mode, x is whole months from the earliest date times the
                        ' spacing, plus the day as a share of 30 days. From the day-10 start, a
                        ' reading on day 15 two months later gives 21 + 2 × 23.7 + 0.5 × 23.7 =
                        ' 80.25 mm on a left chart. Year mode uses whole years plus month/12 of a
                        ' spacing instead.
                        hauteurCourante = decalageGraphe + (DateDiff(DateInterval.Month, currentDate, listeDates(i))) * dateSpacing + (((listeDates(i).Day / 30) * (dateSpacing)))
                    Else
                        hauteurCourante = decalageGraphe + (DateDiff(DateInterval.Year, currentDate, listeDates(i))) * dateSpacing + (((listeDates(i).Month / 12) * (dateSpacing)))
                    End If
                    ' y is the number of spacingY steps above valeurDebut, times scaleY mm,
                    ' counted up from the box bottom at 171 mm. The lowest value therefore sits on
                    ' the bottom edge.
                    Dim PosY As Single = hauteurPageMillimetre + hauteurUtileMillimetre - ((listeValeurs1(i) / spacingY) - (valeurDebut / spacingY)) * scaleY
                    canvas.SetLineWidth(0.5)
                    canvas.LineTo(ConvertX(hauteurCourante), ConvertY(PosY))
                Next
            End If
            canvas.Stroke()
            If Not IsNothing(listeValeurs2) Then
                If listeValeurs2.Count > 0 Then
                    canvas.SetRGBColorStroke(couleurValeurs2.R, couleurValeurs2.G, couleurValeurs2.B)

                    ' On the lactation chart, the second series is mapped onto its own range
                    ' before its line is built, with the first series' step passed in.
                    If isStadeLactation Then
                        valeurDebut = GetValeurDebut(listeValeurs1, listeValeurs2, isStadeLactation, 1)
                        valeurFin = GetValeurFin(listeValeurs1, listeValeurs2, isStadeLactation, 1)
                        spacingY = GetSpacingY(valeurDebut, valeurFin, spacingY, True)
                        scaleY = GetScaleY(valeurDebut, valeurFin, spacingY, hauteurUtileMillimetre)
                    End If
                    If DateAdd("m", 12, currentDate) >= maxDate Then
                        ' The start point here is the second series' own first reading, computed
                        ' the same way as in the loop below.
                        canvas.MoveTo(ConvertX(decalageGraphe + (DateDiff(DateInterval.Month, currentDate, listeDates2(0))) * dateSpacing + (listeDates2(0).Day / 30) * dateSpacing), ConvertY(hauteurPageMillimetre + hauteurUtileMillimetre - ((listeValeurs2(0) / spacingY) - (valeurDebut / spacingY)) * scaleY))
                    Else
                        canvas.MoveTo(ConvertX(decalageGraphe + (DateDiff(DateInterval.Year, currentDate, listeDates2(0))) * dateSpacing + (listeDates2(0).Month / 12) * dateSpacing), ConvertY(hauteurPageMillimetre + hauteurUtileMillimetre - ((listeValeurs2(0) / spacingY) - (valeurDebut / spacingY)) * scaleY))
                    End If

                    For i = 0 To listeValeurs2.Count - 1
                        Dim hauteurCourante As Single
                        If DateAdd("m", 12, currentDate) >= maxDate Then
                            hauteurCourante = decalageGraphe + (DateDiff(DateInterval.Month, currentDate, listeDates2(i))) * dateSpacing + (((listeDates2(i).Day / 30) * (dateSpacing)))
                        Else
                            hauteurCourante = decalageGraphe + (DateDiff(DateInterval.Year, currentDate, listeDates2(i))) * dateSpacing + (((listeDates2(i).Month / 12) * (dateSpacing)))
                        End If
                        Dim PosY As Single = hauteurPageMillimetre + hauteurUtileMillimetre - ((listeValeurs2(i) / spacingY) - (valeurDebut / spacingY)) * scaleY
                        canvas.SetLineWidth(0.5)
                        canvas.LineTo(ConvertX(hauteurCourante), ConvertY(PosY))
                    Next
                    canvas.Stroke()

                    ' The first series' scale is restored so that the dots below match its line.
                    If isStadeLactation Then
                        valeurDebut = GetValeurDebut(listeValeurs1, listeValeurs2, isStadeLactation)
                        valeurFin = GetValeurFin(listeValeurs1, listeValeurs2, isStadeLactation)
                        spacingY = GetSpacingY(valeurDebut, valeurFin, 6, False)
                        scaleY = GetScaleY(valeurDebut, valeurFin, spacingY, hauteurUtileMillimetre)
                    End If

                End If
            End If
            ' Dots are drawn after both lines. Each one is a 2 mm circle centred on its reading
            ' and filled in the colour of its series.
            canvas.SetRGBColorFill(couleurValeurs.R, couleurValeurs.G, couleurValeurs.B)
            If listeValeurs1.Count > 0 Then
                For i = 0 To listeValeurs1.Count - 1
                    Dim hauteurCourante As Single
                    If DateAdd("m", 12, currentDate) >= maxDate Then
                        hauteurCourante = decalageGraphe + (DateDiff(DateInterval.Month, currentDate, listeDates(i))) * dateSpacing + (((listeDates(i).Day / 30) * (dateSpacing)))
                    Else
                        hauteurCourante = decalageGraphe + (DateDiff(DateInterval.Year, currentDate, listeDates(i))) * dateSpacing + (((listeDates(i).Month / 12) * (dateSpacing)))
                    End If
                    Dim PosY As Single = hauteurPageMillimetre + hauteurUtileMillimetre - ((listeValeurs1(i) / spacingY) - (valeurDebut / spacingY)) * scaleY
                    canvas.Ellipse(ConvertX(hauteurCourante - 1), ConvertY(PosY + 1), ConvertX(hauteurCourante + 1), ConvertY(PosY - 1))
                    canvas.Fill()
                Next
            End If
            If Not IsNothing(listeValeurs2) Then
                If listeValeurs2.Count > 0 Then
                    ' The second series' own scale is set again for its dots, as in the line pass;
                    ' each dot lands on its line only while this order of recomputation is kept.
                    If isStadeLactation Then
                        valeurDebut = GetValeurDebut(listeValeurs1, listeValeurs2, isStadeLactation, 1)
                        valeurFin = GetValeurFin(listeValeurs1, listeValeurs2, isStadeLactation, 1)
                        spacingY = GetSpacingY(valeurDebut, valeurFin, spacingY, True)
                        scaleY = GetScaleY(valeurDebut, valeurFin, spacingY, hauteurUtileMillimetre)
                    End If
                    canvas.SetRGBColorFill(couleurValeurs2.R, couleurValeurs2.G, couleurValeurs2.B)
                    For i = 0 To listeValeurs2.Count - 1
                        Dim hauteurCourante As Single
                        If DateAdd("m", 12, currentDate) >= maxDate Then
                            hauteurCourante = decalageGraphe + (DateDiff(DateInterval.Month, currentDate, listeDates2(i))) * dateSpacing + (((listeDates2(i).Day / 30) * (dateSpacing)))
                        Else
                            hauteurCourante = decalageGraphe + (DateDiff(DateInterval.Year, currentDate, listeDates2(i))) * dateSpacing + (((listeDates2(i).Month / 12) * (dateSpacing)))
                        End If

                        Dim PosY As Single = hauteurPageMillimetre + hauteurUtileMillimetre - ((listeValeurs2(i) / spacingY) - (valeurDebut / spacingY)) * scaleY
                        'CERCLE
                        canvas.Ellipse(ConvertX(hauteurCourante - 1), ConvertY(PosY + 1), ConvertX(hauteurCourante + 1), ConvertY(PosY - 1))
                        canvas.Fill()
                    Next
                End If
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' Returns the lowest value of listeValeurs1 when noGraph is 0, and of listeValeurs2 for any
    ''' other noGraph. When isStadeLactation is False and listeValeurs2 is set, the second list also
    ''' counts, giving both series one range. An empty chosen list yields 0 even if the other list
    ''' has values. Example: {30, 28} and {32.5, 31} give 28, or 31 when noGraph is 1.
    ''' </summary>
    Private Function GetValeurDebut(ByVal listeValeurs1 As List(Of Single), ByVal listeValeurs2 As List(Of Single), isStadeLactation As Boolean, Optional ByVal noGraph As Integer = 0) As Single

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())

        Dim valeurDebut As Single

        Dim listeValeurs As List(Of Single)
        If noGraph = 0 Then
            listeValeurs = listeValeurs1
        Else
            listeValeurs = listeValeurs2
        End If

        If listeValeurs.Count > 0 Then
            valeurDebut = listeValeurs(0)
            For i = 0 To listeValeurs.Count - 1
                If listeValeurs(i) < valeurDebut Then
                    valeurDebut = listeValeurs(i)
                End If
            Next

            If Not IsNothing(listeValeurs2) And Not isStadeLactation Then
                For i = 0 To listeValeurs2.Count - 1
                    If listeValeurs2(i) < valeurDebut Then
                        valeurDebut = listeValeurs2(i)
                    End If
                Next
            End If
        End If

        Return valeurDebut

    End Function

    ''' <summary>
    ''' Mirror of GetValeurDebut for the highest value, with the same list choice, the same widening
    ''' rule and 0 for an empty chosen list. With the lists above it gives 32.5, or 30 for the
    ''' lactation chart's first series.
    ''' </summary>
    Private Function GetValeurFin(ByVal listeValeurs1 As List(Of Single), ByVal listeValeurs2 As List(Of Single), isStadeLactation As Boolean, Optional ByVal noGraph As Integer = 0) As Single

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())

        Dim valeurFin As Single

        Dim listeValeurs As List(Of Single)
        If noGraph = 0 Then
            listeValeurs = listeValeurs1
        Else
            listeValeurs = listeValeurs2
        End If

        If listeValeurs.Count > 0 Then
            valeurFin = listeValeurs(0)
            For i = 0 To listeValeurs.Count - 1
                If listeValeurs(i) > valeurFin Then
                    valeurFin = listeValeurs(i)
                End If
            Next

            If Not IsNothing(listeValeurs2) And Not isStadeLactation Then
                For i = 0 To listeValeurs2.Count - 1
                    If listeValeurs2(i) > valeurFin Then
                        valeurFin = listeValeurs2(i)
                    End If
                Next
            End If
        End If

        Return valeurFin

    End Function

    ''' <summary>
    ''' Graduates the left side with the first series' scale. The lactation chart plots its second
    ''' series on its own scale, which then graduates the right side.
    ''' </summary>
    Private Sub ImprimerAxeOrdonnes(isStadeLactation As Boolean, height As Single, width As Single, listeValeurs1 As List(Of Single), listeValeurs2 As List(Of Single), left As Single, top As Single)
        ' Recomputes the range and step exactly as ImprimerGrapheEpuisette does for its first
        ' series, so the left graduations line up with the plotted values. The 6 and False
        ' arguments must match the ones used there.
        Dim valeurDebut As Single = GetValeurDebut(listeValeurs1, listeValeurs2, isStadeLactation)
        Dim valeurFin As Single = GetValeurFin(listeValeurs1, listeValeurs2, isStadeLactation)
        Dim spacingY As Single = GetSpacingY(valeurDebut, valeurFin, 6, False)
        ImprimerGraduationsY(valeurDebut, spacingY, GetScaleY(valeurDebut, valeurFin, spacingY, height), height, left, top, False)
        ' The right side, at left plus width (the box's right edge), is graduated only for the
        ' lactation chart when it has second-series values. It uses the same arguments as that
        ' chart's second-series pass.
        If isStadeLactation AndAlso Not IsNothing(listeValeurs2) AndAlso listeValeurs2.Count > 0 Then
            valeurDebut = GetValeurDebut(listeValeurs1, listeValeurs2, isStadeLactation, 1)
            valeurFin = GetValeurFin(listeValeurs1, listeValeurs2, isStadeLactation, 1)
            spacingY = GetSpacingY(valeurDebut, valeurFin, spacingY, True)
            ImprimerGraduationsY(valeurDebut, spacingY, GetScaleY(valeurDebut, valeurFin, spacingY, height), height, left + width, top, True)
        End If
    End Sub
End Class
