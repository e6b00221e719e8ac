' Sidebar handlers that ask the shell to open tabs, confirm exit, show the signed-in user and
' version, and switch the theme. Each navigation button passes a header, a factory that builds the
' view and a key string to ShellView.RequestOpenTab. On load, the user's initial, name and version
' are filled in and the toggle is set from the saved theme. Toggling then saves the choice before
' applying it.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation

Partial Public Class SidebarView
    Inherits UserControl

    Public Event OpenTabRequested(header As String, content As UserControl)

    ' ==========================
    '   ناوبری
    ' ==========================
    Private Sub BtnProfile_Click(sender As Object, e As Windows.RoutedEventArgs)
        ShellView.RequestOpenTab("پروفایل کاربر", Function() New ProfileView, "ProfileView")
    End Sub
    Private Sub BtnNavDashboard_Click(sender As Object, e As Windows.RoutedEventArgs)
        ShellView.RequestOpenTab("داشبود", Function() New DashboardView, "DashboardView")
    End Sub
    Private Sub BtnNavNewCase_Click(sender As Object, e As Windows.RoutedEventArgs)
        ' The key string is empty here and for the new-letter entry, while the other entries pass
        ' a view name.
        ShellView.RequestOpenTab("پرونده", Function() New CaseView(Nothing), "")
    End Sub
    Private Sub BtnNavSearchCase_Click(sender As Object, e As Windows.RoutedEventArgs)
        ShellView.RequestOpenTab("جستجوی پرونده", Function() New SearchCaseView(Nothing), "SearchCaseView")
    End Sub
    Private Sub BtnNavNewLetter_Click(sender As Object, e As Windows.RoutedEventArgs)
        ShellView.RequestOpenTab("مکاتبات", Function() New LetterView(Nothing), "")
    End Sub
    Private Sub BtnNavSearchLetter_Click(sender As Object, e As Windows.RoutedEventArgs)
        ShellView.RequestOpenTab("جستجوی مکاتبات", Function() New SearchLetterView(Nothing), "SearchLetterView")
    End Sub
    Private Sub BtnNavSetting_Click(sender As Object, e As Windows.RoutedEventArgs)
        ShellView.RequestOpenTab("تنظیمات", Function() New SettingView, "SettingView")
    End Sub
    Private Sub BtnNavScan_Click(sender As Object, e As Windows.RoutedEventArgs)
        ShellView.RequestOpenTab("ابزار اسکنر", Function() New ScanView, "Scanview")
    End Sub
    Private Sub BtnNavJobs_Click(sender As Object, e As Windows.RoutedEventArgs)
        ShellView.RequestOpenTab("رسته های صنفی", Function() New JobsView(Nothing), "JobsView")
    End Sub
    Private Sub BtnNavExit_Click(sender As Object, e As Windows.RoutedEventArgs)
        ' The dialog defaults to No, so pressing Enter does not exit.
        If MessageBox.Show("آیا می‌خواهید از برنامه خارج شوید؟", "خروج", MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
            Dim win As Window = Window.GetWindow(Me)
            ' GetWindow returns Nothing when the control is not hosted in a window, hence the
            ' guard.
            If win IsNot Nothing Then win.Close()
        End If
    End Sub

    Private Sub SidebarView_Loaded(sender As Object, e As Windows.RoutedEventArgs)
        Dim firstChar As String = ""
        If Not String.IsNullOrWhiteSpace(AppSession.FirstName) Then
            ' The first-name initial wins; the last-name initial is used only when FirstName is
            ' null, empty or blank.
            firstChar = AppSession.FirstName.Trim.Substring(0, 1)
        ElseIf Not String.IsNullOrWhiteSpace(AppSession.LastName) Then
            firstChar = AppSession.LastName.Trim.Substring(0, 1)
        End If
        txtFirstChar.Text = firstChar
        txtVersion.Text = "نسخه : " & AppInfo.FileVersion
        ' Trim drops the joining space when one part is missing: FirstName "A" with no LastName
        ' gives "A", and both missing gives an empty string.
        txtUserName.Text = (AppSession.FirstName & " " & AppSession.LastName).Trim

        ' بررسی تم برای تغییر وضعیت دکمه
        If Application.Settings IsNot Nothing Then
            ' Setting IsChecked to True raises Checked, which runs tglTheme_Checked and saves and
            ' reapplies the dark theme during load; leaving it False raises nothing.
            tglTheme.IsChecked = (Application.Settings.Theme = "Dark")
        End If
    End Sub

    Private Sub tglTheme_Checked(sender As Object, e As Windows.RoutedEventArgs) Handles tglTheme.Checked
        ' تم تیره
        Application.Settings.Theme = "Dark"
        ' The setting is saved before the theme is applied, and the unchecked handler follows the
        ' same order with Light.
        Application.Settings.Save()
        ThemeManager.ApplyTheme("Dark")
    End Sub

    Private Sub tglTheme_Unchecked(sender As Object, e As Windows.RoutedEventArgs) Handles tglTheme.Unchecked
        ' تم روشن
        Application.Settings.Theme = "Light"
        Application.Settings.Save()
        ThemeManager.ApplyTheme("Light")
    End Sub

End Class
