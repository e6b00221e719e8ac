Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports System.Web.Script.Serialization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading

''' <summary>
''' Login screen control. It fills the fields from saved settings and posts the credentials from a
''' thread-pool thread. The reply is handled back on the UI thread, which either loads the session
''' from the server or falls back to checking the signature stored after the last successful online
''' login.
''' </summary>
Public Class LoginView : Inherits UserControl

#Region " Events "
    ''' <summary>
    ''' Raised only when a login ends with AppConfig.Active True, on both the online and the offline
    ''' path. A rejected, failed or inactive login returns without raising it.
    ''' </summary>
    Public Event LoginSuccess()
#End Region

#Region " Initializer "
    Public Sub New()
        Logger.Trace("LoginView Initializing")
        Me.InitializeComponent()
        Logger.Trace("LoginView Initialized")
    End Sub
#End Region

#Region " View Events "

    ''' <summary>
    ''' Loaded handler with no Handles clause, so it is attached from the markup. The remember box
    ''' is checked exactly when a password was stored, and a password is stored only when remember
    ''' was on at the last online login.
    ''' </summary>
    Private Sub LoginView_Loaded(sender As Object, e As RoutedEventArgs)

        Logger.Trace("LoginView Loaded")

        'bring settings
        txtUser.Text = Application.Settings.UserName
        txtPass.Password = Application.Settings.PassWord
        chkRememberMe.IsChecked = Not String.IsNullOrEmpty(Application.Settings.PassWord)

        Logger.Trace("LoginView Settings Applied")

        'focus to the first non filled control
        'dispacth to allow form fully render
        Dispatcher.BeginInvoke(New Action(Sub()
                                              ' This runs through the dispatcher at Input
                                              ' priority, after the control has been laid out, so
                                              ' that Focus takes effect. An empty user box gets
                                              ' focus first, then an empty password box, and
                                              ' otherwise the login button; Exit Sub skips the
                                              ' final trace in the first two cases.
                                              Logger.Trace("Login Dispatcher Started")
                                              If String.IsNullOrEmpty(txtUser.Text) Then
                                                  txtUser.Focus() : Exit Sub
                                              ElseIf String.IsNullOrEmpty(txtPass.Password) Then
                                                  txtPass.Focus() : Exit Sub
                                              End If
                                              btnLogin.Focus()
                                              Logger.Trace("Login Ready")
                                          End Sub), DispatcherPriority.Input)

    End Sub

#End Region

#Region " Page Control Events "

    ''' <summary>
    ''' Shared by both credential boxes. It switches the keyboard layout to US English while typing.
    ''' Any failure, for example when that layout is not installed, is swallowed so that focusing
    ''' still works.
    ''' </summary>
    Private Sub txtUser_GotFocus(sender As Object, e As RoutedEventArgs) Handles txtUser.GotFocus, txtPass.GotFocus
        Try : InputLanguageManager.Current.CurrentInputLanguage = New CultureInfo("en-US") : Catch : End Try
    End Sub

    ''' <summary>
    ''' Pressing Enter in the password box starts the same login flow as the button.
    ''' </summary>
    Private Sub txtPass_KeyDown(sender As Object, e As KeyEventArgs) Handles txtPass.KeyDown
        If e.Key = Key.Enter Then
            StartLogin()
        End If
    End Sub

    Private Sub BtnLogin_Click(sender As Object, e As RoutedEventArgs)
        StartLogin()
    End Sub

    ''' <summary>
    ''' GetWindow returns Nothing when the control is not hosted in a window, so the close is
    ''' guarded.
    ''' </summary>
    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        Dim w As Window = Window.GetWindow(Me)
        If w IsNot Nothing Then w.Close()
    End Sub

#End Region

#Region " Login "
    ''' <summary>
    ''' Validates the input, shows the busy indicator and runs the network call on the thread pool
    ''' so the UI stays responsive. The outcome is handed back to ProcessLoginResult through the
    ''' Dispatcher.
    ''' </summary>
    Private Sub StartLogin()

        Logger.Trace("StartLogin Begin")

        ' Both values are trimmed, and the trimmed values are what get sent, stored and signed.
        ' Leading and trailing spaces therefore never become part of the saved signature.
        Dim Username As String = txtUser.Text.Trim
        Dim Password As String = txtPass.Password.Trim
        Dim AppVersion As String = AppInfo.FileVersion
        Dim Remember As Boolean = chkRememberMe.IsChecked.GetValueOrDefault()

        ' An empty value after trimming shows a warning and returns before StartBusy, so there is
        ' no busy state to reset.
        If Username = "" OrElse Password = "" Then
            MessageBox.Show("نام کاربری و رمز عبور را وارد کنید", "", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        Me.StartBusy("در حال برقراری ارتباط")

        Dim Client As New HttpProvider
        Dim Url As String = "https://portal.example/login"
        Dim req As New Dictionary(Of String, String)
        req("username") = Username
        req("password") = Password
        req("version") = AppVersion
        req("token") = AppConfig.Token

        Dim JS As New JavaScriptSerializer
        Dim Json As String = JS.Serialize(req)

        Dim ar As HttpResultDto = Nothing
        Dim result As Dictionary(Of String, Object) = Nothing
        ' Up to two attempts are made. If the first fails, it is logged, the thread sleeps 2
        ' seconds and tries again. If the second also fails there is no sleep, and ar keeps that
        ' last response.
        Dim TryNeeded As Integer = 2

        ThreadPool.QueueUserWorkItem(Sub()

                                         For t As Integer = 1 To TryNeeded

                                             Logger.Trace("Login Request Sent")
                                             ar = Client.SendRequest(Url, "POST", Json, 10)

                                             ' A reply counts only when it is non-null, flagged
                                             ' Success and has non-empty content. Anything else
                                             ' triggers the next attempt.
                                             If ar IsNot Nothing AndAlso ar.Success AndAlso Not String.IsNullOrEmpty(ar.Content) Then Exit For

                                             Logger.Log("Login try " & t & " failed")

                                             If t < TryNeeded Then
                                                 Thread.Sleep(2000)
                                             End If

                                         Next

                                         Try
                                             ' The same test is repeated because the loop also
                                             ' ends after the last failed attempt, with ar still
                                             ' unusable.
                                             If ar IsNot Nothing AndAlso ar.Success AndAlso Not String.IsNullOrEmpty(ar.Content) Then
                                                 Logger.Trace("Login Response Received")
                                                 ' JSON that fails to parse is caught below and
                                                 ' leaves result as Nothing. That makes it
                                                 ' indistinguishable from no reply, so it also leads
                                                 ' to the offline check.
                                                 result = JS.Deserialize(Of Dictionary(Of String, Object))(ar.Content)
                                                 Logger.Trace("Login Deserialize OK")
                                             Else
                                                 result = Nothing
                                             End If
                                         Catch ex As Exception
                                             Logger.Log("Deserialize error", ex)
                                             result = Nothing
                                         End Try

                                         ' ProcessLoginResult touches controls, so it must run on
                                         ' the UI thread. The captured locals are passed in as
                                         ' arguments.
                                         Dispatcher.BeginInvoke(Sub() ProcessLoginResult(result, Username, Password, Remember))

                                     End Sub)

        ' Logged as soon as the work item is queued, usually before the request has finished.
        Logger.Trace("StartLogin End")

    End Sub

    ''' <summary>
    ''' A non-null result is treated as a server answer, even when it is a rejection. Only Nothing,
    ''' meaning no usable reply, leads to the offline attempt.
    ''' </summary>
    Private Sub ProcessLoginResult(result As Dictionary(Of String, Object), user As String, pass As String, remember As Boolean)

        Logger.Trace("ProcessLoginResult Begin")

        If result IsNot Nothing Then

            Dim login As String = If(result.ContainsKey("login"), result("login").ToString, "")
            Dim message As String = If(result.ContainsKey("message"), result("message").ToString, "")
            Dim messageurl As String = If(result.ContainsKey("messageurl"), result("messageurl").ToString, "")

            ' Only the exact string "ok" counts as success. A missing key or any other value goes
            ' to the else branch, which shows the message and URL but changes no session or
            ' settings state.
            If login = "ok" Then

                'success login; read returned data
                AppSession.UserId = If(result.ContainsKey("userid"), Convert.ToInt32(result("userid")), 0)
                AppSession.UserName = user
                AppSession.FirstName = If(result.ContainsKey("firstname"), result("firstname").ToString, "")
                AppSession.LastName = If(result.ContainsKey("lastname"), result("lastname").ToString, "")
                AppSession.NationalId = If(result.ContainsKey("nationalId"), result("nationalId").ToString, "")
                AppSession.BirthDate = If(result.ContainsKey("birthDate"), result("birthDate").ToString, "")
                AppSession.Mobile = If(result.ContainsKey("mobile"), result("mobile").ToString, "")
                ' Numeric fields go through Convert, so both JSON numbers and numeric strings are
                ' accepted. A missing key gives 0.
                AppSession.UnionId = If(result.ContainsKey("etcode"), Convert.ToInt32(result("etcode")), 0)
                AppSession.UnionName = If(result.ContainsKey("etname"), result("etname").ToString, "")
                AppSession.UnionTitle = If(result.ContainsKey("etsarbarg"), result("etsarbarg").ToString, "")
                AppSession.UnionAddress = If(result.ContainsKey("etaddress"), result("etaddress").ToString, "")
                AppSession.UnionPhone = If(result.ContainsKey("ettel"), result("ettel").ToString, "")
                AppSession.UnionFax = If(result.ContainsKey("etfax"), result("etfax").ToString, "")
                AppSession.UnionManager = If(result.ContainsKey("etrais"), result("etrais").ToString, "")

                AppSession.Credit = If(result.ContainsKey("credit"), Convert.ToDecimal(result("credit")), 0D)
                AppSession.ExpDate = If(result.ContainsKey("expdate"), result("expdate").ToString, "")

                ' Webtime is passed to ServerClock.SyncServerTime below, so it must be assigned
                ' first. When the key is absent, 0 is passed.
                AppSession.Webtime = If(result.ContainsKey("webtime"), Convert.ToInt64(result("webtime")), 0L)
                AppSession.myversion = If(result.ContainsKey("myversion"), result("myversion").ToString, "")
                AppSession.msgUrl = If(result.ContainsKey("msgurl") AndAlso result("msgurl") IsNot Nothing AndAlso Not IsDBNull(result("msgurl")), result("msgurl").ToString, "")
                AppSession.Sent = If(result.ContainsKey("sent"), Convert.ToInt32(result("sent")), 0)

                ' The deserializer yields untyped dictionaries and lists. Serializing them again
                ' and deserializing converts them into typed AnnouncementDto objects. Without the
                ' key, the previous Announcements stay as they were.
                If result.ContainsKey("announcements") AndAlso result("announcements") IsNot Nothing Then
                    Dim js As New JavaScriptSerializer
                    Dim str As String = js.Serialize(result("announcements"))
                    AppSession.Announcements = js.Deserialize(Of List(Of AnnouncementDto))(str)
                End If

                ' Defaults to False. It decides whether LoginSuccess is raised and is also saved
                ' for the offline path.
                AppConfig.Active = If(result.ContainsKey("active"), Convert.ToBoolean(result("active")), False)

                'sync local & server time
                ServerClock.SyncServerTime(AppSession.Webtime)

                ' Parsing ignores case, so "server" gives ApplicationMode.Server. A missing key
                ' yields "Local", and an unknown name makes Enum.Parse throw, which the Catch
                ' turns into Local.
                Dim mode As String = If(result.ContainsKey("appmode"), result("appmode").ToString, "Local")
                Try : AppConfig.AppMode = [Enum].Parse(GetType(ApplicationMode), mode, True)
                Catch : AppConfig.AppMode = ApplicationMode.Local : End Try

                AppConfig.TcpHost = If(result.ContainsKey("tcphost"), result("tcphost").ToString, "127.0.0.1")
                AppConfig.TcpPort = If(result.ContainsKey("tcpport"), Convert.ToInt32(result("tcpport")), 9000)

                ' The server is started or stopped only after AppMode is final. Every mode other
                ' than Server stops it.
                If AppConfig.AppMode = ApplicationMode.Server Then
                    Application.Server.StartServer()
                Else
                    Application.Server.StopServer()
                End If

                'store loged in user in local db
                ThreadPool.QueueUserWorkItem(Sub()
                                                 ' Settings are written on a worker thread from the
                                                 ' AppSession values assigned above, so those
                                                 ' assignments must come before the work item is
                                                 ' queued. A failing Save is only logged.
                                                 Application.Settings.UserId = AppSession.UserId
                                                 Application.Settings.FirstName = AppSession.FirstName
                                                 Application.Settings.LastName = AppSession.LastName
                                                 Application.Settings.NationalId = AppSession.NationalId
                                                 Application.Settings.BirthDate = AppSession.BirthDate
                                                 Application.Settings.Mobile = AppSession.Mobile
                                                 Application.Settings.UnionId = AppSession.UnionId
                                                 Application.Settings.UnionName = AppSession.UnionName
                                                 Application.Settings.UnionTitle = AppSession.UnionTitle
                                                 Application.Settings.UnionAddress = AppSession.UnionAddress
                                                 Application.Settings.UnionPhone = AppSession.UnionPhone
                                                 Application.Settings.UnionFax = AppSession.UnionFax
                                                 Application.Settings.UnionManager = AppSession.UnionManager

                                                 Application.Settings.UserName = user
                                                 ' Without remember, an empty string overwrites any
                                                 ' saved password, which leaves the box unchecked on
                                                 ' the next load.
                                                 Application.Settings.PassWord = If(remember, pass, "")
                                                 ' The HMAC of user followed by password is stored so
                                                 ' that a later offline login can be verified without
                                                 ' the server.
                                                 Application.Settings.UserPass = CreateSignature(user & pass)
                                                 Application.Settings.AppMode = AppConfig.AppMode
                                                 Application.Settings.TcpHost = AppConfig.TcpHost
                                                 Application.Settings.TcpPort = AppConfig.TcpPort
                                                 Application.Settings.Active = AppConfig.Active
                                                 Try
                                                     Application.Settings.Save()
                                                 Catch ex As Exception
                                                     Logger.Log("Save Settings Error : ", ex)
                                                 End Try
                                             End Sub)

                ' MessageBox.Show blocks, so LoginSuccess is raised only after the user dismisses
                ' the server message.
                If Not String.IsNullOrEmpty(message) Then
                    MessageBox.Show(message, "", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                End If

                If Not String.IsNullOrEmpty(messageurl) Then
                    OpenWithBrowser(messageurl, New List(Of String) From {"chrome.exe", "firefox.exe", "msedge.exe"})
                End If

                ' The busy indicator is cleared before the event, so the control is back to its
                ' normal state whatever the handler does.
                ResetBusy()

                If AppConfig.Active Then RaiseEvent LoginSuccess()
            Else

                ' For a rejected login, the server's message and URL are shown and the busy state
                ' is reset. There is no offline fallback here.
                If Not String.IsNullOrEmpty(message) Then
                    MessageBox.Show(message, "", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                End If

                If Not String.IsNullOrEmpty(messageurl) Then
                    OpenWithBrowser(messageurl, New List(Of String) From {"chrome.exe", "firefox.exe", "msedge.exe"})
                End If

                ResetBusy()

            End If

        Else

            'could not login.. retry later or trying offline login
            'message request sent but no response

            MessageBox.Show("ارتباط با سرور مرکزی برقرار نشد", "", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ' The busy state is reset before the offline check, which shows its own message on a
            ' mismatch.
            ResetBusy()

            'try offline login if user/pass is same as last online
            If CreateSignature(user & pass) = Application.Settings.UserPass OrElse user & pass = Application.Settings.UserPass Then

                ' Reached when the stored value equals the HMAC of user followed by password, or
                ' that raw concatenation itself. Only the identity and union fields and Active are
                ' restored from settings. Credit, Webtime, announcements and AppMode are left
                ' untouched.
                AppSession.UserId = Application.Settings.UserId
                AppSession.UserName = Application.Settings.UserName
                AppSession.FirstName = Application.Settings.FirstName
                AppSession.LastName = Application.Settings.LastName
                AppSession.NationalId = Application.Settings.NationalId
                AppSession.BirthDate = Application.Settings.BirthDate
                AppSession.Mobile = Application.Settings.Mobile
                AppSession.UnionId = Application.Settings.UnionId
                AppSession.UnionName = Application.Settings.UnionName
                AppSession.UnionTitle = Application.Settings.UnionTitle
                AppSession.UnionAddress = Application.Settings.UnionAddress
                AppSession.UnionPhone = Application.Settings.UnionPhone
                AppSession.UnionFax = Application.Settings.UnionFax
                AppSession.UnionManager = Application.Settings.UnionManager

                AppConfig.Active = Application.Settings.Active

                ' Uses the same Active gate as the online path.
                If AppConfig.Active Then RaiseEvent LoginSuccess()

            Else
                MessageBox.Show("شناسه یا گذرواژه صحیح نمی باشد", "", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If

        End If

        Logger.Trace("ProcessLoginResult End")

    End Sub
#End Region

#Region " Busy Indicator "
    ''' <summary>
    ''' The timer is created once and reused on later calls. BusyIndex holds which of the three dots
    ''' is highlighted.
    ''' </summary>
    Private BusyTimer As DispatcherTimer
    Private BusyIndex As Integer

    ''' <summary>
    ''' Hides and disables the login button while a request is in flight. BusyIndex starts at -1 so
    ''' that the first tick highlights Dot1.
    ''' </summary>
    Private Sub StartBusy(text As String)

        btnLogin.Opacity = 0
        btnLogin.IsEnabled = False

        BusyPanel.Visibility = Visibility.Visible
        txtBusy.Text = text

        BusyIndex = -1

        ' The Tick handler is attached only when the timer is created, so repeated StartBusy calls
        ' do not stack handlers.
        If BusyTimer Is Nothing Then
            BusyTimer = New DispatcherTimer
            BusyTimer.Interval = TimeSpan.FromMilliseconds(250)
            AddHandler BusyTimer.Tick, AddressOf BusyTimer_Tick
        End If

        BusyTimer.Start()

    End Sub

    Private Sub BusyTimer_Tick(sender As Object, e As EventArgs)

        ' Cycles through the dots: -1 becomes 0, then 1 and 2, then wraps back to 0. Every tick
        ' dims all three dots and lights one, so exactly one is bright at a time.
        BusyIndex += 1

        If BusyIndex > 2 Then BusyIndex = 0

        Dot1.Opacity = 0.25
        Dot2.Opacity = 0.25
        Dot3.Opacity = 0.25

        Select Case BusyIndex
            Case 0 : Dot1.Opacity = 1
            Case 1 : Dot2.Opacity = 1
            Case 2 : Dot3.Opacity = 1
        End Select

    End Sub

    ''' <summary>
    ''' The timer is stopped rather than discarded so that StartBusy can reuse it. The null check
    ''' covers a call made before StartBusy ever ran.
    ''' </summary>
    Private Sub ResetBusy()

        If BusyTimer IsNot Nothing Then BusyTimer.Stop()
        BusyPanel.Visibility = Visibility.Hidden

        btnLogin.Opacity = 1
        btnLogin.IsEnabled = True

        Dot1.Opacity = 0.25
        Dot2.Opacity = 0.25
        Dot3.Opacity = 0.25

    End Sub
#End Region

#Region " Register "
    ''' <summary>
    ''' Opens a registration page whose query carries the current AppSession.UserId along with its
    ''' signature. Opening the page is done by OpenWithBrowser, given the same three browser
    ''' executables as the login messages.
    ''' </summary>
    Public Shared Sub Register()

        Dim id As String = AppSession.UserId.ToString
        Dim sig As String = CreateSignature(id)
        Dim url As String = "https://portal.example/register.php?id=" & id & "&sig=" & sig

        OpenWithBrowser(url, New List(Of String) From {"chrome.exe", "firefox.exe", "msedge.exe"})

    End Sub

    ''' <summary>
    ''' Computes HMAC-SHA256 over the UTF-8 bytes of the input, keyed with the UTF-8 bytes of
    ''' AppKey. The 32-byte hash becomes "AB-CD-…" from BitConverter; removing the dashes and
    ''' lowercasing gives 64 hex characters. The parameter is named UserId but also receives user
    ''' and password joined together.
    ''' </summary>
    Public Shared Function CreateSignature(UserId As String) As String

        Dim AppKey As String = "YOUR_APP_KEY"

        Dim keyBytes As Byte() = Encoding.UTF8.GetBytes(AppKey)
        Dim dataBytes As Byte() = Encoding.UTF8.GetBytes(UserId)

        Using hmac As New HMACSHA256(keyBytes)

            Dim hashBytes As Byte() = hmac.ComputeHash(dataBytes)

            Return BitConverter.ToString(hashBytes).Replace("-", "").ToLower()
        End Using

    End Function
#End Region

End Class
