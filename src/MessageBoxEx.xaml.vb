' Shows a modal WPF message window with a colored vector icon, optional collapsible details text
' and a chosen button set, and reports which button closed it. ShowDialogEx builds the window,
' blocks on ShowDialog, then reads Result, which the click handlers set just before closing.
' Closing the window without a button leaves Result at None. If the window cannot be built or
' shown, a plain system MessageBox with only the message text appears instead.
Imports System.Windows
Imports System.Windows.Media

Public Class MessageBoxEx
    ''' <summary>
    ''' ShowDialogEx reads this after ShowDialog returns. Only the four button handlers change it.
    ''' </summary>
    Public Property Result As MessageBoxResult = MessageBoxResult.None

#Region "Overloads"

    Public Shared Function ShowDialogEx(msg As String,
                                        Optional title As String = "پیام",
                                        Optional type As MessageBoxImage = MessageBoxImage.None,
                                        Optional details As String = "",
                                        Optional buttons As System.Windows.MessageBoxButton = MessageBoxButton.OK
                                        ) As MessageBoxResult
        Try
            Dim dlg = New MessageBoxEx(msg, title, type, details, buttons)
            dlg.ShowDialog()
            Return dlg.Result
        Catch ex As Exception
            Try
                System.Windows.MessageBox.Show(msg)
            Catch
            End Try
            Return MessageBoxResult.None
        End Try

    End Function

#End Region

    ''' <summary>
    ''' The window can also be created and shown directly, but the caller must then read Result
    ''' itself.
    ''' </summary>
    Public Sub New(msg As String,
                   Optional title As String = "پیام",
                   Optional type As MessageBoxImage = MessageBoxImage.None,
                   Optional details As String = "",
                   Optional buttons As System.Windows.MessageBoxButton = MessageBoxButton.OK
                   )


        InitializeComponent()

        Me.Title = title
        txtMessage.Text = msg

        ' Stop and Hand share Error's enum value, Asterisk shares Information's and Exclamation
        ' shares Warning's, so they draw the same icons.
        Select Case type

            Case MessageBoxImage.Error
                iconPath.Data = Geometry.Parse("m336-280 144-144 144 144 56-56-144-144 144-144-56-56-144 144-144-144-56 56 144 144-144 144 56 56ZM480-80q-83 0-156-31.5T197-197q-54-54-85.5-127T80-480q0-83 31.5-156T197-763q54-54 127-85.5T480-880q83 0 156 31.5T763-763q54 54 85.5 127T880-480q0 83-31.5 156T763-197q-54 54-127 85.5T480-80Z")
                iconPath.Fill = Brushes.Red

            Case MessageBoxImage.Warning
                iconPath.Data = Geometry.Parse("m40-120 440-760 440 760H40Zm468.5-131.5Q520-263 520-280t-11.5-28.5Q497-320 480-320t-28.5 11.5Q440-297 440-280t11.5 28.5Q463-240 480-240t28.5-11.5ZM440-360h80v-200h-80v200Z")
                iconPath.Fill = Brushes.Orange

            Case MessageBoxImage.Information
                iconPath.Data = Geometry.Parse("M440-280h80v-240h-80v240Zm68.5-331.5Q520-623 520-640t-11.5-28.5Q497-680 480-680t-28.5 11.5Q440-657 440-640t11.5 28.5Q463-600 480-600t28.5-11.5ZM480-80q-83 0-156-31.5T197-197q-54-54-85.5-127T80-480q0-83 31.5-156T197-763q54-54 127-85.5T480-880q83 0 156 31.5T763-763q54 54 85.5 127T880-480q0 83-31.5 156T763-197q-54 54-127 85.5T480-80Z")
                iconPath.Fill = Brushes.Blue

            Case MessageBoxImage.Question
                iconPath.Data = Geometry.Parse("M513.5-254.5Q528-269 528-290t-14.5-35.5Q499-340 478-340t-35.5 14.5Q428-311 428-290t14.5 35.5Q457-240 478-240t35.5-14.5ZM442-394h74q0-33 7.5-52t42.5-52q26-26 41-49.5t15-56.5q0-56-41-86t-97-30q-57 0-92.5 30T342-618l66 26q5-18 22.5-39t53.5-21q32 0 48 17.5t16 38.5q0 20-12 37.5T506-526q-44 39-54 59t-10 73Zm38 314q-83 0-156-31.5T197-197q-54-54-85.5-127T80-480q0-83 31.5-156T197-763q54-54 127-85.5T480-880q83 0 156 31.5T763-763q54 54 85.5 127T880-480q0 83-31.5 156T763-197q-54 54-127 85.5T480-80Z")
                iconPath.Fill = Brushes.Green

            ' None and any other unlisted value hide the whole icon box rather than showing an
            ' empty path.
            Case Else
                vbIcon.Visibility = Visibility.Collapsed

        End Select

        ' The details section appears only when details has text; otherwise it keeps its XAML
        ' visibility.
        If Not String.IsNullOrEmpty(details) Then
            expDetails.Visibility = Visibility.Visible
            txtDetails.Text = details
        End If

        ' OK is visible from the XAML defaults; each set adds or hides its own buttons.
        Select Case buttons
            Case System.Windows.MessageBoxButton.OK
                btnOK.Visibility = Visibility.Visible
            ' OK stays visible from the XAML, so this set shows both OK and Cancel.
            Case System.Windows.MessageBoxButton.OKCancel
                btnCancel.Visibility = Visibility.Visible
            Case System.Windows.MessageBoxButton.YesNo
                btnYes.Visibility = Visibility.Visible
                btnNo.Visibility = Visibility.Visible
                ' The Yes/No sets hide OK because Yes replaces it.
                btnOK.Visibility = Visibility.Collapsed
            Case System.Windows.MessageBoxButton.YesNoCancel
                btnYes.Visibility = Visibility.Visible
                btnNo.Visibility = Visibility.Visible
                btnCancel.Visibility = Visibility.Visible
                btnOK.Visibility = Visibility.Collapsed
        End Select


    End Sub
    ''' <summary>
    ''' Each handler stores its result before Close, so ShowDialogEx can read it once ShowDialog
    ''' returns.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        Result = MessageBoxResult.OK
        Me.Close()
    End Sub
    Private Sub btnYes_Click(sender As Object, e As RoutedEventArgs)
        Result = MessageBoxResult.Yes
        Me.Close()
    End Sub
    Private Sub btnNo_Click(sender As Object, e As RoutedEventArgs)
        Result = MessageBoxResult.No
        Me.Close()
    End Sub
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        Result = MessageBoxResult.Cancel
        Me.Close()
    End Sub

End Class
