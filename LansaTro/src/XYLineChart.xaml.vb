''' <summary>
''' Line chart. Each line of Lignes holds its points in data units (X, Y) and its pen;
''' RedrawPlotLines scales them all into the plot area, from the smallest to the largest value
''' (Y from 0 when no value is negative), with the bounds written on the axes.
''' </summary>
Public Class XYLineChart

    Public ReadOnly Property Lignes As New List(Of Shapes.Polyline)

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Property Title As String
        Get
            Return titleBox.Text
        End Get
        Set(value As String)
            titleBox.Text = value
        End Set
    End Property

    Public Property XAxisLabel As String
        Get
            Return xAxisLabelText.Text
        End Get
        Set(value As String)
            xAxisLabelText.Text = value
        End Set
    End Property

    Public Property YAxisLabel As String
        Get
            Return yAxisLabelText.Text
        End Get
        Set(value As String)
            yAxisLabelText.Text = value
        End Set
    End Property

    Public Sub RedrawPlotLines()
        plotArea.Children.Clear()
        xGraduations.Children.Clear()
        yGraduations.Children.Clear()
        ' Points from every line are pooled, so all lines share one scale. With no points, or
        ' before the area has a width, the method stops and leaves the cleared canvases empty.
        Dim points = Lignes.SelectMany(Function(l) l.Points).ToList
        If points.Count = 0 OrElse plotArea.ActualWidth = 0 Then Exit Sub

        Dim xMin = points.Min(Function(p) p.X), xMax = points.Max(Function(p) p.X)
        Dim yMin = Math.Min(0, points.Min(Function(p) p.Y)), yMax = points.Max(Function(p) p.Y)
        ' A flat range would divide by zero below. For example, if every X is 3, the range becomes
        ' 3 to 4.
        If xMax = xMin Then xMax = xMin + 1
        If yMax = yMin Then yMax = yMin + 1
        Dim largeur = plotArea.ActualWidth, hauteur = plotArea.ActualHeight

        For Each ligne In Lignes
            ' The copy keeps the source line's style. A null stroke falls back to black, and a
            ' thickness below 1 is raised to 1.
            Dim trace As New Shapes.Polyline With {.Stroke = If(ligne.Stroke, Brushes.Black), .StrokeThickness = Math.Max(ligne.StrokeThickness, 1),
                                            .StrokeDashArray = ligne.StrokeDashArray, .ToolTip = ligne.ToolTip}
            For Each p In ligne.Points
                ' Y is flipped because canvas Y grows downward. For example, with yMin 0, yMax 10
                ' and height 200, Y=10 maps to 0 (top) and Y=0 maps to 200.
                trace.Points.Add(New Point((p.X - xMin) / (xMax - xMin) * largeur, hauteur - (p.Y - yMin) / (yMax - yMin) * hauteur))
            Next
            plotArea.Children.Add(trace)
        Next

        ' The "0.##" format drops trailing zeros, so 2.5 shows "2.5" and 3 shows "3".
        xGraduations.Children.Add(New TextBlock With {.Text = Format(xMin, "0.##"), .FontSize = 10})
        Dim texteXMax As New TextBlock With {.Text = Format(xMax, "0.##"), .FontSize = 10}
        Canvas.SetRight(texteXMax, 0)
        xGraduations.Children.Add(texteXMax)
        Dim texteYMax As New TextBlock With {.Text = Format(yMax, "0.##"), .FontSize = 10}
        yGraduations.Children.Add(texteYMax)
        Dim texteYMin As New TextBlock With {.Text = Format(yMin, "0.##"), .FontSize = 10}
        Canvas.SetBottom(texteYMin, 0)
        yGraduations.Children.Add(texteYMin)
    End Sub

    Private Sub PlotAreaSizeChanged(sender As Object, e As SizeChangedEventArgs)
        ' Each resize rescales all lines, which also draws lines added while the width was still
        ' 0.
        RedrawPlotLines()
    End Sub

End Class
