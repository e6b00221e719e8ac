Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Threading

Partial Public Class MainWindow
    ''' <summary>
    ''' Raised only while UpdateStatusBar copies the server state into TglServer.IsChecked, so the
    ''' Checked and Unchecked handlers skip that change instead of starting or stopping the server
    ''' again.
    ''' </summary>
    Private _updatingServerToggle As Boolean = False
    ''' <summary>
    ''' Holds the window rectangle that ToggleMaxRestore restores when it leaves the expanded state.
    ''' </summary>
    Private normalBounds As Rect
    ''' <summary>
    ''' Starts False, so the first ToggleMaxRestore call from Loaded always expands the window to
    ''' the work area.
    ''' </summary>
    Private isMaximized As Boolean = False
    ''' <summary>
    ''' ShellView's tab-close and window glyphs bind to ColorSet.MetroDark of their Window.
    ''' </summary>
    Public ReadOnly Property ColorSet As Object = New With {.MetroDark = Brushes.Gray}
    Public Sub New()
        Logger.Trace("MainWindow Initializing")
        InitializeComponent()
        Logger.Trace("MainWindow Initialized")
    End Sub

    ''' <summary>
    ''' Resets to Normal state and records the current bounds before expanding, so a later restore
    ''' has a rectangle to return to; mode and sync handlers are attached before the login view is
    ''' shown.
    ''' </summary>
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs)
        Logger.Trace("MainWindow Loaded")
        Me.WindowState = WindowState.Normal
        normalBounds = New Windows.Rect(Me.Left, Me.Top, Me.Width, Me.Height)
        If isMaximized = False Then ToggleMaxRestore()

        Logger.Trace("MainWindow Maximized")
        AddHandler AppConfig.AppModeChanged, AddressOf OnAppModeChanged
        AddHandler SyncManager.SyncStateChanged, AddressOf UpdateSyncStatus
        Logger.Trace("Events Registered")
        ShowLogin()
    End Sub
    ''' <summary>
    ''' Runs after the first render, so starting the server and the update check happen once the
    ''' window is visible.
    ''' </summary>
    Private Sub MainWindow_ContentRendered(sender As Object, e As EventArgs)
        Logger.Trace("MainWindow Rendered")

        ' Only Server mode starts the TCP server at launch; Local and Client modes never start it
        ' here.
        If AppConfig.AppMode = ApplicationMode.Server Then
            Application.Server.StartServer()
            Logger.Trace("TCP Server Started")
        End If

        UpdateStatusBar()
        Logger.Trace("StatusBar Updated")

        'Check Update
        ThreadPool.QueueUserWorkItem(
        Sub()
            ' Runs on a thread-pool thread so that CheckUpdate's retries and its two-second wait
            ' do not block the UI; message boxes and the update go back through
            ' Dispatcher.BeginInvoke because they must run on the UI thread.
            Logger.Trace("CheckUpdate Started")
            Dim updateResponse As UpdateResponseDto = CheckUpdate(Application.Settings.UnionId, AppInfo.FileVersion)
            Logger.Trace("CheckUpdate Finished")
            If updateResponse IsNot Nothing AndAlso updateResponse.update_available Then
                Dispatcher.BeginInvoke(Sub()
                                           ' A forced update offers only OK and then updates;
                                           ' otherwise the user picks Yes or No, with Yes as the
                                           ' default. In both paths a running server is stopped
                                           ' before Update replaces the executable.
                                           If updateResponse.force_update Then
                                               MessageBox.Show("نسخه جدیدی از سامانه وجود دارد لطفا دریافت کنید", "نسخه جدید",
                                             MessageBoxButton.OK, MessageBoxImage.Information)
                                               If Application.Server.IsRunning Then Application.Server.StopServer()
                                               Update(updateResponse.download_url)
                                           Else
                                               Dim result = MessageBox.Show("نسخه جدیدی از سامانه وجود دارد آیا می خواهید دریافت کنید", "نسخه جدید",
                                              MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes)
                                               If result = MessageBoxResult.Yes Then
                                                   If Application.Server.IsRunning Then Application.Server.StopServer()
                                                   Update(updateResponse.download_url)
                                               End If
                                           End If
                                       End Sub)
            End If
        End Sub)

    End Sub

    ''' <summary>
    ''' Each call builds a new LoginView and hooks LoginSuccess, which swaps the main content for
    ''' the shell.
    ''' </summary>
    Private Sub ShowLogin()
        Logger.Trace("LoginView Creating")
        Dim login = New LoginView()
        Logger.Trace("LoginView Created")
        AddHandler login.LoginSuccess, AddressOf OnLoginSuccess
        MainContent.Content = login
        Logger.Trace("LoginView Assigned")
    End Sub
    ''' <summary>
    ''' Installs the shell and then checks data settings; any failed check warns, opens the settings
    ''' tab and returns early, which skips the schema changes, sync start, status bar refresh and
    ''' dashboard tab.
    ''' </summary>
    Private Sub OnLoginSuccess()
        MainContent.Content = New ShellView()
        ' A DataPath that IsValidLocalPath rejects is cleared, so the empty-path branch below
        ' handles it.
        If Not ModIsValidLocalPath.IsValidLocalPath(AppConfig.DataPath) Then
            AppConfig.DataPath = String.Empty
        End If
        ' Client mode skips all path, database and schema checks and goes straight to the status
        ' bar and dashboard.
        If AppConfig.AppMode = ApplicationMode.Local Or AppConfig.AppMode = ApplicationMode.Server Then
            If String.IsNullOrEmpty(AppConfig.DataPath) Then
                MessageBox.Show("لطفاً ابتدا آدرس پایگاه داده را در بخش تنظیمات مشخص کنید", "تنظیم پایگاه داده", MessageBoxButton.OK, MessageBoxImage.Warning)
                ShellView.RequestOpenTab("تنظیمات", Function() New SettingView(), "SettingView")
                Exit Sub
            End If
            If Not IO.Directory.Exists(AppConfig.DataPath) Then
                MessageBox.Show("آدرس پایگاه داده صحیح نیست و یا وجود ندارد", "آدرس نا معتبر", MessageBoxButton.OK, MessageBoxImage.Warning)
                ShellView.RequestOpenTab("تنظیمات", Function() New SettingView(), "SettingView")
                Exit Sub
            End If
            'file data.mdb must be in DataPath
            If Not IO.File.Exists(IO.Path.Combine(AppConfig.DataPath, "data.mdb")) Then
                MessageBox.Show("فایل پایگاه داده در آدرس انتخاب شده وجود ندارد", "پایگاه داده", MessageBoxButton.OK, MessageBoxImage.Warning)
                ShellView.RequestOpenTab("تنظیمات", Function() New SettingView(), "SettingView")
                Exit Sub
            End If


            ' When AppSession.Sent is 11 the sent column is dropped first, and the AddColumn call
            ' after it adds sent again with default 0; companyname and companyid are added as
            ' TEXT(250) with an empty default.
            If AppSession.Sent = 11 Then DropColumn("table1", "sent", AppConfig.OleConnectionString)
            AddColumn("table1", "sent", "int", "0", AppConfig.OleConnectionString)
            AddColumn("table1", "companyname", "TEXT(250)", "", AppConfig.OleConnectionString)
            AddColumn("table1", "companyid", "TEXT(250)", "", AppConfig.OleConnectionString)

            ' Background sync, started with 15, runs only when AppSession.Sent is 1.
            If AppSession.Sent = 1 Then
                SyncManager.Start(15)
            End If

        End If
        UpdateStatusBar()
        ShellView.RequestOpenTab("داشبود", Function() New DashboardView(), "DashboardView")
    End Sub
    Private Sub OnAppModeChanged(mode As ApplicationMode)
        UpdateStatusBar()
    End Sub
    ''' <summary>
    ''' The guard flag surrounds the IsChecked assignment so this refresh cannot start or stop the
    ''' server through the toggle handlers.
    ''' </summary>
    Private Sub UpdateStatusBar()
        _updatingServerToggle = True
        TglServer.IsChecked = Application.Server.IsRunning
        _updatingServerToggle = False

        txtVersion.Text = "نسخه : " & AppInfo.FileVersion
        ' Only Server mode shows the toggle; its text includes the machine name and server IP
        ' while the server runs. Client shows TcpHost, Local shows a fixed label, and any other
        ' value leaves the status text unchanged.
        Select Case AppConfig.AppMode
            Case ApplicationMode.Server
                TglServer.Visibility = Visibility.Visible
                If Application.Server IsNot Nothing Then
                    If Application.Server.IsRunning = True Then
                        TxtStatus.Text = "● سرور فعال : " & Environment.MachineName & "-" & Application.Server.ServerIP
                    Else
                        TxtStatus.Text = "● سرور غیرفعال"
                    End If
                End If
            Case ApplicationMode.Client
                TxtStatus.Text = "متصل به سرور : " & AppConfig.TcpHost
                TglServer.Visibility = Visibility.Collapsed
            Case ApplicationMode.Local
                TxtStatus.Text = "داده های محلی"
                TglServer.Visibility = Visibility.Collapsed
            Case Else
                Exit Select
        End Select
    End Sub
    ''' <summary>
    ''' Shows a fixed message while SyncManager reports that it is running and clears the text
    ''' otherwise.
    ''' </summary>
    Private Sub UpdateSyncStatus()
        If SyncManager.IsRunning Then
            TxtSyncStatus.Text = "در حال همگام سازی اطلاعات..."
        Else
            TxtSyncStatus.Text = ""
        End If
    End Sub
    ''' <summary>
    ''' Closing is cancelled while the server runs, so the user has to turn the server off with the
    ''' toggle before exiting.
    ''' </summary>
    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs)
        If Application.Server.IsRunning = True Then
            MessageBox.Show("برای خروج از برنامه ابتدا باید سرور را غیر فعال کنید", "توجه", MessageBoxButton.OK, MessageBoxImage.Warning)
            e.Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' Returns Nothing when both attempts fail, the body is empty, or JSON deserialization throws;
    ''' callers treat Nothing as "no update".
    ''' </summary>
    Public Function CheckUpdate(ByVal unionId As Integer, ByVal version As String) As UpdateResponseDto
        Dim http = New HttpProvider()
        Dim url = String.Format("https://updates.example/checkupdate?unionid={0}&version={1}", unionId, version)
        Dim js As New Web.Script.Serialization.JavaScriptSerializer()
        Dim result As HttpResultDto = Nothing
        Dim updateInfo As UpdateResponseDto = Nothing

        ' Retry max 2 times
        Dim maxTry As Integer = 2
        ' Example: try 1 fails, is logged and waits 2000 ms; try 2 fails and is logged with no
        ' wait; the last failed result then falls through to the check below and gives Nothing.
        For i = 1 To maxTry
            result = http.SendRequest(url, "GET", "", 10)
            If result IsNot Nothing AndAlso result.Success AndAlso Not String.IsNullOrEmpty(result.Content) Then
                Exit For
            End If

            Logger.Log("CheckUpdate try " & i & " failed")

            ' wait 2 second before retry
            If i < maxTry Then
                System.Threading.Thread.Sleep(2000)
            End If
        Next

        Try
            ' The success test is repeated because the loop also ends normally after the last
            ' failed try.
            If result IsNot Nothing AndAlso result.Success AndAlso Not String.IsNullOrEmpty(result.Content) Then
                updateInfo = js.Deserialize(Of UpdateResponseDto)(result.Content)
            Else
                updateInfo = Nothing
            End If
        Catch ex As Exception
            Logger.Log("Deserialize error", ex)
            updateInfo = Nothing
        End Try

        Return updateInfo
    End Function
    ''' <summary>
    ''' Downloads to the temp folder, then swaps files: the current exe is renamed to .old and the
    ''' download takes its name, after which the new exe starts and this instance shuts down.
    ''' </summary>
    Private Sub Update(ByVal download_url As String)
        Dim newFile = IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.Temp, AppInfo.AppExeName)
        Dim currentFile = IO.Path.Combine(AppInfo.AppPath, AppInfo.AppFileName & ".exe")
        Dim oldFile = IO.Path.Combine(AppInfo.AppPath, AppInfo.AppFileName & ".old")
        Try
            ' Arguments: empty user name and password, progress UI shown, a 10000 ms connection
            ' timeout, and overwrite of an existing temp file.
            My.Computer.Network.DownloadFile(download_url, newFile, "",
                                         "", True, 10000, True)

            If Not IO.File.Exists(newFile) Then
                Logger.Log("UPDATE FAILED | download file missing")
                MessageBox.Show("نسخه جدید دریافت نشد", "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            End If

            Dim fi = New IO.FileInfo(newFile)
            ' Downloads under 100000 bytes are rejected and the current exe stays in place.
            If fi.Length < 100000 Then
                Logger.Log("UPDATE FAILED | invalid file size = " & fi.Length)
                MessageBox.Show("فایل دریافت شده معتبر نیست", "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            End If

            ' An earlier .old file is deleted first because File.Move throws when the destination
            ' already exists.
            If IO.File.Exists(oldFile) Then IO.File.Delete(oldFile)
            If IO.File.Exists(currentFile) Then IO.File.Move(currentFile, oldFile)
            IO.File.Move(newFile, currentFile)
            Process.Start(currentFile)
            Application.Current.Shutdown()

        Catch ex As Exception
            Logger.Log("UPDATE FAILED", ex)
            MessageBox.Show("دریافت نسخه جدید با شکست مواجه شد: " & ex.Message, "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Only user clicks reach StartServer; changes made by UpdateStatusBar are ignored through the
    ''' guard flag.
    ''' </summary>
    Private Sub TglServer_Checked(sender As Object, e As RoutedEventArgs)
        'Start Tcp Server
        If Not _updatingServerToggle Then
            Application.Server.StartServer()
            UpdateStatusBar()
        End If

    End Sub

    Private Sub TglServer_Unchecked(sender As Object, e As RoutedEventArgs)
        'Stop Tcp Server
        If Not _updatingServerToggle Then
            Application.Server.StopServer()
            UpdateStatusBar()
        End If
    End Sub
    ''' <summary>
    ''' Makes Enter act like Tab, moving focus to the next control, except on buttons, list boxes,
    ''' their items, the two tagged fields and multiline text boxes, where Enter keeps its normal
    ''' role.
    ''' </summary>
    Private Sub MainWindow_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            Dim fe As FrameworkElement = TryCast(Keyboard.FocusedElement, FrameworkElement)
            If fe Is Nothing Then Return

            ' Exclusion list
            If TypeOf fe Is Button OrElse
           TypeOf fe Is ListBox OrElse
           TypeOf fe Is ListBoxItem Then
                Return
            End If
            ' Elements whose Tag equals either of these two strings keep their own Enter handling.
            If Not (fe.Tag Is Nothing) AndAlso fe.Tag.ToString = "گذرواژه" Then Exit Sub
            If Not (fe.Tag Is Nothing) AndAlso fe.Tag.ToString = "جستجو" Then Exit Sub
            ' Allow multiline textbox
            Dim tb = TryCast(fe, TextBox)
            If tb IsNot Nothing AndAlso tb.AcceptsReturn Then
                Return
            End If

            ' Marking the event handled stops the Enter key from reaching the focused control.
            e.Handled = True
            fe.MoveFocus(New TraversalRequest(FocusNavigationDirection.Next))
        End If

    End Sub


    ''' <summary>
    ''' Expands by setting the bounds to SystemParameters.WorkArea instead of using
    ''' WindowState.Maximized, so the window fills the screen minus the taskbar. The size changes
    ''' sit between BeginInit and EndInit so they are applied as one batch.
    ''' </summary>
    Public Sub ToggleMaxRestore()
        Dim workArea = SystemParameters.WorkArea

        With Me
            If isMaximized Then
                .BeginInit()
                .Left = normalBounds.Left
                .Top = normalBounds.Top
                .Width = normalBounds.Width
                .Height = normalBounds.Height
                .EndInit()
                isMaximized = False
            Else
                ' The current bounds are saved just before expanding, so a restore goes back to
                ' the size the window had at that moment.
                normalBounds = New Rect(.Left, .Top, .Width, .Height)
                .BeginInit()
                .Left = workArea.Left
                .Top = workArea.Top
                .Width = workArea.Width
                .Height = workArea.Height
                .EndInit()
                isMaximized = True
            End If
        End With
    End Sub
End Class
