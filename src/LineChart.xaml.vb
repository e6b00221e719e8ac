' Draws a line chart of labeled integer values across four canvases from the control's markup: the
' line and its dots, dashed grid lines, y-axis labels and x-axis labels. SetData replaces the
' series and redraws. A resize also redraws, and a theme change first reloads the three brushes
' and then redraws. Each redraw clears every canvas and rebuilds all elements from the current
' lists, scaling each value against the largest one. In design mode a fixed sample series is
' drawn.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.ComponentModel

Partial Public Class LineChart
    Inherits UserControl

    ''' <summary>
    ''' Labels and values pair by index. Points are placed by the value count and x labels by the
    ''' label count.
    ''' </summary>
    Private _labels As New List(Of String)()
    Private _values As New List(Of Integer)()
    
    ''' <summary>
    ''' These brushes are read on every draw. Each comes from a theme resource and falls back to a
    ''' fixed color when the lookup gives no Brush.
    ''' </summary>
    Private _lineBrush As Brush
    Private _axisBrush As Brush
    Private _gridBrush As Brush

    Public Sub New()
        InitializeComponent()

        ' Initialize default theme brushes
        _lineBrush = TryCast(TryFindResource("Color.Accent.Base"), Brush)
        If _lineBrush Is Nothing Then
            _lineBrush = Brushes.DodgerBlue
        End If

        _axisBrush = TryCast(TryFindResource("Color.Text.Disabled"), Brush)
        If _axisBrush Is Nothing Then
            _axisBrush = Brushes.Gray
        End If

        _gridBrush = TryCast(TryFindResource("Color.Text.Disabled"), Brush)
        If _gridBrush Is Nothing Then
            _gridBrush = Brushes.Gray
        End If

        If DesignerProperties.GetIsInDesignMode(Me) Then
            _labels = New List(Of String) From {"1359", "1360", "1361", "1362", "1363", "1364", "1365"}
            _values = New List(Of Integer) From {340, 84, 390, 20, 320, 89, 280}
            DrawChart()
        End If

        AddHandler ThemeManager.ThemeChanged, AddressOf OnThemeChanged
        
        ' ActualWidth and ActualHeight are zero before layout, so redrawing on resize makes an
        ' existing series fill the real area.
        AddHandler Me.SizeChanged, Sub(s, e)
            If _values.Count > 0 Then DrawChart()
        End Sub
    End Sub
    
    Private Sub OnThemeChanged(sender As Object, e As EventArgs)
        _lineBrush = TryCast(TryFindResource("Color.Accent.Base"), Brush)
        If _lineBrush Is Nothing Then _lineBrush = Brushes.DodgerBlue

        _axisBrush = TryCast(TryFindResource("Color.Text.Secondary"), Brush)
        If _axisBrush Is Nothing Then _axisBrush = Brushes.Gray

        _gridBrush = TryCast(TryFindResource("Color.Text.Disabled"), Brush)
        If _gridBrush Is Nothing Then _gridBrush = Brushes.Gray
        
        DrawChart()
    End Sub

    ''' <summary>
    ''' Keys and Values enumerate in matching order, so label i stays paired with value i.
    ''' </summary>
    Public Sub SetData(data As Dictionary(Of String, Integer))
        _labels = data.Keys.ToList()
        _values = data.Values.ToList()
        DrawChart()
    End Sub

    Private Sub DrawChart()
        ' The canvases are cleared before the empty check, so empty data also removes the old
        ' drawing.
        chartCanvas.Children.Clear()
        gridCanvas.Children.Clear()
        xAxisCanvas.Children.Clear()
        yAxisCanvas.Children.Clear()

        If _values.Count = 0 Then Return
        
        Dim w As Double = chartCanvas.ActualWidth
        Dim h As Double = chartCanvas.ActualHeight
        ' These fixed sizes stand in for the canvas size until layout has measured it.
        If w = 0 Then w = 350
        If h = 0 Then h = 180
        
        Dim maxVal As Integer = _values.Max()
        ' If every value is zero, maxVal becomes 1, which avoids dividing by zero and places every
        ' point on the bottom edge.
        If maxVal = 0 Then maxVal = 1
        ' Points are spread evenly so the first sits at x = 0 and the last at x = w, e.g. 7 values
        ' over 350 gives a step of about 58.3. A single value sits at x = 0.
        Dim stepX As Double = If(_values.Count > 1, w / (_values.Count - 1), 0)
        
        Dim chartLine As New Polyline With {
            .Stroke = _lineBrush,
            .StrokeThickness = 3
        }

        For i As Integer = 0 To _values.Count - 1
            Dim xPos As Double = i * stepX
            ' Canvas y grows downward, so the value is flipped. With a maximum of 390 and h = 180,
            ' a value of 390 maps to y = 0 and a value of 20 maps to about 170.8.
            Dim yPos As Double = h - ((_values(i) / maxVal) * h)
            
            chartLine.Points.Add(New Point(xPos, yPos))
            
            Dim dataPoint As New Ellipse With {
                .Width = 8,
                .Height = 8,
                .Fill = Brushes.White,
                .Stroke = Brushes.DodgerBlue,
                .StrokeThickness = 2
            }
            ' Shifting by half the 8-pixel size centers the dot on the data point.
            Canvas.SetLeft(dataPoint, xPos - 4)
            Canvas.SetTop(dataPoint, yPos - 4)
            chartCanvas.Children.Add(dataPoint)
        Next
        
        ' The line is added after the dots, so it renders on top of them.
        chartCanvas.Children.Add(chartLine)
        
        DrawYAxis(maxVal, h)
        DrawXAxis(w)
    End Sub
    
    Private Sub DrawYAxis(maxVal As Integer, height As Double)
        Dim divisions As Integer = 5
        For i As Integer = 0 To divisions
            ' With maxVal = 390, the ticks are 0, 78, 156 and so on up to 390, spaced 36 pixels
            ' apart when the height is 180.
            Dim val As Double = (maxVal / divisions) * i
            Dim yPos As Double = height - ((val / maxVal) * height)
            
            Dim label As New TextBlock With {
                .Text = CInt(val).ToString(),
                .Foreground = _axisBrush
            }
            Canvas.SetTop(label, yPos - 10)
            Canvas.SetRight(label, 5)
            yAxisCanvas.Children.Add(label)
            
            Dim gridLine As New Line With {
                .X1 = 0, .X2 = chartCanvas.ActualWidth,
                .Y1 = yPos, .Y2 = yPos,
                .Stroke = _gridBrush,
                .StrokeDashArray = New DoubleCollection() From {4}
            }
            gridCanvas.Children.Add(gridLine)
        Next
    End Sub

    Private Sub DrawXAxis(width As Double)
        If _labels.Count = 0 Then Return
        
        ' This uses the same spacing as DrawChart, so labels sit under the points when both lists
        ' have equal counts.
        Dim stepX As Double = If(_labels.Count > 1, width / (_labels.Count - 1), 0)
        
        For i As Integer = 0 To _labels.Count - 1
            Dim xPos As Double = i * stepX
            
            Dim label As New TextBlock With {
                .Text = _labels(i),
                .Foreground = _axisBrush
            }
            ' Moving the label 15 pixels left roughly centers it under its point.
            Canvas.SetLeft(label, xPos - 15)
            Canvas.SetTop(label, 5)
            xAxisCanvas.Children.Add(label)
        Next
    End Sub
End Class
