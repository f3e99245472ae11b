Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
''' <summary>
''' Fills the Lignes of an XYLineChart: requirement and supply per complementation level or per
''' live weight, and the dated series of the epuisette results.
''' </summary>
Module ChartOutils

    Public Sub Clear(chart As XYLineChart)
        ' RedrawPlotLines runs right after Lignes is emptied, as in the other public routines
        ' here, so the plot reflects the empty list.
        chart.Lignes.Clear()
        chart.RedrawPlotLines()
    End Sub

    ''' <summary>
    ''' Lays element out at width x height, draws it into a bitmap and puts that on the clipboard.
    ''' </summary>
    Public Sub CopyChartToClipboard(element As FrameworkElement, chart As XYLineChart, width As Single, height As Single)
        ' Measure and Arrange at the requested size, followed by UpdateLayout, lay the element out
        ' at exactly width x height whatever size it has on screen. The bitmap therefore captures
        ' that size.
        element.Measure(New Size(width, height))
        element.Arrange(New Rect(0, 0, width, height))
        element.UpdateLayout()
        chart.RedrawPlotLines()
        ' At 96 dpi one device-independent unit is one pixel, so an 800 x 600 request gives an 800
        ' x 600 bitmap. CInt rounds a fractional size to the nearest whole pixel.
        Dim image As New RenderTargetBitmap(CInt(width), CInt(height), 96, 96, PixelFormats.Pbgra32)
        image.Render(element)
        Clipboard.SetImage(image)
        ' Invalidating the measure afterwards lets the element's own container lay it out again,
        ' replacing the forced size on the next layout pass.
        element.InvalidateMeasure()
    End Sub

    Public Sub AddMSTILines(chart As XYLineChart, etapeCalcul As EtapeCalcul, niveauMax As Integer)
        ' These wrappers differ only in the selector passed to AddNiveauxLines, which picks the
        ' same quantity out of both the requirement and the supply.
        AddNiveauxLines(chart, etapeCalcul, niveauMax, Function(ab) ab.MSTI)
    End Sub

    Public Sub AddUFLLines(chart As XYLineChart, etapeCalcul As EtapeCalcul, niveauMax As Integer)
        AddNiveauxLines(chart, etapeCalcul, niveauMax, Function(ab) ab.UFL)
    End Sub

    Public Sub AddMATLines(chart As XYLineChart, etapeCalcul As EtapeCalcul, niveauMax As Integer)
        AddNiveauxLines(chart, etapeCalcul, niveauMax, Function(ab) ab.SystemeProteique.MAT)
    End Sub

    Public Sub AddPMSLines(chart As XYLineChart, etapeCalcul As EtapeCalcul, niveauMax As Integer)
        AddNiveauxLines(chart, etapeCalcul, niveauMax, Function(ab) ab.SystemeProteique.PMS)
    End Sub

    Public Sub AddMaEffLines(chart As XYLineChart, etapeCalcul As EtapeCalcul, niveauMax As Integer)
        AddNiveauxLines(chart, etapeCalcul, niveauMax, Function(ab) ab.SystemeProteique.MAEff)
    End Sub

    Public Sub AddPDINLines(chart As XYLineChart, etapeCalcul As EtapeCalcul, niveauMax As Integer)
        AddNiveauxLines(chart, etapeCalcul, niveauMax, Function(ab) ab.SystemeProteique.PDIN)
    End Sub

    Public Sub AddPDIELines(chart As XYLineChart, etapeCalcul As EtapeCalcul, niveauMax As Integer)
        AddNiveauxLines(chart, etapeCalcul, niveauMax, Function(ab) ab.SystemeProteique.PDIE)
    End Sub

    Public Sub AddUFLRationnementLines(chart As XYLineChart, table As List(Of LigneRationnement))
        AddPoidsLines(chart, table, Function(ab) ab.UFL)
    End Sub

    ''' <summary>
    ''' The columns of bilan are the ration's rationing lines, whose requirement and supply are drawn.
    ''' </summary>
    Public Sub AddUFLRationnementLines(chart As XYLineChart, bilan As List(Of BilanRationnement), ration As Ration)
        ' Draws from the ration's own rationing table through the list overload, so every drawn
        ' value comes from ration and not from bilan.
        AddUFLRationnementLines(chart, ration.TableauRationnement.ListeLignes)
    End Sub

    Public Sub AddPMSRationnementLines(chart As XYLineChart, table As List(Of LigneRationnement))
        AddPoidsLines(chart, table, Function(ab) ab.SystemeProteique.PMS)
    End Sub

    Public Sub AddMaEffRationnementLines(chart As XYLineChart, table As List(Of LigneRationnement))
        AddPoidsLines(chart, table, Function(ab) ab.SystemeProteique.MAEff)
    End Sub

    ''' <summary>
    ''' One line per series, dates on the X axis (as OLE dates); the second series is drawn only
    ''' when given.
    ''' </summary>
    Public Sub AddEpuisetteLines(chart As XYLineChart, listeDates As List(Of Date), listeValeurs1 As List(Of Single), nom1 As String,
                                 listeValeurs2 As List(Of Single), nom2 As String, isEfficacite As Boolean)
        ' Both series use listeDates for X. The first series is blue, the second red, and a single
        ' redraw covers both.
        AddDatesLine(chart, listeDates, listeValeurs1, nom1, Brushes.Blue)
        If Not IsNothing(listeValeurs2) Then AddDatesLine(chart, listeDates, listeValeurs2, nom2, Brushes.Red)
        chart.RedrawPlotLines()
    End Sub

    Public Sub AddEpuisetteStadeLactationLines(chart As XYLineChart, listeDates As List(Of Date), listeValeurs1 As List(Of Single), nom1 As String,
                                               listeValeurs2 As List(Of Single), nom2 As String)
        ' Same drawing as AddEpuisetteLines, with isEfficacite passed as False.
        AddEpuisetteLines(chart, listeDates, listeValeurs1, nom1, listeValeurs2, nom2, False)
    End Sub

    ''' <summary>
    ''' The step's share of each sieving class (indicators 30 to 33, nutrients 136 to 133), the
    ''' products' fresh-matter mean as GestionCalcul.RenvoieValeurTamisage takes it, and dashed
    ''' bounds at minValeur and maxValeur.
    ''' </summary>
    Public Sub AddTailleDesParticulesLines(chart As XYLineChart, etapeCalcul As EtapeCalcul, minValeur As Single, maxValeur As Single)
        ' Without a step or its data there is nothing to average, so the chart is left untouched.
        If IsNothing(etapeCalcul) OrElse IsNothing(etapeCalcul.Donnees) Then Exit Sub
        Dim produits = etapeCalcul.Donnees.ListeProduitCumulee
        ' Val converts each Quantite_MB and gives 0 when there is no leading number, so such a
        ' product adds nothing to the total.
        Dim totalMB = produits.Sum(Function(p) CSng(Val(p.Quantite_MB)))
        Dim classes = NouvelleLigne(TraitementChaines.Traduire("Taille des particules", False, False, ""), Brushes.Blue)
        Dim codes = {CodesNutriments.Tamisage4, CodesNutriments.Tamisage4_8, CodesNutriments.Tamisage8_9, CodesNutriments.Tamisage19}
        For i = 0 To codes.Length - 1
            Dim code = codes(i)
            ' This is a mean weighted by fresh matter: each product's ValeurMB for the code is
            ' multiplied by its quantity, summed, and divided by totalMB. Products of 10 and 30
            ' with values 20 and 40 give (200 + 1200) / 40 = 35. A product with no nutrient list
            ' counts as 0, and a zero total gives 0 instead of a division by zero.
            Dim valeur = If(totalMB > 0, produits.Sum(Function(p) If(p.ListeNutrimentsProduit, New List(Of NutrimentsRationEnCours)).Where(Function(n) n.Code_nutriment = code).Sum(Function(n) n.ValeurMB) * Val(p.Quantite_MB)) / totalMB, 0)
            ' X is the class position, 1 to 4 in the order of codes, not a particle size.
            classes.Points.Add(New Point(i + 1, valeur))
        Next
        chart.Lignes.Add(classes)
        ' Each bound is a flat dashed line from X 1 to X 4, labelled with its value in the format
        ' 0.##, so 12.5 shows as 12.5 and 3 shows as 3.
        For Each borne In {minValeur, maxValeur}
            Dim ligne = NouvelleLigne(Format(borne, "0.##"), Brushes.Gray)
            ligne.StrokeDashArray = New DoubleCollection({4, 2})
            ligne.Points.Add(New Point(1, borne))
            ligne.Points.Add(New Point(codes.Length, borne))
            chart.Lignes.Add(ligne)
        Next
        chart.RedrawPlotLines()
    End Sub

    ''' <summary>
    ''' Requirement and supply at each complementation level of the step (level value on X), and
    ''' a dashed upright at niveauMax when it is set.
    ''' </summary>
    Private Sub AddNiveauxLines(chart As XYLineChart, etapeCalcul As EtapeCalcul, niveauMax As Integer, valeur As Func(Of ListeApportsBesoins, Single))
        If IsNothing(etapeCalcul) OrElse IsNothing(etapeCalcul.ListeNiveauCI) Then Exit Sub
        ' Levels with no computed data are dropped and the rest are sorted by Valeur, so each
        ' polyline runs from left to right.
        Dim niveaux = etapeCalcul.ListeNiveauCI.Where(Function(n) Not IsNothing(n.Donnees)).OrderBy(Function(n) n.Valeur).ToList
        Dim besoins = NouvelleLigne(TraitementChaines.Traduire("Besoins", False, False, ""), Brushes.Red)
        Dim apports = NouvelleLigne(TraitementChaines.Traduire("Apports", False, False, ""), Brushes.Blue)
        For Each niveau In niveaux
            besoins.Points.Add(New Point(niveau.Valeur, valeur(niveau.Donnees.Besoins)))
            apports.Points.Add(New Point(niveau.Valeur, valeur(niveau.Donnees.Apports)))
        Next
        chart.Lignes.Add(besoins)
        chart.Lignes.Add(apports)
        ' Max throws on an empty sequence, so the upright is drawn only when niveauMax is positive
        ' and at least one level was plotted. When that holds, apports has as many points as
        ' besoins.
        If niveauMax > 0 AndAlso besoins.Points.Count > 0 Then
            ' The upright reaches the higher of the two peaks: a requirement peaking at 18 and a
            ' supply peaking at 21 give a line from (niveauMax, 0) to (niveauMax, 21).
            Dim haut = Math.Max(besoins.Points.Max(Function(p) p.Y), apports.Points.Max(Function(p) p.Y))
            Dim maximum = NouvelleLigne(TraitementChaines.Traduire("Niveau maximum", False, False, ""), Brushes.Gray)
            maximum.StrokeDashArray = New DoubleCollection({4, 2})
            maximum.Points.Add(New Point(niveauMax, 0))
            maximum.Points.Add(New Point(niveauMax, haut))
            chart.Lignes.Add(maximum)
        End If
        chart.RedrawPlotLines()
    End Sub

    ''' <summary>
    ''' Requirement and supply of each line of the rationing table, live weight on X.
    ''' </summary>
    Private Sub AddPoidsLines(chart As XYLineChart, table As List(Of LigneRationnement), valeur As Func(Of ListeApportsBesoins, Single))
        If IsNothing(table) Then Exit Sub
        Dim besoins = NouvelleLigne(TraitementChaines.Traduire("Besoins", False, False, ""), Brushes.Red)
        Dim apports = NouvelleLigne(TraitementChaines.Traduire("Apports", False, False, ""), Brushes.Blue)
        ' A line is plotted only when its whole chain of RationLigne, EtapeEnCours and Donnees is
        ' present. Lines are ordered by Poids so that X rises along the polyline.
        For Each ligne In table.Where(Function(l) Not IsNothing(l.RationLigne) AndAlso Not IsNothing(l.RationLigne.EtapeEnCours) _
                                          AndAlso Not IsNothing(l.RationLigne.EtapeEnCours.Donnees)).OrderBy(Function(l) l.Poids)
            besoins.Points.Add(New Point(ligne.Poids, valeur(ligne.RationLigne.EtapeEnCours.Donnees.Besoins)))
            apports.Points.Add(New Point(ligne.Poids, valeur(ligne.RationLigne.EtapeEnCours.Donnees.Apports)))
        Next
        chart.Lignes.Add(besoins)
        chart.Lignes.Add(apports)
        chart.RedrawPlotLines()
    End Sub

    Private Sub AddDatesLine(chart As XYLineChart, listeDates As List(Of Date), listeValeurs As List(Of Single), nom As String, couleur As Brush)
        If IsNothing(listeDates) OrElse IsNothing(listeValeurs) Then Exit Sub
        Dim ligne = NouvelleLigne(nom, couleur)
        ' Pairing stops at the shorter list: 5 dates with 3 values give 3 points.
        For i = 0 To Math.Min(listeDates.Count, listeValeurs.Count) - 1
            ' ToOADate turns each date into a day count held as a Double, so X grows with time and
            ' the fraction of a day keeps the hour.
            ligne.Points.Add(New Point(listeDates(i).ToOADate, listeValeurs(i)))
        Next
        chart.Lignes.Add(ligne)
    End Sub

    Private Function NouvelleLigne(nom As String, couleur As Brush) As Polyline
        ' The name appears only as the tooltip, and every line built here is drawn 2 units thick.
        Return New Polyline With {.Stroke = couleur, .StrokeThickness = 2, .ToolTip = nom}
    End Function

End Module
