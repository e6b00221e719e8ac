' A login view that, when the user box is empty, fills the user name and password from a
' current-user registry key, stores the data path found there in the settings, and then moves
' keyboard focus to the first field that still needs input.
Imports System.Windows
Imports System.Windows.Threading
Imports System.Windows.Media.Animation
Imports Microsoft.Win32
Imports System.Net.NetworkInformation
Public Class test


    Dim BusyTimer As DispatcherTimer
    Dim BusyIndex As Integer
    Public Event LoginSuccess()
    Public Sub New()
        Logger.Trace("LoginView Initializing")
        InitializeComponent()
        Logger.Trace("LoginView Initialized")
    End Sub
    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        ' Closes the whole window that hosts this control; GetWindow returns Nothing when the
        ' control is not in a window.
        Dim win = Window.GetWindow(Me)
        If win IsNot Nothing Then win.Close()
    End Sub

    Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs)
        Logger.Trace("LoginView Loaded")

        Logger.Trace("LoginView Settings Applied")

        ' Queued at Input priority, so it runs after loading has finished and the Focus calls
        ' reach controls that are ready.
        Dispatcher.BeginInvoke(
        New Action(Sub()
            Logger.Trace("Login Dispatcher Started")

            If String.IsNullOrEmpty(txtUser.Text) Then
                Try
                    ' OpenSubKey returns Nothing when the key is missing, and then no field is
                    ' filled.
                    Using key = Registry.CurrentUser.OpenSubKey("SOFTWARE\lorlavo")
                        If key IsNot Nothing Then
                            Dim username = key.GetValue("username")
                            Dim password = key.GetValue("password")
                            Dim datapath = key.GetValue("datapath")
                            If username IsNot Nothing Then txtUser.Text = username.ToString()
                            If password IsNot Nothing Then txtPass.Password = password.ToString()
                            ' Whenever the key exists, the data path is replaced, or set to empty
                            ' when the value is missing, and it is saved to the settings.
                            AppConfig.DataPath = If(datapath Is Nothing, String.Empty, datapath.ToString())
                            Application.Settings.DataPath = AppConfig.DataPath
                            Application.Settings.Save()
                        End If
                    End Using
                    Logger.Trace("Registry Loaded")
                Catch ex As Exception
                    Logger.Log("Registry Read Error", ex)
                End Try
            End If

            ' For example, a user name that is filled with an empty password puts focus on
            ' txtPass; when both are filled, focus goes to btnLogin.
            If String.IsNullOrEmpty(txtUser.Text) Then
                txtUser.Focus()
            ElseIf String.IsNullOrEmpty(txtPass.Password) Then
                txtPass.Focus()
            Else
                btnLogin.Focus()
                Logger.Trace("Login Ready")
            End If
        End Sub),
        DispatcherPriority.Input)
    End Sub

End Class
