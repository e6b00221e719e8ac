' Hosts a tab strip and the chrome buttons of the surrounding borderless window, with the control
' acting as its own binding source. Any code opens or closes tabs through the shared
' RequestOpenTab and RequestCloseTab methods, which raise shared events that each constructed
' ShellView handles with OpenTab and CloseTabByKey. Opening with a non-empty key reuses a tab with
' that key by selecting it; otherwise the content factory runs and a new tab is appended and
' selected. Closing, either by key or from a tab's close button, first moves the selection to a
' neighbouring tab and then removes the tab. The window buttons and title-bar dragging act on the
' hosting window found through Window.GetWindow, and width changes step the sidebar column width.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Windows.Input

Public Class ShellView
    Inherits UserControl
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' OpenTab and CloseTabByKey match tabs by comparing Key with =. OpenTab skips the lookup when
    ''' the key is empty, so each request with an empty key adds another tab.
    ''' </summary>
    Public Class TabItemModel
        Public Property Header As String
        Public Property Content As Object
        Public Property Key As String ' شناسه یکتا برای مدیریت بهتر (MainKey یا کلید دلخواه)
    End Class

    ' در کلاس ShellView:
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ' Property و نوتیفای:
    Public Property Tabs As ObservableCollection(Of TabItemModel)
    Private _selectedTab As TabItemModel
    ''' <summary>
    ''' The setter raises PropertyChanged so the bound view follows selection changes made in code.
    ''' Tabs raises no such notification, so it must be assigned before bindings read it.
    ''' </summary>
    Public Property SelectedTab As TabItemModel
        Get
            Return _selectedTab
        End Get
        Set(value As TabItemModel)
            _selectedTab = value
            RaisePropertyChanged("SelectedTab")
        End Set
    End Property

    ''' <summary>
    ''' The event is shared, so every ShellView instance that has subscribed receives every request.
    ''' </summary>
    Public Shared Event OpenTabRequested(header As String, contentFactory As Func(Of UserControl), key As String)
    Public Shared Sub RequestOpenTab(ByVal header As String, ByVal contentFactory As Func(Of UserControl), Optional ByVal key As String = "")
        RaiseEvent OpenTabRequested(header, contentFactory, key)
    End Sub


    Public Shared Event CloseTabRequested(key As String)
    Public Shared Sub RequestCloseTab(ByVal key As String)
        RaiseEvent CloseTabRequested(key)
    End Sub

    Public Sub New()
        InitializeComponent()
        Tabs = New ObservableCollection(Of TabItemModel)()
        ' This runs after Tabs is assigned, so bindings resolve against the finished collection
        ' rather than Nothing.
        Me.DataContext = Me

        ' Handlers are attached to the shared events, which makes RequestOpenTab and
        ' RequestCloseTab usable from code that holds no reference to this view.
        AddHandler OpenTabRequested, AddressOf OpenTab
        AddHandler CloseTabRequested, AddressOf CloseTabByKey
    End Sub

    Private Sub OpenTab(ByVal header As String, ByVal contentFactory As Func(Of UserControl), ByVal key As String)
        Try
            If Not String.IsNullOrEmpty(key) Then
                ' For example, two requests with key "A" produce a single tab, and the second
                ' request only selects it without invoking the factory.
                Dim existing = Tabs.FirstOrDefault(Function(t) t.Key = key)
                If existing IsNot Nothing Then
                    SelectedTab = existing
                    Return
                End If
            End If

            ' The factory runs only when no tab is reused. If it throws, the Catch block logs the
            ' error and shows a message, and no tab is added.
            Dim tab As New TabItemModel() With {
            .Header = header,
            .Content = contentFactory.Invoke(),
            .Key = key
        }

            Tabs.Add(tab)
            SelectedTab = tab
        Catch ex As Exception
            Logger.Log("OpenTab Error : ", ex)
            MessageBox.Show("ایجاد تب جدید با خطا مواجه شد", "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub CloseTabByKey(ByVal key As String)
        Try
            ' Only the first tab with a matching key is closed. An unknown key does nothing.
            Dim tab = Tabs.FirstOrDefault(Function(t) t.Key = key)
            If tab Is Nothing Then Return

            ' The selection moves before removal. For example, closing the selected tab at index 3
            ' selects index 2, and closing the selected first tab selects index 1.
            If SelectedTab Is tab Then
                Dim idx As Integer = Tabs.IndexOf(tab)
                If Tabs.Count > 1 Then
                    SelectedTab = Tabs(If(idx > 0, idx - 1, 1))
                Else
                    SelectedTab = Nothing
                End If
            End If

            ' Clearing Content drops the model's reference to the hosted control before the tab
            ' leaves the collection.
            tab.Content = Nothing
            Tabs.Remove(tab)
        Catch ex As Exception
            Logger.Log("CloseTabByKey Error : ", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The close button's DataContext is its TabItemModel. This handler applies the same selection
    ''' rule as CloseTabByKey, but it also reports a failure to the user.
    ''' </summary>
    Private Sub CloseTab_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim btn = TryCast(sender, Button)
            If btn Is Nothing Then Return

            Dim tab = TryCast(btn.DataContext, TabItemModel)
            If tab Is Nothing Then Return

            If SelectedTab Is tab Then
                Dim idx As Integer = Tabs.IndexOf(tab)
                If Tabs.Count > 1 Then
                    SelectedTab = Tabs(If(idx > 0, idx - 1, 1))
                Else
                    SelectedTab = Nothing
                End If
            End If

            tab.Content = Nothing
            Tabs.Remove(tab)
        Catch ex As Exception
            Logger.Log("CloseTab Error : ", ex)
            MessageBox.Show("بستن تب جاری با خطا مواجه شد", "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub Minimize_Click(sender As Object, e As RoutedEventArgs)
        ' به دلیل استفاده از WindowStyle="None" در پنجره اصلی، نیاز است که تعبیه شود.
        ' معمولاً در کنترل کاربر، فراخوانی مستقیم پنجره اصلی امکان پذیر نیست؛ مگر اینکه رویدادی در بالاسری پیاده شود.
        ' راه حل ساده: استفاده از Window.GetWindow
        Dim wnd = Window.GetWindow(Me)
        If wnd IsNot Nothing Then
            wnd.WindowState = WindowState.Minimized
        End If
    End Sub

    Private Sub MaxRestore_Click(sender As Object, e As RoutedEventArgs)
        Dim wnd = Window.GetWindow(Me)
        ' Maximise and restore is delegated to MainWindow.ToggleMaxRestore. Any other host window
        ' ignores the click.
        If TypeOf wnd Is MainWindow Then
            Dim main = CType(wnd, MainWindow)
            main.ToggleMaxRestore()
        End If
    End Sub

    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        Dim wnd = Window.GetWindow(Me)
        If wnd IsNot Nothing Then
            wnd.Close()
        End If
    End Sub

    Private Sub TitleBar_MouseDown(sender As Object, e As MouseButtonEventArgs)
        ' اجازه درگ برای پنجره بدون TitleBar
        If e.LeftButton = MouseButtonState.Pressed Then
            Dim wnd = Window.GetWindow(Me)
            If wnd IsNot Nothing Then
                wnd.DragMove()
            End If
        End If
    End Sub

    ' عرض داینامیک ستون منو:
    Private Sub ShellView_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        Dim w = Me.ActualWidth


        ' The upper bounds are exclusive. For example, a width of 1300 gives 200, and a width of
        ' exactly 1920 falls through to 260.
        If w < 1200 Then
            SidebarColumn.Width = New GridLength(180)
        ElseIf w < 1366 Then
            SidebarColumn.Width = New GridLength(200)
        ElseIf w < 1600 Then
            SidebarColumn.Width = New GridLength(220)
        ElseIf w < 1920 Then
            SidebarColumn.Width = New GridLength(240)
        Else
            SidebarColumn.Width = New GridLength(260)
        End If


    End Sub

End Class
