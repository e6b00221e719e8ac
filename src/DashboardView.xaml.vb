Imports System.Web.Script.Serialization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.Threading
Imports System.Windows.Threading

''' <summary>
''' Dashboard page that fills its header from AppSession, runs a one-second server clock, loads
''' license statistics and a notification off the UI thread, and rotates the session's announcements
''' in a slider.
''' </summary>
Class DashboardView

    ''' <summary>
    ''' Clock timer, created once on first load; later loads only restart it and Unloaded stops it.
    ''' </summary>
    Private timer As DispatcherTimer
    ''' <summary>
    ''' Set at the end of the first load so a later Loaded event skips all setup and only restarts
    ''' the clock timer.
    ''' </summary>
    Private _dashboardLoaded As Boolean = False

    ''' <summary>
    ''' Zero-based position in AppSession.Announcements, shared by the slider timer and the
    ''' prev/next buttons.
    ''' </summary>
    Private announcementIndex As Integer = 0
    ''' <summary>
    ''' Stays Nothing when there are fewer than two announcements, which is why the mouse handlers
    ''' check it first.
    ''' </summary>
    Private announcementTimer As DispatcherTimer

    Public Sub New()
        InitializeComponent()
    End Sub
    Private Sub DashboardView_Loaded(sender As Object, e As RoutedEventArgs)

        ' A page can raise Loaded again after Unloaded; the labels, statistics and slider from the
        ' first load are kept, and only the clock stopped in Unloaded is resumed.
        If _dashboardLoaded Then
            timer.Start()
            Return
        End If

        txtUnionTitle.Text = AppSession.UnionTitle
        txtUnionAddress.Text = AppSession.UnionAddress
        txtUnionPhone.Text = AppSession.UnionPhone
        txtUnionFax.Text = AppSession.UnionFax
        txtUnionManager.Text = AppSession.UnionManager

        txtUserFullName.Text = $"{AppSession.FirstName} {AppSession.LastName}"
        txtCredit.Text = AppSession.Credit.ToString("N0")
        txtExpDate.Text = AppSession.ExpDate
        ' The first slide is shown at once from AppSession data, while image files are fetched in
        ' the background afterwards.
        StartAnnouncementSlider()
        LoadAnnouncementImages()

        timer = New DispatcherTimer()
        timer.Interval = TimeSpan.FromSeconds(1)

        ' The date text is set once per first load, while the tick handler below updates only the
        ' clock control.
        txtFullDate.Text = ServerClock.TodayShamsiFull()

        AddHandler timer.Tick, Sub()
                                   ClockControl1.CurrentTime = ServerClock.Now()
                               End Sub

        timer.Start()

        _dashboardLoaded = True

        ' Input priority is lower than render priority, so the message panel is made visible only
        ' after the page's pending layout and rendering work.
        Me.Dispatcher.BeginInvoke(
            New Action(
                Sub()
                    If Not String.IsNullOrEmpty(AppSession.msgUrl) Then
                        pnlMessage.Visibility = Windows.Visibility.Visible
                    End If
                End Sub),
            Windows.Threading.DispatcherPriority.Input)

        LoadDashboard()

    End Sub
    Private Sub DashboardView_Unloaded(sender As Object, e As RoutedEventArgs)
        timer?.Stop()
    End Sub
    Private Sub LoadDashboard()

        ' Both server calls run on a pool thread so the UI does not wait on them; each result is
        ' marshalled back with Dispatcher.BeginInvoke because WPF controls may only be touched on
        ' their own thread.
        ThreadPool.QueueUserWorkItem(
    Sub()
        ' Statistics and notification sit in separate Try blocks, so a failure in one still lets
        ' the other run.
        Try
            Dim stat = CoreData.GetLicenseStatistics()
            Me.Dispatcher.BeginInvoke(
                New Action(
                Sub()
                    Try
                        If stat Is Nothing Then Exit Sub

                        ' Each count may be Nothing and falls back to 0, so a partial result still
                        ' fills every gauge.
                        Dim valid = If(stat.Valid, 0)
                        Dim pending = If(stat.Pending, 0)
                        Dim expire = If(stat.Expire, 0)
                        Dim canceled = If(stat.Canceled, 0)
                        Dim debtSum = CDec(If(stat.TotalDebt, 0))
                        Dim zeroDebt = If(stat.ZeroDebt, 0)
                        Dim positiveDebt = If(stat.PositiveDebt, 0)

                        ' The four status gauges share this sum as their whole, so each shows its
                        ' share of all licenses.
                        Dim total = valid + pending + expire + canceled

                        gaugeValid.UpdateGauge(total, valid)
                        gaugePending.UpdateGauge(total, pending)
                        gaugeExpired.UpdateGauge(total, expire)
                        gaugeCanceled.UpdateGauge(total, canceled)

                        ' The debt gauge is the percentage with zero debt, e.g. zeroDebt 3 and
                        ' positiveDebt 1 give 100*3/4 = 75; with both 0 it shows 0 rather than
                        ' dividing by zero.
                        If (zeroDebt + positiveDebt) > 0 Then
                            gaugeDebt.Value = (100 * zeroDebt) / (zeroDebt + positiveDebt)
                        Else
                            gaugeDebt.Value = 0
                        End If

                        txtValid.Text = valid.ToString()
                        txtPending.Text = pending.ToString()
                        txtExpired.Text = expire.ToString()
                        txtCanceled.Text = canceled.ToString()
                        txtTotalDebt.Text = debtSum.ToString("N0")

                        Dim yearDict As New Dictionary(Of String, Integer)

                        For Each y In stat.Years
                            ' Indexer assignment means a repeated year keeps the last count
                            ' instead of throwing.
                            yearDict(y.Year) = y.Count
                        Next

                        chart1.SetData(yearDict)
                    Catch ex As Exception
                        Logger.Log("Dashboard LicenseStatistics Update Error : " & ex.Message)
                    End Try
                End Sub))
        Catch ex As Exception
            Logger.Log("Dashboard LicenseStatistics Load Error : " & ex.Message)
        End Try

        Try
            Dim notif = CoreData.GetNotification
            Me.Dispatcher.BeginInvoke(
            New Action(
            Sub()
                ' The notification panel stays hidden when the text is Nothing or empty.
                If Not String.IsNullOrEmpty(notif) Then
                    pnlNotification.Visibility = Windows.Visibility.Visible
                    txtNotification.Text = notif
                End If
            End Sub))
        Catch ex As Exception
            Logger.Log("Dashboard Notif Error : " & ex.Message)
        End Try
    End Sub)

    End Sub
    Private Sub DashboardGrid_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles DashboardGrid.SizeChanged

        ' Caps the header texts to a quarter of the grid, e.g. width 1200 gives 300 - 80 = 220,
        ' and the announcement card to half minus 30, i.e. 570.
        Dim columnWidth As Double = DashboardGrid.ActualWidth / 4
        txtUnionAddress.MaxWidth = columnWidth - 80
        txtUnionTitle.MaxWidth = columnWidth - 80
        txtUnionManager.MaxWidth = columnWidth - 80

        brdAnnouncements.MaxWidth = (DashboardGrid.ActualWidth / 2) - 30

        pnlMessage.MaxWidth = DashboardGrid.ActualWidth - 10
        pnlNotification.MaxWidth = DashboardGrid.ActualWidth - 10

    End Sub
    Private Sub ExternalLink_Click(sender As Object, e As MouseButtonEventArgs)

        ' The clicked Border carries its target URL in Tag; clicks on anything else, or with no
        ' URL, do nothing.
        Dim border = TryCast(sender, Border)
        If border Is Nothing Then Return

        Dim url = TryCast(border.Tag, String)
        If String.IsNullOrEmpty(url) Then Return

        Try
            OpenWithBrowser(url, New List(Of String) From {
            "chrome.exe",
            "firefox.exe",
            "msedge.exe"
        })
        Catch ex As Exception
            Logger.Log("ExternalLink Error", ex)
        End Try

    End Sub
    Private Sub OpenOldApp()

        ' When the session version is not the one literal shown here, the user gets only a message
        ' and nothing is launched.
        If AppSession.myversion <> "2.03" Then
            MessageBox.Show("کاربر گرامی ! این نسخه از سامانه منسوخ شده" & vbCrLf &
                        "و سرور آن از وضعیت عملیاتی خارج شده است",
                        "",
                        MessageBoxButton.OK,
                        MessageBoxImage.Exclamation)
            Exit Sub
        End If

        MessageBox.Show("کاربر گرامی ! زیرساخت فنی سامانه قدیم منسوخ شده " & vbCrLf &
                        "وتوسعه وپشتیبانی آن بامحدودیت های جدی همراه است" & vbCrLf &
                        "در راستای افزایش پایداری ، امنیت و کیفیت خدمات" & vbCrLf &
                        "نسخه قدیمی این سامانه بزودی غیر فعال خواهد شد" & vbCrLf &
                        "لطفاازهم اکنون استفاده ازسامانه جدیدراآغاز نمایید" & vbCrLf &
                        "تا در روند کارهای روزمره شما اختلالی ایجاد نشود ",
                        "",
                        MessageBoxButton.OK,
                        MessageBoxImage.Exclamation)

        Dim dir = IO.Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
        "Lorlavo")

        Dim filePath = IO.Path.Combine(dir, "lorlavo.exe")
        Dim downloadUrl = "https://dl.portal.example/legacy/oldclient.exe"

        Try
            If Not IO.Directory.Exists(dir) Then
                IO.Directory.CreateDirectory(dir)
            End If

            ' An executable already in the local folder is launched directly, with no new
            ' download.
            If IO.File.Exists(filePath) Then
                Process.Start(filePath)
                Exit Sub
            End If

            ' The download goes to a temp file and is moved into place only after it exists, so
            ' the folder check above never finds a file left by a failed download.
            Dim tempPath = IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.Temp, "lorlavo_download.exe")

            ' showUI displays the download progress dialog; the timeout is 30000 ms, i.e. 30
            ' seconds.
            My.Computer.Network.DownloadFile(
            address:=downloadUrl,
            destinationFileName:=tempPath,
            username:="",
            password:="",
            showUI:=True,
            connectionTimeout:=30000,
            overwrite:=True
        )

            If Not IO.File.Exists(tempPath) Then
                MessageBox.Show("دانلود انجام نشد",
                            "خطا",
                            MessageBoxButton.OK,
                            MessageBoxImage.Error)
                Exit Sub
            End If

            ' Move succeeds here because filePath was checked above and did not exist.
            IO.File.Move(tempPath, filePath)
            Process.Start(filePath)

        Catch ex As Exception
            MessageBox.Show("خطا در اجرای برنامه: " & ex.Message,
                        "خطا",
                        MessageBoxButton.OK,
                        MessageBoxImage.Error)
        End Try
    End Sub
    Private Sub OpenSms()
        ' The user name and the one-time code are both escaped, so characters such as & or spaces
        ' cannot break the query string.
        Dim token = Totp.Generate("YOUR_TOTP_SECRET")
        Dim url = "https://sms.portal.example?user=" &
          Uri.EscapeDataString(AppSession.UserName) & "&otp=" & Uri.EscapeDataString(token)

        Dim browsers As New List(Of String) From {
            "chrome.exe",
            "firefox.exe",
            "msedge.exe"
        }

        OpenWithBrowser(url, browsers)
    End Sub
    Private Sub btnExtended_Click(sender As Object, e As RoutedEventArgs) Handles btnExtended.Click

        Dim browsers As New List(Of String) From {
            "chrome.exe",
            "firefox.exe",
            "msedge.exe"
        }

        ' Opens the same msgUrl whose presence made pnlMessage visible on load.
        OpenWithBrowser(AppSession.msgUrl, browsers)
    End Sub
    Private Sub LoadAnnouncementImages()
        ' Sync runs on a pool thread; ShowAnnouncement only reads local files, so an image appears
        ' when its slide is shown again after its file exists.
        ThreadPool.QueueUserWorkItem(
        Sub()
            Try
                AnnouncementImageManager.Sync(AppSession.Announcements)

                ' اگر قبلاً باز شده بود، تصویر همین ‌الان آماده است
                Me.Dispatcher.BeginInvoke(
                New Action(
                Sub()
                    ' چیزی لازم نیست
                End Sub))

            Catch ex As Exception
                ' صرفاً نادیده
            End Try
        End Sub)

    End Sub
    Private Sub ShowAnnouncement()
        If AppSession.Announcements Is Nothing OrElse AppSession.Announcements.Count = 0 Then Exit Sub

        ' Clamps a stale index when the list has shrunk since it was last set.
        If announcementIndex >= AppSession.Announcements.Count Then announcementIndex = 0

        Dim ann = AppSession.Announcements(announcementIndex)
        txtAnnouncementTitle.Text = ann.Title
        txtAnnouncementDate.Text = ann.DateText
        txtAnnouncementText.Text = ann.Text
        txtAnnouncementCounter.Text = (announcementIndex + 1).ToString() & " از " & AppSession.Announcements.Count.ToString()

        ' Cleared first so a slide without a local image never shows the previous slide's picture.
        imgAnnouncement.Source = Nothing

        If Not String.IsNullOrEmpty(ann.ImageUrl) Then
            Try
                Dim u = New Uri(ann.ImageUrl)
                ' The local file is named after the last segment of the URL path, e.g.
                ' .../img/a1.jpg maps to a1.jpg in the announcements folder.
                Dim fileName = IO.Path.GetFileName(u.AbsolutePath)

                Dim root = IO.Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                "Lorlavo\Announcements")

                Dim localPath = IO.Path.Combine(root, fileName)

                If IO.File.Exists(localPath) Then
                    Dim bmp = New Media.Imaging.BitmapImage()
                    bmp.BeginInit()
                    ' OnLoad reads the whole file during EndInit, so the file is not held open
                    ' afterwards; Freeze makes the bitmap read-only.
                    bmp.CacheOption = Media.Imaging.BitmapCacheOption.OnLoad
                    bmp.UriSource = New Uri(localPath, UriKind.Absolute)
                    bmp.EndInit()
                    bmp.Freeze()

                    imgAnnouncement.Source = bmp
                End If
            Catch
            End Try
        End If
    End Sub
    Private Sub btnRegister_Click(sender As Object, e As RoutedEventArgs)
        LoginView.Register()
    End Sub
    Private Sub StartAnnouncementSlider()
        If AppSession.Announcements Is Nothing OrElse AppSession.Announcements.Count = 0 Then Exit Sub

        ShowAnnouncement()
        ' A single announcement needs no rotation, so no timer is created.
        If AppSession.Announcements.Count = 1 Then Exit Sub

        announcementTimer = New DispatcherTimer()
        announcementTimer.Interval = TimeSpan.FromSeconds(5)

        AddHandler announcementTimer.Tick, Sub()
                                               ' Advances every 5 seconds and wraps back to the
                                               ' first item after the last.
                                               announcementIndex += 1
                                               If announcementIndex >= AppSession.Announcements.Count Then announcementIndex = 0
                                               ShowAnnouncement()
                                           End Sub

        announcementTimer.Start()
    End Sub
    Private Sub AnnouncementCard_MouseEnter(sender As Object, e As MouseEventArgs)
        ' Hovering pauses rotation so the user can read the current card.
        If announcementTimer IsNot Nothing Then
            announcementTimer.Stop()
        End If
    End Sub
    Private Sub AnnouncementCard_MouseLeave(sender As Object, e As MouseEventArgs)
        ' Rotation resumes only when a timer exists and there is still more than one announcement.
        If announcementTimer IsNot Nothing AndAlso AppSession.Announcements IsNot Nothing AndAlso AppSession.Announcements.Count > 1 Then
            announcementTimer.Start()
        End If
    End Sub
    Private Sub btnAnnouncementPrev_Click(sender As Object, e As RoutedEventArgs)
        If AppSession.Announcements Is Nothing OrElse AppSession.Announcements.Count = 0 Then Exit Sub

        announcementIndex -= 1
        ' Stepping back from the first item wraps to the last, e.g. with 4 items index 0 becomes
        ' 3.
        If announcementIndex < 0 Then announcementIndex = AppSession.Announcements.Count - 1
        ShowAnnouncement()
    End Sub
    Private Sub btnAnnouncementNext_Click(sender As Object, e As RoutedEventArgs)
        If AppSession.Announcements Is Nothing OrElse AppSession.Announcements.Count = 0 Then Exit Sub

        ' Manual stepping moves the index but leaves the timer running, so the next tick continues
        ' from the new position.
        announcementIndex += 1
        If announcementIndex >= AppSession.Announcements.Count Then announcementIndex = 0
        ShowAnnouncement()
    End Sub
End Class
