' A user control for scanning or loading an image, previewing it in imgBase and saving it as a
' resized JPEG. Scale and quality sliders write their values into AppConfig, and the save handler
' reads them from there. A folder choice is written to both AppConfig and Application.Settings at
' once. Slider values reach Application.Settings only after a successful save. The _isInitializing
' flag stops the slider handlers from writing back to AppConfig while ScanView_Loaded fills the
' controls from it.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports Microsoft.Win32

Partial Public Class ScanView
    Inherits UserControl

    ''' <summary>
    ''' Starts True, so any slider ValueChanged raised before Loaded finishes (including during
    ''' InitializeComponent) is ignored.
    ''' </summary>
    Private _isInitializing As Boolean = True

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub ScanView_Loaded(sender As Object, e As RoutedEventArgs)
        _isInitializing = True
        sldScale.Value = AppConfig.ScanScale
        sldQuality.Value = AppConfig.ScanQuality
        txtScaleValue.Text = AppConfig.ScanScale.ToString()
        txtQualityValue.Text = AppConfig.ScanQuality.ToString()

        ' A blank or whitespace-only path falls back to the Desktop for display only;
        ' AppConfig.ScanPath is left unchanged.
        Dim path As String = AppConfig.ScanPath
        If String.IsNullOrEmpty(path) OrElse path.Trim() = "" Then
            path = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        End If
        txtScanPath.Text = path

        _isInitializing = False
    End Sub

    Private Sub btnSelectFolder_Click(sender As Object, e As RoutedEventArgs) Handles btnSelectFolder.Click
        Using dialog As New System.Windows.Forms.FolderBrowserDialog()
            dialog.Description = "انتخاب پوشه ذخیره تصاویر"
            dialog.ShowNewFolderButton = True

            ' The current text preselects the dialog folder only when it names an existing
            ' directory; otherwise the dialog opens at its default.
            If Not String.IsNullOrEmpty(txtScanPath.Text) AndAlso IO.Directory.Exists(txtScanPath.Text.Trim()) Then
                dialog.SelectedPath = txtScanPath.Text.Trim()
            End If

            If dialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                txtScanPath.Text = dialog.SelectedPath
                AppConfig.ScanPath = txtScanPath.Text

                Application.Settings.ScanPath = AppConfig.ScanPath
                Application.Settings.Save()
            End If
        End Using
    End Sub

    Private Sub btnScan_Click(sender As Object, e As RoutedEventArgs) Handles btnScan.Click
        Dim tempPath As String = Nothing
        Try
            ' If the control is not hosted in a window, FromVisual yields Nothing and reading
            ' Handle throws, which the Catch below reports.
            Dim handle As IntPtr = DirectCast(PresentationSource.FromVisual(Me), System.Windows.Interop.HwndSource).Handle
            ' A GUID file name in the temp folder keeps repeated scans from colliding.
            tempPath = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".jpg")

            Dim scanResult = ModScan.ScanToFile(handle, tempPath)
            ' Any nonzero result is treated as failure. The Finally block still runs on this early
            ' exit and removes any partial file.
            If scanResult <> 0 Then
                MessageBox.Show("اسکن انجام نشد", "", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
            End If

            Dim imageData As Byte() = IO.File.ReadAllBytes(tempPath)
            Dim bmp As New BitmapImage()
            Using ms As New IO.MemoryStream(imageData)
                bmp.BeginInit()
                bmp.StreamSource = ms
                ' OnLoad decodes the whole stream during EndInit, so the MemoryStream can be
                ' disposed right after.
                bmp.CacheOption = BitmapCacheOption.OnLoad
                bmp.EndInit()
            End Using
            imgBase.Source = bmp

        Catch ex As Exception
            Logger.Log(ex)
            MessageBox.Show("عملیات اسکن با خطا مواجه شد", "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            ' Cleanup runs on success, failure and early exit alike. A failed delete is swallowed
            ' so it cannot hide the scan result or error.
            If Not String.IsNullOrEmpty(tempPath) AndAlso IO.File.Exists(tempPath) Then
                Try
                    IO.File.Delete(tempPath)
                Catch
                End Try
            End If
        End Try
    End Sub

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click
        Try
            Dim source = TryCast(imgBase.Source, BitmapSource)
            If source Is Nothing Then
                MessageBox.Show("تصویری برای ذخیره وجود ندارد", "خطا", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
            End If
            ' The displayed bitmap is first encoded at full quality to get bytes for ImageService.
            ' The configured quality is applied only in the resize step.
            Dim encoder As New JpegBitmapEncoder()
            encoder.QualityLevel = 100
            encoder.Frames.Add(BitmapFrame.Create(source))
            Dim originalBytes As Byte()
            Using ms As New MemoryStream()
                encoder.Save(ms)
                originalBytes = ms.ToArray()
            End Using
            Dim orgWidth As Integer = source.PixelWidth

            ' The width comes from the scale slider, e.g. a 2480 px image at 50 gives 0.5 and a
            ' new width of 1240.
            Dim scaleFactor As Double = sldScale.Value / 100.0
            Dim newWidth As Integer = CInt(orgWidth * scaleFactor)
            Dim imgService As New ImageService()
            Dim compressedBytes As Byte() =
                imgService.Resize(originalBytes, newWidth, 0, AppConfig.ScanQuality)
            Dim prefix As String = "Scan"
            Dim timestamp As String = DateTime.Now.ToString("yyyyMMdd_HHmmss")
            Dim fileName As String = prefix & "_" & timestamp & ".jpg"
            Dim dlg As New Microsoft.Win32.SaveFileDialog()
            dlg.Filter = "JPEG Image|*.jpg"
            dlg.FileName = fileName
            dlg.OverwritePrompt = True

            Dim target As String = txtScanPath.Text
            ' Unlike Loaded, this also falls back to the Desktop when the typed folder does not
            ' exist.
            If String.IsNullOrEmpty(target) OrElse Not IO.Directory.Exists(target) Then
                target = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
            End If

            dlg.InitialDirectory = target
            ' A cancelled dialog exits without writing the file and without saving settings.
            If dlg.ShowDialog() <> True Then Exit Sub

            IO.File.WriteAllBytes(dlg.FileName, compressedBytes)

            ' Settings are written to disk only when scale or quality differ from the stored
            ' values, and only after the image file was written.
            If Application.Settings.ScanScale <> AppConfig.ScanScale _
                OrElse Application.Settings.ScanQuality <> AppConfig.ScanQuality Then
                Application.Settings.ScanScale = AppConfig.ScanScale
                Application.Settings.ScanQuality = AppConfig.ScanQuality
                Application.Settings.Save()
            End If

            MessageBox.Show("تصویر با موفقیت ذخیره شد", "موفق", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            Logger.Log(ex)
            MessageBox.Show("خطا در ذخیره تصویر", "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub sldQuality_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles sldQuality.ValueChanged
        If Not _isInitializing Then
            ' CInt rounds to even, so 24.5 becomes 24 and is then raised to the minimum of 25.
            ' Setting the slider raises ValueChanged again with 25, which passes straight through.
            Dim value As Integer = CInt(sldQuality.Value)
            If value < 25 Then
                value = 25
                sldQuality.Value = value
            End If
            txtQualityValue.Text = value.ToString()
            AppConfig.ScanQuality = value
        End If
    End Sub

    Private Sub sldScale_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles sldScale.ValueChanged
        If Not _isInitializing Then
            ' Same 25 minimum as the quality slider; the clamped value is what AppConfig.ScanScale
            ' receives.
            Dim value As Integer = CInt(sldScale.Value)
            If value < 25 Then
                value = 25
                sldScale.Value = value
            End If
            txtScaleValue.Text = value.ToString()
            AppConfig.ScanScale = value
        End If
    End Sub

    Private Sub btnSelectFile_Click(sender As Object, e As RoutedEventArgs) Handles btnSelectFile.Click
        Try
            Dim dlg As New OpenFileDialog()
            dlg.Filter = "Image Files|*.jpg;*.jpeg;*.png;*.bmp"
            dlg.Title = "انتخاب تصویر"

            If dlg.ShowDialog() <> True Then Exit Sub
            ' Reading all bytes first and decoding with OnLoad means the chosen file is not held
            ' open after loading.
            Dim imageData As Byte() = IO.File.ReadAllBytes(dlg.FileName)
            Dim bmp As New BitmapImage()
            Using ms As New IO.MemoryStream(imageData)
                bmp.BeginInit()
                bmp.StreamSource = ms
                bmp.CacheOption = BitmapCacheOption.OnLoad
                bmp.EndInit()
            End Using

            imgBase.Source = bmp
        Catch ex As Exception
            Logger.Log(ex)
            MessageBox.Show("خطا در بارگذاری تصویر", "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub btnNew_Click(sender As Object, e As RoutedEventArgs) Handles btnNew.Click
        ' With no source, a later save shows the nothing-to-save message instead of writing a
        ' file.
        imgBase.Source = Nothing
    End Sub
End Class
