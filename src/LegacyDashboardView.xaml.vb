Imports System.Text
Imports System.Threading
Imports System.Web.Script.Serialization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading

''' <summary>
''' Fills a dashboard with session details, a live clock and license statistics, and opens outside
''' pages and an older program from it. On the first Loaded event it copies AppSession fields into
''' text blocks, starts a one-second timer that pushes ServerClock.Now into the clock control, and
''' calls LoadDashboard, which runs the CoreData reads on a pool thread. Each result is posted back
''' to the UI thread through the Dispatcher before any control is touched. Later Loaded events only
''' restart the timer that Unloaded stopped. Link and button handlers build URLs and pass them to
''' OpenWithBrowser; the register link carries an HMAC signature and the SMS link a one-time code.
''' </summary>
Public Class LegacyDashboardView
    ''' <summary>
    ''' Created on the first Loaded event and kept for the view's life; it is Nothing before then,
    ''' which is why Unloaded stops it with ?.
    ''' </summary>
    Dim timer As DispatcherTimer
    ''' <summary>
    ''' Guards the one-time setup, so loading the view again neither adds a second Tick handler nor
    ''' queries the statistics again.
    ''' </summary>
    Dim _dashboardLoaded As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub
    Private Sub Dashboard_Loaded(sender As Object, e As RoutedEventArgs)
        ' On a reload only the clock restarts; the texts and gauges keep what the first load put
        ' there.
        If _dashboardLoaded Then
            timer.Start()
            Return
        End If
        txtUnionTitle.Text = AppSession.UnionTitle
        txtUnionAddress.Text = AppSession.UnionAddress
        txtUnionPhone.Text = AppSession.UnionPhone
        txtUnionFax.Text = AppSession.UnionFax
        txtUnionManager.Text = AppSession.UnionManager
        txtUserFullName.Text = AppSession.FirstName & " " & AppSession.LastName
        ' N0 adds group separators and drops decimals, following the current culture; for example
        ' 1234567 shows as "1,234,567" in an English culture.
        txtCredit.Text = AppSession.Credit.ToString("N0")
        txtExpDate.Text = AppSession.ExpDate

        timer = New DispatcherTimer()
        timer.Interval = TimeSpan.FromSeconds(1)
        ' The full date is set once here; the timer below updates only the clock control.
        txtFullDate.Text = ServerClock.TodayShamsiFull
        ' A DispatcherTimer raises Tick on the dispatcher that created it, so this lambda can set
        ' the control directly without BeginInvoke.
        AddHandler timer.Tick, Sub()
                                   ClockControl1.CurrentTime = ServerClock.Now()
                               End Sub
        timer.Start()

        ' This is set only after the timer exists, so the early-return branch always has a timer
        ' to start.
        _dashboardLoaded = True

        ' Posted at Input priority, so it runs after the dispatcher's higher-priority work, such
        ' as rendering, rather than inside the Loaded handler.
        Me.Dispatcher.BeginInvoke(
            Sub()
                If Not String.IsNullOrEmpty(AppSession.msgUrl) Then
                    pnlMessage.Visibility = Visibility.Visible
                End If
            End Sub, System.Windows.Threading.DispatcherPriority.Input)

        ' Called last, so the session fields and the clock are in place before the slow CoreData
        ' reads begin.
        LoadDashboard()

    End Sub

    Private Sub Dashboard_Unloaded(sender As Object, e As RoutedEventArgs)
        timer?.Stop()
    End Sub

    Private Sub LoadDashboard()
        ThreadPool.QueueUserWorkItem(
                        Sub()
                            Dim stats As LicenseStatisticsDto
                            Dim notification As String
                            ' Each read has its own Try, so a failing statistics call still lets
                            ' the notification be fetched; failures are only logged, and the
                            ' gauges keep their current values.
                            Try
                                stats = CoreData.GetLicenseStatistics
                                ' The update runs later on the UI thread. It needs its own Try,
                                ' because an exception thrown there never reaches the Catch around
                                ' this call.
                                Me.Dispatcher.BeginInvoke(
                                    Sub()
                                        Try
                                            If Not stats Is Nothing Then
                                                ' A missing value becomes 0, so the sums below never
                                                ' meet Nothing.
                                                Dim _valid As Integer = stats.Valid.GetValueOrDefault
                                                Dim _pending As Integer = stats.Pending.GetValueOrDefault
                                                Dim _expire As Integer = stats.Expire.GetValueOrDefault
                                                Dim _canceled As Integer = stats.Canceled.GetValueOrDefault
                                                Dim _totalDebt As Decimal = stats.TotalDebt.GetValueOrDefault
                                                Dim _zeroDebt As Integer = stats.ZeroDebt.GetValueOrDefault
                                                Dim _positiveDebt As Integer = stats.PositiveDebt.GetValueOrDefault

                                                ' One shared denominator for the four status gauges.
                                                ' For example, Valid 6, Pending 2, Expire 1 and
                                                ' Canceled 1 give 10, so each gauge receives (10,
                                                ' its own count).
                                                Dim _totalCount As Integer = _valid + _pending + _expire + _canceled
                                                gaugeValid.UpdateGauge(_totalCount, _valid)
                                                gaugePending.UpdateGauge(_totalCount, _pending)
                                                gaugeExpired.UpdateGauge(_totalCount, _expire)
                                                gaugeCanceled.UpdateGauge(_totalCount, _canceled)

                                                ' Shows the share of cases with no debt as a
                                                ' percentage. Integer / Integer yields a Double in
                                                ' VB, so 2 cases with zero debt and 1 with positive
                                                ' debt give 66.67. When both counts are 0, the Else
                                                ' branch avoids dividing by zero.
                                                If _zeroDebt + _positiveDebt > 0 Then
                                                    gaugeDebt.Value = (100 * _zeroDebt) / (_zeroDebt + _positiveDebt)
                                                Else
                                                    gaugeDebt.Value = 0
                                                End If

                                                txtValid.Text = _valid.ToString
                                                txtPending.Text = _pending.ToString
                                                txtExpired.Text = _expire.ToString
                                                txtCanceled.Text = _canceled.ToString
                                                txtTotalDebt.Text = _totalDebt.ToString("N0")

                                                Dim YearData As New Dictionary(Of String, Integer)
                                                ' If a year repeats, the later count overwrites the
                                                ' earlier one. A Nothing Years list throws here,
                                                ' which the inner Catch logs after the gauges and
                                                ' texts have already been set.
                                                For Each y In stats.Years
                                                    YearData(y.Year) = y.Count
                                                Next
                                                chart1.SetData(YearData)

                                            End If
                                        Catch ex As System.Exception
                                            Logger.Log("Dashboard LicenseStatistics Update Error : " & ex.Message)
                                        End Try
                                    End Sub)

                            Catch ex As System.Exception
                                Logger.Log("Dashboard LicenseStatistics Load Error : " & ex.Message)
                            End Try

                            ' Runs after the statistics step whatever happened there.
                            Try
                                notification = CoreData.GetNotification
                                Me.Dispatcher.BeginInvoke(
                                    Sub()
                                        ' An empty or Nothing notification leaves the panel as it
                                        ' was; nothing here hides it again.
                                        If Not String.IsNullOrEmpty(notification) Then
                                            pnlNotification.Visibility = Visibility.Visible
                                            txtNotification.Text = notification
                                        End If
                                    End Sub)
                            Catch ex As System.Exception
                                Logger.Log("Dashboard Notif Error : " & ex.Message)
                            End Try

                        End Sub)
    End Sub

    Private Sub OpenLink(sender As Object, e As MouseButtonEventArgs)
        ' CType throws if sender is not a Border, and ToString throws if Tag is Nothing.
        Dim url As String = CType(sender, Border).Tag.ToString
        OpenWithBrowser(url, New List(Of String) From {"chrome.exe", "firefox.exe", "msedge.exe"})
    End Sub

    Private Sub OpenOldApp()

        ' Any other version value gets only this notice and returns without downloading or
        ' starting anything.
        If Not AppSession.myversion = "2.03" Then
            MessageBox.Show("کاربر گرامی ! این نسخه از سامانه منسوخ شده" & vbCrLf &
                             "و سرور آن از وضعیت عملیاتی خارج شده است",
                            "",
                            MessageBoxButton.OK,
                            MessageBoxImage.Exclamation)
            Return
        End If

        ' Only an OK button is offered, so the launch below always follows once the box is closed.
        MessageBox.Show("کاربر گرامی ! زیرساخت فنی سامانه قدیم منسوخ شده " & vbCrLf &
                       "وتوسعه وپشتیبانی آن بامحدودیت های جدی همراه است" & vbCrLf &
                        "در راستای افزایش پایداری ، امنیت و کیفیت خدمات" & vbCrLf &
                        "نسخه قدیمی این سامانه بزودی غیر فعال خواهد شد" & vbCrLf &
                        "لطفاازهم اکنون استفاده ازسامانه جدیدراآغاز نمایید" & vbCrLf &
                        "تا در روند کارهای روزمره شما اختلالی ایجاد نشود ",
                        "",
                        MessageBoxButton.OK,
                        MessageBoxImage.Exclamation)

        ' The program is kept under the user's LocalApplicationData, so the download happens once
        ' per profile; after that the existing file is started directly.
        Dim folder = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Lorlavo")
        Dim fileName = "lorlavo.exe"
        Dim fullPath = IO.Path.Combine(folder, fileName)
        Dim downloadURL = "https://downloads.example/lorlavo/asnafold.exe"

        Try
            If Not IO.Directory.Exists(folder) Then IO.Directory.CreateDirectory(folder)
            If Not IO.File.Exists(fullPath) Then
                ' The download goes to a temp file that is moved into place only after it exists,
                ' so a download that throws leaves nothing at fullPath.
                Dim tempFile As String = IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.Temp, "lorlavo_download.exe")
                ' Arguments are: no credentials, showUI True (a progress dialog), a 30000 ms
                ' timeout, and overwrite True, which replaces a temp file left by an earlier
                ' attempt.
                My.Computer.Network.DownloadFile(downloadURL, tempFile, "", "", True, 30000, True)
                If Not IO.File.Exists(tempFile) Then
                    MessageBox.Show("دانلود انجام نشد", "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                End If
                IO.File.Move(tempFile, fullPath)
            End If
            ' A failure at any step, whether creating the folder, downloading, moving or starting,
            ' ends in the single message box below.
            Process.Start(fullPath)
        Catch ex As Exception
            MessageBox.Show("خطا در اجرای برنامه: " & ex.Message, "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try


    End Sub

    Private Sub OpenSms()
        Dim otp As String = Totp.Generate("YOUR_TOTP_SECRET")
        ' Both values pass through Uri.EscapeDataString, so a space or & in the user name cannot
        ' break the query string.
        Dim url As String = "https://sms.example?user=" & Uri.EscapeDataString(AppSession.UserName) & "&otp=" & Uri.EscapeDataString(otp)
        modBrowserHelper.OpenWithBrowser(url, New List(Of String) From {"chrome.exe", "firefox.exe", "msedge.exe"})
    End Sub

    ''' <summary>
    ''' Each text gets a quarter of the grid width less 80. For example, a grid 1200 wide gives 300,
    ''' so the MaxWidth is 220.
    ''' </summary>
    Private Sub DashboardGrid_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles DashboardGrid.SizeChanged
        'Calculate the available width for each text block
        Dim availableWidth As Double = DashboardGrid.ActualWidth / 4
        txtUnionAddress.MaxWidth = availableWidth - 80
        txtUnionTitle.MaxWidth = availableWidth - 80
    End Sub

    Private Sub btnExtended_Click(sender As Object, e As RoutedEventArgs) Handles btnExtended.Click
        ' Opens the same msgUrl whose presence made pnlMessage visible at load.
        OpenWithBrowser(AppSession.msgUrl, New List(Of String) From {"chrome.exe", "firefox.exe", "msedge.exe"})
    End Sub

    Private Sub btnRegister_Click(sender As Object, e As RoutedEventArgs) Handles btnRegister.Click
        Register()
    End Sub

    'register
    Private Sub Register()
        Dim userid As String = AppSession.UserId.ToString
        Dim sig As String = CreateSignature(userid)
        ' The id travels in clear next to its signature; the signature is lowercase hex, so it
        ' needs no escaping.
        Dim url As String = "https://portal.example/register.php?id=" & userid & "&sig=" & sig

        OpenWithBrowser(url, New List(Of String) From {"chrome.exe", "firefox.exe", "msedge.exe"})
    End Sub
    ''' <summary>
    ''' Computes HMAC-SHA256 of the UTF-8 id under a fixed UTF-8 key. BitConverter gives
    ''' dash-separated byte pairs, the dashes are removed, and the text is lower-cased, giving 64
    ''' hex characters. The same id always yields the same signature.
    ''' </summary>
    Public Function CreateSignature(UserId As String) As String
        Dim key As Byte() = Encoding.UTF8.GetBytes("YOUR_SIGNATURE_KEY")
        Dim msg As Byte() = Encoding.UTF8.GetBytes(UserId)

        ' Using disposes the HMAC even though Return leaves from inside the block.
        Using hmac As New System.Security.Cryptography.HMACSHA256(key)
            Return BitConverter.ToString(hmac.ComputeHash(msg)).Replace("-", "").ToLower()
        End Using
    End Function


    ''' <summary>
    ''' The announcement browser stays hidden until its first page finishes loading; later
    ''' LoadCompleted events just set Visible again.
    ''' </summary>
    Private Sub wbAnnouncement_LoadCompleted(sender As Object, e As System.Windows.Navigation.NavigationEventArgs) Handles wbAnnouncement.LoadCompleted
        wbAnnouncement.Visibility = Visibility.Visible
    End Sub

End Class
