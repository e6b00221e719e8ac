' Keeps a clock aligned with the server: SyncServerTime records a server Unix timestamp together
' with the local UTC instant, and Now adds the locally elapsed time to that anchor. Every other
' method reads Now, so once synced they all report server-based time, and before then they fall
' back to the machine clock. The Shamsi helpers convert through PersianCalendar and exchange dates
' as zero-padded yyyy/MM/dd strings.
Imports System.Globalization

Public Class ServerClock
    Private Shared ServerLoginUtc As Date
    Private Shared LocalLoginUtc As Date
    Private Shared IsSynced As Boolean = False

    Public Shared Sub SyncServerTime(unixTime As Long)
        ' Both anchors are taken together so that their difference tracks only the time passed
        ' since this call.
        ServerLoginUtc = New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddSeconds(unixTime)
        LocalLoginUtc = Date.UtcNow
        IsSynced = True
    End Sub

    Public Shared Function Now() As Date
        If Not IsSynced Then
            Return Date.Now
        End If

        ' For example, 90 seconds after syncing, Now returns the server anchor plus 90 seconds,
        ' converted to local time.
        Dim elapsed = Date.UtcNow - LocalLoginUtc
        Return (ServerLoginUtc + elapsed).ToLocalTime()
    End Function

    Public Shared Function NowTime() As String
        Return Now.ToString("HH:mm:ss")
    End Function

    Public Shared Function TodayMiladi() As String
        Return Now.ToString("yyyy/MM/dd")
    End Function

    Public Shared Function TodayShamsi() As String
        Dim pc As New PersianCalendar()
        Dim d = Now()
        Dim y = pc.GetYear(d)
        Dim m = pc.GetMonth(d)
        Dim day = pc.GetDayOfMonth(d)
        Return y.ToString("0000") & "/" & m.ToString("00") & "/" & day.ToString("00")
    End Function

    Public Shared Function TodayShamsiFull() As String

        Dim pc As New PersianCalendar()
        Dim d As Date = Now()
        Dim y = pc.GetYear(d)
        Dim m = pc.GetMonth(d)
        Dim day = pc.GetDayOfMonth(d)

        Dim days() As String = {
            "يکشنبه", "دوشنبه", "سه شنبه", "چهارشنبه", "پنجشنبه", "جمعه", "شنبه"
        }

        Dim months() As String = {
            "فروردين", "ارديبهشت", "خرداد", "تير",
            "مرداد", "شهريور", "مهر", "آبان",
            "آذر", "دي", "بهمن", "اسفند"
        }

        ' DayOfWeek is 0 for Sunday, which matches the array's first entry; the day and year are
        ' not zero-padded here.
        Dim dayNameFa As String = days(d.DayOfWeek)
        Return dayNameFa & " " & day & " " & months(m - 1) & " " & y

    End Function

    Public Shared Function AddYearsShamsi(shamsiDate As String, years As Integer) As String

        Dim pc As New PersianCalendar()
        Dim parts As String() = shamsiDate.Split("/"c)
        ' Expects exactly yyyy/MM/dd parts; missing parts, non-numeric text or an out-of-range
        ' Persian date throw instead of returning.
        Dim d As Date = pc.ToDateTime(CInt(parts(0)), CInt(parts(1)), CInt(parts(2)), 0, 0, 0, 0)

        d = d.AddYears(years)
        Return pc.GetYear(d).ToString("0000") & "/" &
               pc.GetMonth(d).ToString("00") & "/" &
               pc.GetDayOfMonth(d).ToString("00")

    End Function

    Public Shared Function AddDaysShamsi(shamsiDate As String, days As Integer) As String

        Dim pc As New PersianCalendar()
        Dim parts() As String = shamsiDate.Split("/"c)
        Dim d As Date = pc.ToDateTime(CInt(parts(0)), CInt(parts(1)), CInt(parts(2)), 0, 0, 0, 0)

        d = d.AddDays(days)

        Return pc.GetYear(d).ToString("0000") & "/" &
               pc.GetMonth(d).ToString("00") & "/" &
               pc.GetDayOfMonth(d).ToString("00")

    End Function

End Class
