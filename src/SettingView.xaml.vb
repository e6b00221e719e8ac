' Code-behind for the settings view: on load it fills the combo boxes from ComboSources and the
' other controls from AppConfig. Mode, font and scale changes take effect at once in AppConfig.
' Save writes every control into AppConfig, copies those values into Application.Settings and
' persists them. The remaining buttons are diagnostics that query CoreData, TcpProvider or
' DatabaseManager and show the result as text, mostly through the reflection-based PrintR dumper.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Web.UI
Imports System.Windows
Imports System.Windows.Controls

Public Class SettingView
    ''' <summary>
    ''' Each ItemsSource is assigned before its SelectedValue so the stored value can be matched to
    ''' an item. Setting SelectedValue on cmbFonts and cmbScale raises their SelectionChanged
    ''' handlers, which write the same value back to AppConfig and apply it through FontManager.
    ''' </summary>
    Private Sub SettingView_Loaded(sender As Object, e As RoutedEventArgs)
        'load mode
        cmbMode.ItemsSource = ComboSources.GetAppMode()
        cmbMode.SelectedValue = AppConfig.AppMode

        'load avatar
        cmbAvatarSize.ItemsSource = ComboSources.GetAvatarSize
        ' If AvatarWidth is not among the GetAvatarSize values, SelectedValue matches no item and
        ' the combo shows no selection.
        cmbAvatarSize.SelectedValue = AppConfig.AvatarWidth
        sldAvatarQuality.Value = AppConfig.AvatarQuality

        'load application path
        txtDataPath.Text = AppConfig.DataPath

        'Load tcp setting
        txtTcpHost.Text = AppConfig.TcpHost
        ' TcpPort is numeric in AppConfig but edited as free text; BtnSave_Click parses it back
        ' and refuses to save if parsing fails.
        txtTcpPort.Text = AppConfig.TcpPort.ToString

        'Load Fonts
        cmbFonts.ItemsSource = ComboSources.GetFonts()
        cmbFonts.SelectedValue = AppConfig.FontName
        cmbScale.ItemsSource = ComboSources.GetFontScale()
        cmbScale.SelectedValue = AppConfig.FontScale

        'Load statement settings
        txtStatementFooter.Text = AppConfig.StatementFooterText
    End Sub

    ''' <summary>
    ''' The mode is written to AppConfig before CoreData.ResetProvider runs. Only the text box is
    ''' changed here: in Client mode it is blanked, but AppConfig.DataPath keeps its value until
    ''' BtnSave_Click stores the blank text.
    ''' </summary>
    Private Sub CmbMode_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If (cmbMode.SelectedValue Is Nothing) Then Return
        AppConfig.AppMode = CType(cmbMode.SelectedValue, ApplicationMode)
        CoreData.ResetProvider()
        If AppConfig.AppMode = ApplicationMode.Client Then
            txtDataPath.Text = String.Empty
        Else
            txtDataPath.Text = AppConfig.DataPath
        End If
    End Sub

    ''' <summary>
    ''' The chosen folder is kept only if IsValidLocalPath accepts it and it contains data.mdb;
    ''' otherwise a warning is shown and txtDataPath is left as it was. Nothing is persisted until
    ''' Save.
    ''' </summary>
    Private Sub BtnSelectFolder_Click(sender As Object, e As RoutedEventArgs)
        Using dialog As New Forms.FolderBrowserDialog
            dialog.Description = "لطفا پوشه ای که اطلاعات در آن ذخیره می شود را انتخاب کنید"
            dialog.ShowNewFolderButton = False
            If dialog.ShowDialog() = Forms.DialogResult.OK Then
                If Not IsValidLocalPath(dialog.SelectedPath) Then
                    MessageBox.Show("مسیر انتخاب شده مجاز نیست", "مسیر نامعتبر", MessageBoxButton.OK, MessageBoxImage.Warning)
                    Return
                End If

                ' For example, choosing D:\Data checks for D:\Data\data.mdb.
                If Not File.Exists(IO.Path.Combine(dialog.SelectedPath, "data.mdb")) Then
                    MessageBox.Show("فایل پایگاه داده در آدرس انتخاب شده وجود ندارد", "پایگاه داده", MessageBoxButton.OK, MessageBoxImage.Warning)
                    Return
                End If
                txtDataPath.Text = dialog.SelectedPath
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Sends a LICENSE_STATS request over TCP and shows Data as JSON, then its "valid" count.
    ''' </summary>
    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        ' Any failure, including a null reply or Success = False, is logged and then rethrown to
        ' the caller.
        Try
            ' Serialize the request to JSON
            Dim request = Json.Serialize(New With {.Action = "LICENSE_STATS", .Data = Nothing})

            ' Deserialize response
            Dim response As ApiResponse = Json.Deserialize(Of ApiResponse)(TcpProvider.SendRequest(request))

            If response Is Nothing Then
                Throw New Exception("Invalid server response")
            End If

            If response.Success Then
                ' Data arrives as an untyped Object, so it is serialized back to JSON to read its
                ' fields.
                Dim dataJson = Json.Serialize(response.Data)
                MessageBox.Show(dataJson, "خطا", MessageBoxButton.OK, MessageBoxImage.Information)

                ' The single JSON object is wrapped in brackets so JsonToDataTable receives an
                ' array and returns one row. For example, {"valid":3} becomes [{"valid":3}], and
                ' row 0, column "valid" gives 3.
                Dim table = Json.JsonToDataTable("[" & dataJson & "]")

                MessageBox.Show(Convert.ToInt32(table.Rows(0).Item("valid")).ToString(), "خطا", MessageBoxButton.OK, MessageBoxImage.Information)
            Else
                Throw New Exception(response.ErrorMessage)
            End If
        Catch ex As Exception
            Logger.Log(ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' The reply shape TcpProvider's JSON is deserialized into; ErrorMessage becomes the exception
    ''' text when Success is false.
    ''' </summary>
    Public Class ApiResponse
        Public Property Success As Boolean
        Public Property Data As Object
        Public Property ErrorMessage As String
    End Class


    ''' <summary>
    ''' AppConfig is updated first, and Application.Settings is then filled from AppConfig rather
    ''' than from the controls, so both hold the same values. If an exception occurs after the port
    ''' parse, the AppConfig fields already assigned keep their new values even though Settings.Save
    ''' is not reached.
    ''' </summary>
    Private Sub BtnSave_Click(sender As Object, e As RoutedEventArgs) Handles BtnSave.Click
        Try
            ' Convert.ToInt32 throws on empty, non-numeric or out-of-range text. It runs first, so
            ' then nothing reaches AppConfig or Application.Settings.
            Dim port As Integer = Convert.ToInt32(txtTcpPort.Text)
            'Save Data Path
            AppConfig.AppMode = CType(cmbMode.SelectedValue, ApplicationMode)
            AppConfig.DataPath = txtDataPath.Text
            AppConfig.TcpHost = txtTcpHost.Text
            AppConfig.TcpPort = port
            AppConfig.AvatarWidth = CType(cmbAvatarSize.SelectedValue, Integer)
            AppConfig.AvatarQuality = CInt(sldAvatarQuality.Value)
            AppConfig.StatementFooterText = txtStatementFooter.Text

            Application.Settings.AppMode = AppConfig.AppMode
            Application.Settings.DataPath = AppConfig.DataPath
            Application.Settings.TcpHost = AppConfig.TcpHost
            Application.Settings.TcpPort = AppConfig.TcpPort
            Application.Settings.AvatarWidth = AppConfig.AvatarWidth
            Application.Settings.AvatarQuality = AppConfig.AvatarQuality
            Application.Settings.StatementFooterText = AppConfig.StatementFooterText

            'Save font
            If Not (cmbFonts.SelectedValue Is Nothing) Then
                AppConfig.FontName = cmbFonts.SelectedValue.ToString
                Application.Settings.FontName = AppConfig.FontName
            End If

            If Not (cmbScale.SelectedValue Is Nothing) Then
                AppConfig.FontScale = CType(cmbScale.SelectedValue, Double)
                Application.Settings.FontScale = AppConfig.FontScale
            End If
            Application.Settings.Save()

            MessageBox.Show("ذخیره تنظیمات با موفقیت انجام شد", "", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            Logger.Log("SaveSettings Error : ", ex)
            MessageBox.Show("ذخیره تنظیمات با خطا مواجه شد", "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the MessageBoxEx variants one after another: four icons with OK, one with detail text,
    ''' and one YesNo question.
    ''' </summary>
    Private Sub BtnMessageBox_Click(sender As Object, e As RoutedEventArgs)
        MessageBoxEx.ShowDialogEx("عملیات با موفقیت انجام شد", "اطلاع", MessageBoxImage.Information, "", MessageBoxButton.OK)
        MessageBoxEx.ShowDialogEx("عملیات با موفقیت انجام شد", "اطلاع", MessageBoxImage.Error, "", MessageBoxButton.OK)
        MessageBoxEx.ShowDialogEx("عملیات با موفقیت انجام شد", "اطلاع", MessageBoxImage.Warning, "", MessageBoxButton.OK)
        MessageBoxEx.ShowDialogEx("عملیات با موفقیت انجام شد", "اطلاع", MessageBoxImage.Question, "", MessageBoxButton.OK)
        MessageBoxEx.ShowDialogEx("خطا در بارگذاری داده‌ها", "خطا", MessageBoxImage.Error, "جزئیات بیشتر", MessageBoxButton.OK)
        MessageBoxEx.ShowDialogEx("آیا مطمئن هستید می‌خواهید حذف کنید؟", "تایید", MessageBoxImage.Question, "", MessageBoxButton.YesNo)


    End Sub

    ''' <summary>
    ''' Recursively renders an object as text. A collection (strings excluded) prints as an "Array("
    ''' block with each item indented 4 more spaces. Any other object prints its type name and every
    ''' public property. Null and DBNull print as NULL, and a property whose getter throws prints
    ''' ERROR. For example, a list of two objects at indent 0 yields "Array(", then for each item an
    ''' "[item] =&gt;" line followed by the object's block at indent 4, and finally ")".
    ''' </summary>
    Public Function PrintR(obj As Object, Optional indent As Integer = 0) As String
        If obj Is Nothing Then Return "NULL"

        Dim sb As New StringBuilder()
        Dim space As New String(" "c, indent)

        ' اگر یک آرایه یا لیست است
        If TypeOf obj Is System.Collections.IEnumerable AndAlso Not (TypeOf obj Is String) Then
            sb.AppendLine(space & "Array(")
            For Each item In CType(obj, System.Collections.IEnumerable)
                sb.AppendLine(space & "  [item] => ")
                sb.Append(PrintR(item, indent + 4))
            Next
            sb.AppendLine(space & ")")
        Else
            Dim type = obj.GetType()
            sb.AppendLine(space & type.Name & " {")
            For Each prop In type.GetProperties()
                Try
                    Dim value = prop.GetValue(obj, Nothing)
                    If TypeOf value Is System.Collections.IEnumerable AndAlso Not (TypeOf value Is String) Then
                        ' تو در تو
                        sb.AppendLine(space & "  " & prop.Name & " => ")
                        sb.Append(PrintR(value, indent + 4))
                    Else
                        sb.AppendLine(space & "  " & prop.Name & " => " & If(value Is Nothing OrElse value Is DBNull.Value, "NULL", value.ToString()))
                    End If
                Catch
                    sb.AppendLine(space & "  " & prop.Name & " => ERROR")
                End Try
            Next
            sb.AppendLine(space & "}")
        End If

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' A flatter dump: one line per property with no indentation. Each collection element is dumped
    ''' recursively and placed after a "  - " prefix.
    ''' </summary>
    Public Function DumpObject(obj As Object) As String
        If obj Is Nothing Then Return "NULL"

        Dim sb As New System.Text.StringBuilder()
        Dim type = obj.GetType()

        sb.AppendLine("Type: " & type.Name)
        sb.AppendLine("------")

        For Each prop In type.GetProperties()
            Try
                Dim value = prop.GetValue(obj, Nothing)
                If TypeOf value Is System.Collections.IEnumerable AndAlso Not (TypeOf value Is String) Then
                    sb.AppendLine(prop.Name & " : [Collection]")
                    For Each item In CType(value, System.Collections.IEnumerable)
                        sb.AppendLine("  - " & DumpObject(item))
                    Next
                Else
                    sb.AppendLine(prop.Name & " : " & If(value Is Nothing OrElse value Is System.DBNull.Value, "NULL", value.ToString()))
                End If
            Catch ex As Exception
                sb.AppendLine(prop.Name & " : ERROR")
            End Try
        Next

        Return sb.ToString()
    End Function


    ''' <summary>
    ''' Each diagnostic button clears txtResult and fills it with PrintR of a CoreData call.
    ''' Exceptions from CoreData are not caught here.
    ''' </summary>
    Private Sub BtnGetLicenseStats_Click(sender As Object, e As RoutedEventArgs)
        txtResult.Text = ""
        txtResult.Text = PrintR(CoreData.GetLicenseStatistics())

    End Sub

    Private Sub BtnGetCase_Click(sender As Object, e As RoutedEventArgs)
        txtResult.Text = ""
        txtResult.Text = PrintR(CoreData.GetCase(1903))
    End Sub

    Private Sub BtnGetJobs_Click(sender As Object, e As RoutedEventArgs)
        txtResult.Text = ""
        txtResult.Text = PrintR(CoreData.GetJobs())
    End Sub

    Private Sub BtnSearchCase_Click(sender As Object, e As RoutedEventArgs)
        txtResult.Text = ""
        txtResult.Text = PrintR(CoreData.SearchCases("شادی"))
    End Sub

    ''' <summary>
    ''' The font is applied immediately but kept only in AppConfig; BtnSave_Click is what persists
    ''' it to Application.Settings.
    ''' </summary>
    Private Sub cmbFonts_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbFonts.SelectionChanged
        If (cmbFonts.SelectedValue Is Nothing) Then Return
        AppConfig.FontName = cmbFonts.SelectedValue.ToString
        FontManager.ApplyFont(AppConfig.FontName)
    End Sub

    ''' <summary>
    ''' The selected value must be a Double for CType to succeed; the scale is applied live and, as
    ''' with the font, saved only by Save.
    ''' </summary>
    Private Sub cmbScale_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbScale.SelectionChanged
        If (cmbScale.SelectedValue Is Nothing) Then Return
        AppConfig.FontScale = CType(cmbScale.SelectedValue, Double)
        FontManager.ApplyFontScale(AppConfig.FontScale)
    End Sub

    ''' <summary>
    ''' Shows a success or failure message according to the Boolean returned by ResetOleDbProvider.
    ''' </summary>
    Private Sub btnResetOleDbProvider_Click(sender As Object, e As RoutedEventArgs) Handles btnResetOleDbProvider.Click
        If DatabaseManager.ResetOleDbProvider() Then
            MessageBox.Show("ارتباط پایگاه داده بازیابی شد", "", MessageBoxButton.OK, MessageBoxImage.Information)
        Else
            MessageBox.Show("بازیابی ارتباط موفق نبود", "", MessageBoxButton.OK, MessageBoxImage.Error)
        End If

    End Sub
End Class
