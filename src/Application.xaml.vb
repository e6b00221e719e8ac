' Prepares the process at startup: it sets HTTP connection defaults, loads the saved settings,
' makes sure a token exists, copies the settings into the shared AppConfig and AppSession values,
' applies mode, theme and fonts, and then opens MainWindow. The order matters because every step
' after loading reads Application.Settings. A failure while loading or copying settings, or while
' creating the window, shows a Persian error message, shuts the application down and returns.
' Failures in the network, token, mode, theme and font steps are only logged, and startup
' continues. Unhandled exceptions are logged by two separate handlers, one for the UI dispatcher
' and one for the whole AppDomain.
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports System.Reflection
Imports Microsoft.Win32
Imports System.Net
Imports System
Imports System.Net.Sockets
Imports System.Configuration

Class Application

    ''' <summary>
    ''' Created once when the class is first used and reachable from anywhere through
    ''' Application.Server; this file never starts it.
    ''' </summary>
    Public Shared ReadOnly Server As New TCPServer

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        Logger.StartTrace()
        Logger.Trace("Application Startup")


        ' A failure here is logged and startup goes on with the framework's default connection
        ' settings.
        Try
            InitNetwork()
            Logger.Trace("Network Initialized")
        Catch ex As Exception
            Logger.Log("InitNetwork Error", ex)
        End Try

        ' Registered before the settings load, so exceptions raised outside the UI thread from
        ' this point on are logged.
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf CurrentDomain_UnhandledException
        Try
            ' Shutdown does not leave this method, so the Return is needed; without it the next
            ' steps would dereference a Settings value that was never loaded.
            Application.Settings = AppSettings.Load
            Logger.Trace("Settings Loaded")
        Catch ex As Exception
            Logger.Log("Loading Setting Error : ", ex)
            MessageBox.Show("بارگذاری تنظیمات با خطا مواجه شد", "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
            Application.Current.Shutdown()
            Return
        End Try


        ' Runs only when no token is stored yet; format "N" gives 32 hex digits with no hyphens.
        ' If Save fails, the token lasts only for this session and a new one is made on the next
        ' launch.
        If String.IsNullOrEmpty(Application.Settings.token) Then
            Try
                Application.Settings.token = Guid.NewGuid().ToString("N")
                Application.Settings.Save()
            Catch ex As Exception
                Logger.Log("Save Token Error : ", ex)
            End Try
        End If

        ' Copies the settings into shared static values that other code reads; an exception in any
        ' assignment counts as invalid settings and ends the application.
        Try
            AppConfig.token = Application.Settings.token
            AppSession.UnionId = Application.Settings.UnionId
            AppConfig.TcpHost = Application.Settings.TcpHost
            AppConfig.TcpPort = Application.Settings.TcpPort
            AppConfig.AvatarWidth = Application.Settings.AvatarWidth
            AppConfig.AvatarQuality = Application.Settings.AvatarQuality
            AppConfig.ScanScale = Application.Settings.ScanScale
            AppConfig.ScanQuality = Application.Settings.ScanQuality
            AppConfig.ScanPath = Application.Settings.ScanPath
            AppConfig.DataPath = Application.Settings.DataPath
            AppConfig.CustomField1 = Application.Settings.CustomField1
            AppConfig.CustomField2 = Application.Settings.CustomField2
            AppConfig.CustomField3 = Application.Settings.CustomField3
            AppConfig.CustomField4 = Application.Settings.CustomField4
            AppConfig.CustomField5 = Application.Settings.CustomField5
            AppConfig.CustomField6 = Application.Settings.CustomField6
            AppConfig.StatementFooterText = Application.Settings.StatementFooterText
            Logger.Trace("Configuration Applied")
        Catch ex As Exception
            Logger.Log("Notvalid Setting : ", ex)
            MessageBox.Show("تنظیمات ذخیره شده نامعتبر می باشد", "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
            Application.Current.Shutdown()
            Return
        End Try

        Try
            ' The mode goes through its string form. Enum.Parse accepts a member name or a numeric
            ' string and throws otherwise; in that case AppConfig.AppMode keeps its earlier value.
            AppConfig.AppMode = CInt([Enum].Parse(GetType(ApplicationMode), Application.Settings.AppMode.ToString))
            Logger.Trace("AppMode Applied")
        Catch ex As Exception
            Logger.Log("ApplyTheme Error : ", ex)
        End Try

        Try
            ThemeManager.ApplyTheme(Application.Settings.Theme)
            Logger.Trace("Theme Applied")
        Catch ex As Exception
            Logger.Log("ApplyTheme Error : ", ex)
        End Try

        Try
            ' With no stored font name, AppConfig.FontName and the current font are left as they
            ' are.
            If Not String.IsNullOrEmpty(Application.Settings.FontName) Then
                AppConfig.FontName = Application.Settings.FontName
                FontManager.ApplyFont(AppConfig.FontName)
                Logger.Trace("FontName Applied")
            End If
        Catch ex As Exception
            Logger.Log("ApplyFont Error : ", ex)
        End Try

        Try
            AppConfig.FontScale = Application.Settings.FontScale
            FontManager.ApplyFontScale(AppConfig.FontScale)
            Logger.Trace("FontScale Applied")
        Catch ex As Exception
            Logger.Log("ApplyFontScale Error : ", ex)
        End Try

        Try
            ' Created last, so the window starts with the theme, fonts and configuration already
            ' applied.
            Dim win As New MainWindow
            win.Show()
            Logger.Trace("MainWindow Show Called")
        Catch ex As Exception
            Logger.Log("Make MainWindow Error : ", ex)
            MessageBox.Show("خطا در ایجاد پنجره اصلی", "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
            Application.Current.Shutdown()
            Return
        End Try
    End Sub

    Private Sub Application_DispatcherUnhandledException(sender As Object, e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        Logger.Log(e.Exception)
        MessageBox.Show("خطای غیرمنتظره رخ داده است.", "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
        ' Marking the exception handled keeps the application running after the message is shown.
        e.Handled = True
    End Sub

    Public Shared Property Settings As AppSettings

    ''' <summary>
    ''' This event cannot stop the process from ending, so it only logs; ExceptionObject may not be
    ''' an Exception, and then nothing is logged.
    ''' </summary>
    Private Sub CurrentDomain_UnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        Dim ex = TryCast(e.ExceptionObject, Exception)
        If ex IsNot Nothing Then
            Logger.Log(ex)
        End If
    End Sub

    Private Sub InitNetwork()
        ' ServicePoint-level (اگر لازم دارید)
        ServicePointManager.Expect100Continue = False
        ServicePointManager.UseNagleAlgorithm = False
        ServicePointManager.DefaultConnectionLimit = 10
    End Sub

    Friend ReadOnly Property Info() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <System.Diagnostics.DebuggerHidden()>
        Get
            ' Builds a new AssemblyInfo on every read, describing the assembly that holds this
            ' code.
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class
