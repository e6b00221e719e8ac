' Draws a ring-shaped progress gauge: the percentage TargetValue / TotalValue sets both the text
' in txtPercent and the length of a clockwise arc in arcPath, which starts at the top of a full
' background ring in bgCircle. DrawGauge and DrawBackground both work from the control's current
' ActualWidth and ActualHeight, so they run when the control loads and again on every resize.
' Changing the values alone does not redraw; callers go through UpdateGauge.
Imports System.Windows
Imports System.Windows.Media

Partial Public Class CircularGauge
    ' --- مقادیر ---
    Public Property TotalValue As Double = 100.0

    ''' <summary>
    ''' Plain properties with no change notification, so assigning TotalValue or TargetValue
    ''' directly leaves the arc and text stale until the next resize or UpdateGauge call.
    ''' </summary>
    Public Property TargetValue As Double = 0.0

    ''' <summary>
    ''' Drawing waits for Loaded because ActualWidth and ActualHeight are not set until layout has
    ''' run.
    ''' </summary>
    Private Sub CircularGauge_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        DrawGauge()
        DrawBackground()
    End Sub

    ' --- متد برای آپدیت کنترل ---
    Public Sub UpdateGauge(ByVal total As Double, ByVal target As Double)
        TotalValue = total
        TargetValue = target
        ' Only the arc is redrawn, since the background ring depends on size alone and not on the
        ' values.
        DrawGauge()
    End Sub

    Private Sub CircularGauge_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        DrawGauge()
        DrawBackground()

        ' تنظیم اندازه فونت متن درصد براساس اندازه کنترل
        Dim size As Double = Math.Min(Me.ActualWidth, Me.ActualHeight)
        ' The text scales with the smaller side, so a 200 x 150 control gets a font size of 150 *
        ' 0.2 = 30.
        txtPercent.FontSize = size * 0.2 ' 20% از سایز کنترل
    End Sub

    Private Sub DrawGauge()
        Dim percent As Double

        ' A zero or negative total returns before anything is touched, so the previous text and
        ' arc stay on screen.
        If TotalValue <= 0 Then Exit Sub

        ' Clamped to 0..1, so target 150 of total 100 gives 1.5, which becomes 1 and shows "100%".
        percent = (TargetValue / TotalValue)
        If percent > 1 Then percent = 1
        If percent < 0 Then percent = 0

        ' نمایش درصد به صورت عدد
        txtPercent.Text = Math.Round(percent * 100).ToString & "%"

        ' محاسبه ابعاد
        Dim width As Double = Me.ActualWidth
        Dim height As Double = Me.ActualHeight
        Dim size As Double = Math.Min(width, height)
        Dim thickness As Double = arcPath.StrokeThickness
        ' Subtracting the stroke thickness keeps the whole stroke inside the control: a size of
        ' 200 with thickness 20 gives a radius of 90.
        Dim radius As Double = (size - thickness) / 2
        Dim centerX As Double = width / 2
        Dim centerY As Double = height / 2

        ' محاسبه زاویه‌ها
        Dim startAngle As Double = -90 ' شروع از بالا (نقطه 12 ساعت)
        ' A full 360 would put the end point on the start point, and an ArcSegment between
        ' identical points draws nothing.
        Dim sweepAngle As Double = percent * 359.999 ' جلوگیری از مشکلات نمایش کامل دایره
        ' Screen y grows downward, so -90 degrees is the top of the circle and larger angles move
        ' clockwise. For example, 25% gives a sweep of about 90 and an end angle near 0, which is
        ' the rightmost point (centerX + radius, centerY).
        Dim endAngle As Double = startAngle + sweepAngle

        ' محاسبه نقاط شروع و پایان
        Dim startPoint As New Point(
            centerX + radius * Math.Cos(startAngle * Math.PI / 180),
            centerY + radius * Math.Sin(startAngle * Math.PI / 180))

        Dim endPoint As New Point(
            centerX + radius * Math.Cos(endAngle * Math.PI / 180),
            centerY + radius * Math.Sin(endAngle * Math.PI / 180))

        ' ایجاد شکل آرک
        Dim figure As New PathFigure()
        figure.StartPoint = startPoint

        Dim arcSegment As New ArcSegment()
        arcSegment.Point = endPoint
        arcSegment.Size = New Size(radius, radius)
        arcSegment.SweepDirection = SweepDirection.Clockwise
        ' Two points and a radius allow both a short arc and a long arc, so the flag picks the
        ' long arc once the sweep reaches half the circle. At 0% the start and end coincide and no
        ' arc shows.
        arcSegment.IsLargeArc = (sweepAngle >= 180)

        figure.Segments.Clear()
        figure.Segments.Add(arcSegment)

        Dim geometry As New PathGeometry()
        geometry.Figures.Add(figure)

        arcPath.Data = geometry
    End Sub

    ''' <summary>
    ''' Builds the full background ring from two half-circle arcs, because a single ArcSegment
    ''' cannot close on its own start point.
    ''' </summary>
    Private Sub DrawBackground()
        ' تنظیم پس زمینه
        Dim thickness As Double = bgCircle.StrokeThickness
        Dim width As Double = Me.ActualWidth
        Dim height As Double = Me.ActualHeight
        Dim size As Double = Math.Min(width, height)
        ' Same radius formula as the arc, so the arc sits exactly on the ring only while both
        ' paths have the same StrokeThickness.
        Dim radius As Double = size / 2 - thickness / 2
        Dim centerX As Double = width / 2
        Dim centerY As Double = height / 2

        ' ایجاد دایره کامل
        Dim figure As New PathFigure()
        ' Starts at the rightmost point. The first segment runs clockwise through the bottom to
        ' the leftmost point, and the second returns through the top.
        figure.StartPoint = New Point(centerX + radius, centerY)

        Dim arcSegment1 As New ArcSegment()
        arcSegment1.Point = New Point(centerX - radius, centerY)
        arcSegment1.Size = New Size(radius, radius)
        arcSegment1.SweepDirection = SweepDirection.Clockwise
        arcSegment1.IsLargeArc = True

        Dim arcSegment2 As New ArcSegment()
        arcSegment2.Point = New Point(centerX + radius, centerY)
        arcSegment2.Size = New Size(radius, radius)
        arcSegment2.SweepDirection = SweepDirection.Clockwise
        arcSegment2.IsLargeArc = True

        figure.Segments.Add(arcSegment1)
        figure.Segments.Add(arcSegment2)

        Dim geometry As New PathGeometry()
        geometry.Figures.Add(figure)

        bgCircle.Data = geometry
    End Sub
End Class
