''' <summary>
''' Half-circle sibling of CircularGauge: Value (0..100) is drawn as an arc from left to right
''' over the top, and redrawn whenever it is set or the size changes.
''' </summary>
Partial Public Class SemiGauge
    Private _value As Double

    Public Property Value As Double
        Get
            Return _value
        End Get
        Set(v As Double)
            _value = Math.Max(0, Math.Min(100, v))
            DrawGauge()
        End Set
    End Property

    Private Sub SemiGauge_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        DrawGauge()
    End Sub

    Private Sub DrawGauge()
        txtPercent.Text = Math.Round(_value).ToString & "%"
        bgArc.Data = ArcGeometry(180)
        arcPath.Data = ArcGeometry(_value / 100 * 180)
    End Sub

    ''' <summary>
    ''' The arc starts at the left end of the half circle (180°) and sweeps clockwise by sweepAngle.
    ''' Its centre is the bottom middle of the control, less half the stroke.
    ''' </summary>
    Private Function ArcGeometry(sweepAngle As Double) As PathGeometry
        Dim thickness As Double = arcPath.StrokeThickness
        Dim radius As Double = Math.Max(0, Math.Min(ActualWidth / 2, ActualHeight) - thickness / 2)
        Dim centerX As Double = ActualWidth / 2
        Dim centerY As Double = ActualHeight - thickness / 2
        Dim endAngle As Double = 180 + sweepAngle

        Dim figure As New PathFigure()
        figure.StartPoint = New Point(centerX - radius, centerY)
        Dim arcSegment As New ArcSegment()
        arcSegment.Point = New Point(centerX + radius * Math.Cos(endAngle * Math.PI / 180),
                                     centerY + radius * Math.Sin(endAngle * Math.PI / 180))
        arcSegment.Size = New Size(radius, radius)
        arcSegment.SweepDirection = SweepDirection.Clockwise
        figure.Segments.Add(arcSegment)

        Dim geometry As New PathGeometry()
        geometry.Figures.Add(figure)
        Return geometry
    End Function
End Class
