Partial Public Class Clock
    ' تابع خصوصیت برای تنظیم و به‌روزرسانی زمان
    Public Property CurrentTime As DateTime
        Get
            Return _currentTime
        End Get
        Set(value As DateTime)
            ' The hands move only when this property is set. The control has no timer of its own.
            _currentTime = value
            UpdateClock()
        End Set
    End Property

    Private _currentTime As DateTime

    ' سازنده
    Public Sub New()
        ' InitializeComponent اجازه می‌دهد تا به عناصر موجود در XAML دسترسی پیدا کنید
        InitializeComponent()
    End Sub

    ' متد برای به‌روزرسانی ساعت
    Private Sub UpdateClock()
        ' محاسبه زاویه‌ها برای ساعت، دقیقه و ثانیه
        Dim secondAngle As Double = _currentTime.Second * 6 ' 6 درجه برای هر ثانیه
        ' The minute hand moves 6° per minute plus 0.1° per second (6° / 60).
        Dim minuteAngle As Double = _currentTime.Minute * 6 + _currentTime.Second * 0.1 ' 0.1 درجه برای هر ثانیه
        ' Mod 12 maps 13–23 onto 1–11. At 15:30 the hour hand is at 3*30 + 30*0.5 = 105°.
        Dim hourAngle As Double = (_currentTime.Hour Mod 12) * 30 + _currentTime.Minute * 0.5 ' 0.5 درجه برای هر دقیقه

        ' تنظیم زاویه‌های چرخشی برای عقربه‌ها
        secondRotate.Angle = secondAngle
        minuteRotate.Angle = minuteAngle
        hourRotate.Angle = hourAngle

    End Sub
End Class
