' A WPF user control that wraps the chart element ucChart and redraws it for one kind of series at
' a time. Every Rafraichit method follows the same order: ChartOutils.Clear empties the chart, a
' ChartOutils helper adds the lines, the title is blanked and the axis labels are set. The methods
' that take an EtapeCalcul also pass NiveauMax, so that property should be set before they are
' called. The Epuisette and particle-size variants blank all labels and collapse the title and
' axis text elements, and the load handler asks ucChart to redraw its plot lines.
Imports System
Imports System.Windows
Imports System.Windows.Controls

Public Class GraphCI
    Inherits UserControl

    ''' <summary>
    ''' Backing field for NiveauMax; it holds the Integer default of 0 until assigned and is read
    ''' each time an EtapeCalcul-based Rafraichit method runs.
    ''' </summary>
    Dim _niveauMax As Integer
    Public Property NiveauMax() As Integer
        Get
            Return _niveauMax
        End Get
        Set(value As Integer)
            _niveauMax = value
        End Set
    End Property

    ''' <summary>
    ''' Hands the named elements plotToCopy and ucChart to ChartOutils together with the requested
    ''' width and height.
    ''' </summary>
    Protected Sub CopyChartToClipboard(element As FrameworkElement, width As Single, height As Single)
        ChartOutils.CopyChartToClipboard(plotToCopy, ucChart, width, height)
    End Sub


    ''' <summary>
    ''' Asks ucChart to redraw its plot lines once WPF raises Loaded for this control.
    ''' </summary>
    Private Sub GraphCI_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        ucChart.RedrawPlotLines()
    End Sub

    ''' <summary>
    ''' InitializeComponent builds the XAML-declared elements such as ucChart, so it has to run
    ''' before any Rafraichit method touches them.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Clearing first keeps lines from a previous call off the chart; NiveauMax is read at call
    ''' time, so a later change only shows on the next refresh.
    ''' </summary>
    Public Sub RafraichitMSTI(etapeCalcul As EtapeCalcul)
        ChartOutils.Clear(ucChart)
        ChartOutils.AddMSTILines(ucChart, etapeCalcul, NiveauMax)
        ' The title stays empty on this chart, and only the two axis labels describe the plotted
        ' series; each label string is passed through TraitementChaines.Traduire before display.
        ucChart.Title = ""
        ucChart.XAxisLabel = TraitementChaines.Traduire("Niveau de production", False, False, "")
        ucChart.YAxisLabel = TraitementChaines.Traduire("kg MSI/j", False, False, "")
    End Sub

    Public Sub RafraichitUFL(etapeCalcul As EtapeCalcul)
        ChartOutils.Clear(ucChart)
        ChartOutils.AddUFLLines(ucChart, etapeCalcul, NiveauMax)
        ucChart.Title = ""
        ucChart.XAxisLabel = TraitementChaines.Traduire("Niveau de production", False, False, "")
        ucChart.YAxisLabel = TraitementChaines.Traduire("UFL/j", False, False, "")
    End Sub

    Public Sub RafraichitMAT(etapeCalcul As EtapeCalcul)
        ChartOutils.Clear(ucChart)
        ChartOutils.AddMATLines(ucChart, etapeCalcul, NiveauMax)
        ucChart.Title = ""
        ucChart.XAxisLabel = TraitementChaines.Traduire("Niveau de production", False, False, "")
        ucChart.YAxisLabel = TraitementChaines.Traduire("g MAT/j", False, False, "")
    End Sub

    Public Sub RafraichitPMS(etapeCalcul As EtapeCalcul)
        ChartOutils.Clear(ucChart)
        ChartOutils.AddPMSLines(ucChart, etapeCalcul, NiveauMax)
        ucChart.Title = ""
        ucChart.XAxisLabel = TraitementChaines.Traduire("Niveau de production", False, False, "")
        ucChart.YAxisLabel = TraitementChaines.Traduire("g PMS/j", False, False, "")
    End Sub

    Public Sub RafraichitMaEff(etapeCalcul As EtapeCalcul)
        ChartOutils.Clear(ucChart)
        ChartOutils.AddMaEffLines(ucChart, etapeCalcul, NiveauMax)
        ucChart.Title = ""
        ucChart.XAxisLabel = TraitementChaines.Traduire("Niveau de production", False, False, "")
        ucChart.YAxisLabel = TraitementChaines.Traduire("g MA-Eff/j", False, False, "")
    End Sub

    ''' <summary>
    ''' The table-based variants take rows of LigneRationnement instead of an EtapeCalcul, do not
    ''' pass NiveauMax, and label the X axis "Poids Vifs" instead of "Niveau de production".
    ''' </summary>
    Public Sub RafraichitUFLRationnement(table As List(Of LigneRationnement))
        ChartOutils.Clear(ucChart)
        ChartOutils.AddUFLRationnementLines(ucChart, table)
        ucChart.Title = ""
        ucChart.XAxisLabel = TraitementChaines.Traduire("Poids Vifs", False, False, "")
        ucChart.YAxisLabel = TraitementChaines.Traduire("UFV/j", False, False, "")
    End Sub


    Public Sub RafraichitPMSRationnement(table As List(Of LigneRationnement))
        ChartOutils.Clear(ucChart)
        ChartOutils.AddPMSRationnementLines(ucChart, table)
        ucChart.Title = ""
        ucChart.XAxisLabel = TraitementChaines.Traduire("Poids Vifs", False, False, "")
        ucChart.YAxisLabel = TraitementChaines.Traduire("g PMS/j", False, False, "")
    End Sub


    Public Sub RafraichitMaEffRationnement(table As List(Of LigneRationnement))
        ChartOutils.Clear(ucChart)
        ChartOutils.AddMaEffRationnementLines(ucChart, table)
        ucChart.Title = ""
        ucChart.XAxisLabel = TraitementChaines.Traduire("Poids Vifs", False, False, "")
        ucChart.YAxisLabel = TraitementChaines.Traduire("g MA-Eff/j", False, False, "")
    End Sub

    Public Sub RafraichitPDIN(etapeCalcul As EtapeCalcul)
        ChartOutils.Clear(ucChart)
        ChartOutils.AddPDINLines(ucChart, etapeCalcul, NiveauMax)
        ucChart.Title = ""
        ucChart.XAxisLabel = TraitementChaines.Traduire("Niveau de production", False, False, "")
        ucChart.YAxisLabel = TraitementChaines.Traduire("PDIN/j", False, False, "")
    End Sub

    Public Sub RafraichitPDIE(etapeCalcul As EtapeCalcul)
        ChartOutils.Clear(ucChart)
        ChartOutils.AddPDIELines(ucChart, etapeCalcul, NiveauMax)
        ucChart.Title = ""
        ucChart.XAxisLabel = TraitementChaines.Traduire("Niveau de production", False, False, "")
        ucChart.YAxisLabel = TraitementChaines.Traduire("PDIE/j", False, False, "")
    End Sub

    ''' <summary>
    ''' This overload forwards the bilan list and the ration to ChartOutils, and its Y axis reads
    ''' "UFL/j" where the table-based overload reads "UFV/j".
    ''' </summary>
    Public Sub RafraichitUFLRationnement(bilan As List(Of BilanRationnement), ration As Ration, pas As Integer)
        ChartOutils.Clear(ucChart)
        ChartOutils.AddUFLRationnementLines(ucChart, bilan, ration)
        ucChart.Title = ""
        ucChart.XAxisLabel = TraitementChaines.Traduire("Poids Vifs", False, False, "")
        ucChart.YAxisLabel = TraitementChaines.Traduire("UFL/j", False, False, "")
    End Sub

    ''' <summary>
    ''' Unlike most refresh methods it calls RedrawPlotLines before clearing. The second series and
    ''' its name are optional and reach ChartOutils as Nothing and "" when omitted, and isEfficacite
    ''' is forwarded unchanged.
    ''' </summary>
    Public Sub RafraichitGrapheEpuisette(listeDates As List(Of Date), listeValeurs1 As List(Of Single), nom1 As String, Optional listeValeurs2 As List(Of Single) = Nothing, Optional nom2 As String = "", Optional isEfficacite As Boolean = False)
        ucChart.RedrawPlotLines()
        ChartOutils.Clear(ucChart)
        ChartOutils.AddEpuisetteLines(ucChart, listeDates, listeValeurs1, nom1, listeValeurs2, nom2, isEfficacite)
        ucChart.Title = ""
        ucChart.XAxisLabel = ""
        ucChart.YAxisLabel = ""
        ' Collapsed removes these elements from layout, freeing their space as well as hiding the
        ' empty text set just above.
        ucChart.titleBox.Visibility = Windows.Visibility.Collapsed
        ucChart.xAxisLabelText.Visibility = Windows.Visibility.Collapsed
        ucChart.yAxisLabelText.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Same sequence as RafraichitGrapheEpuisette, but without the isEfficacite flag and with the
    ''' stade-de-lactation line builder.
    ''' </summary>
    Public Sub RafraichitGrapheEpuisetteStadeLactation(listeDates As List(Of Date), listeValeurs1 As List(Of Single), nom1 As String, Optional listeValeurs2 As List(Of Single) = Nothing, Optional nom2 As String = "")
        ucChart.RedrawPlotLines()
        ChartOutils.Clear(ucChart)
        ChartOutils.AddEpuisetteStadeLactationLines(ucChart, listeDates, listeValeurs1, nom1, listeValeurs2, nom2)
        ucChart.Title = ""
        ucChart.XAxisLabel = ""
        ucChart.YAxisLabel = ""
        ucChart.titleBox.Visibility = Windows.Visibility.Collapsed
        ucChart.xAxisLabelText.Visibility = Windows.Visibility.Collapsed
        ucChart.yAxisLabelText.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' minValeur and maxValeur go straight to ChartOutils with the EtapeCalcul; NiveauMax is not
    ''' used here, and all labels are hidden as in the Epuisette graphs.
    ''' </summary>
    Public Sub RafraichitTailleDesParticules(etapeCalcul As EtapeCalcul, minValeur As Single, maxValeur As Single)
        ChartOutils.Clear(ucChart)
        ChartOutils.AddTailleDesParticulesLines(ucChart, etapeCalcul, minValeur, maxValeur)
        ucChart.Title = ""
        ucChart.XAxisLabel = ""
        ucChart.YAxisLabel = ""
        ucChart.titleBox.Visibility = Windows.Visibility.Collapsed
        ucChart.xAxisLabelText.Visibility = Windows.Visibility.Collapsed
        ucChart.yAxisLabelText.Visibility = Windows.Visibility.Collapsed
    End Sub
End Class
