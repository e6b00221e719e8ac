' Attaches a context menu to a WPF shape and paints a per-record JPEG image into the shape's Fill.
' The image path is built from the folder, the name returned by the getFileName callback, and
' ".jpg". An empty name blocks scanning, selecting and deleting. Loading reads the stored file on
' a thread-pool thread and applies the result through the shape's dispatcher. Scanning or picking
' a file resizes the bytes, shows them at once and writes them back in the background.
' _avatarBytes holds the image last applied, and _loadVersion lets newer loads or picks discard
' older load results.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes

Public Class AvatarControl

    Private _menu As ContextMenu
    ''' <summary>
    ''' Bytes of the image last applied, either loaded or already resized; Nothing or empty counts
    ''' as no image and disables Save As and Delete in ShowMenu.
    ''' </summary>
    Private _avatarBytes As Byte()
    ''' <summary>
    ''' Incremented by every load and every SetAvatar; a background load applies its result only if
    ''' this still equals the value it captured.
    ''' </summary>
    Private _loadVersion As Integer

    Private ReadOnly _shape As Shape
    Private ReadOnly _folder As String
    ''' <summary>
    ''' Invoked on each action rather than cached, so every operation uses whatever name the
    ''' callback returns at that moment; null or empty means no target.
    ''' </summary>
    Private ReadOnly _getFileName As Func(Of String)

    Private _mnuScan As MenuItem
    Private _mnuSelect As MenuItem
    Private _mnuSave As MenuItem
    Private _mnuDelete As MenuItem

    Public Sub New(target As Shape, folder As String, getFileName As Func(Of String))
        _shape = target
        _folder = folder
        _getFileName = getFileName
        CreateMenu()
    End Sub

    Private Sub CreateMenu()
        _menu = New ContextMenu
        _mnuScan = New MenuItem With {.Header = "اسکن تصویر"}
        _mnuSelect = New MenuItem With {.Header = "انتخاب تصویر"}
        _mnuSave = New MenuItem With {.Header = "ذخیره با عنوان"}
        _mnuDelete = New MenuItem With {.Header = "حذف تصویر"}
        _menu.Items.Add(_mnuScan)
        _menu.Items.Add(_mnuSelect)
        _menu.Items.Add(New Controls.Separator)
        _menu.Items.Add(_mnuSave)
        _menu.Items.Add(_mnuDelete)
        AddHandler _mnuScan.Click, AddressOf ScanAvatar
        AddHandler _mnuSelect.Click, AddressOf SelectAvatar
        AddHandler _mnuSave.Click, AddressOf SaveAvatarAs
        AddHandler _mnuDelete.Click, AddressOf DeleteAvatar
        ' Assigning the menu here also lets WPF open it on right-click; in that path the items
        ' keep whatever enabling the last ShowMenu call set, and all items start enabled.
        _shape.ContextMenu = _menu
    End Sub

    Public Sub ShowMenu()
        ' Example: with an empty name and loaded bytes, Scan, Select and Delete are disabled while
        ' Save As stays enabled, because Save As is decided from the bytes alone.
        Dim hasFile As Boolean = Not String.IsNullOrEmpty(_getFileName())
        Dim hasAvatar As Boolean = _avatarBytes IsNot Nothing AndAlso _avatarBytes.Length > 0
        _mnuScan.IsEnabled = hasFile
        _mnuSelect.IsEnabled = hasFile
        _mnuDelete.IsEnabled = If(Not hasFile, False, hasAvatar)
        _mnuSave.IsEnabled = _avatarBytes IsNot Nothing AndAlso _avatarBytes.Length > 0
        ' Opened in code below the shape rather than at the mouse position.
        _menu.PlacementTarget = _shape
        _menu.Placement = Primitives.PlacementMode.Bottom
        _menu.IsOpen = True
    End Sub

    ''' <summary>
    ''' With no name, neither Fill nor _avatarBytes is changed, so whatever was shown before stays.
    ''' </summary>
    Public Sub Load()
        LoadAvatar()
    End Sub

    Private Sub LoadAvatar()
        Dim fileName As String = _getFileName()
        If String.IsNullOrEmpty(fileName) Then Exit Sub
        ' A later load or a picked photo raises the version, so this load's late result is dropped.
        _loadVersion += 1
        Dim version As Integer = _loadVersion
        ' run in a thread
        System.Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                   Try
                                                       ' Blocking read kept off the UI thread; the path is
                                                       ' built the same way DeleteAvatar builds it.
                                                       Dim data As Byte() = CoreData.GetImage(_folder & "\" & fileName & ".jpg", 0, 0, 75L)
                                                       ' Fill and _avatarBytes belong to the UI thread, so
                                                       ' they are set only inside the dispatcher callback.
                                                       ' Example: this load captures version 1, then a
                                                       ' photo is picked and SetAvatar raises it to 2, so
                                                       ' this callback sees 1 <> 2 and leaves the picked
                                                       ' photo in place.
                                                       _shape.Dispatcher.BeginInvoke(Sub()
                                                                                         If version <> _loadVersion Then Exit Sub
                                                                                         _avatarBytes = data
                                                                                         ' A null or empty result is still stored, so the
                                                                                         ' next ShowMenu disables Save As and Delete.
                                                                                         If data IsNot Nothing AndAlso data.Length > 0 Then
                                                                                             ShowAvatar(data)
                                                                                         Else
                                                                                             _shape.Fill = Nothing
                                                                                         End If
                                                                                     End Sub)
                                                   Catch ex As Exception
                                                       Logger.Log("AvatarControl.LoadAvatar Error", ex)
                                                       _shape.Dispatcher.BeginInvoke(Sub()
                                                                                         ' Clears the picture only if no newer load or pick
                                                                                         ' has happened since this load started.
                                                                                         If version = _loadVersion Then _shape.Fill = Nothing
                                                                                     End Sub)
                                                   End Try
                                               End Sub)
    End Sub

    Private Sub ScanAvatar(sender As Object, e As RoutedEventArgs)
        Dim fileName As String = _getFileName()
        If String.IsNullOrEmpty(fileName) Then Exit Sub
        Dim tempFile As String = Nothing
        Try
            ' Returns Nothing when the shape is not connected to a presentation source, for
            ' example before its window is shown.
            Dim source = PresentationSource.FromVisual(_shape)
            If source Is Nothing Then
                MessageBox.Show("امکان دسترسی به پنجره برنامه وجود ندارد.", "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            ' The window handle is passed to the scan call; a non-HwndSource source makes the cast
            ' throw, which the Catch below reports.
            Dim hwnd As IntPtr = CType(source, Interop.HwndSource).Handle
            ' A GUID name keeps repeated scans from colliding, and assigning it before scanning
            ' lets Finally remove the file even when the scan fails.
            tempFile = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".jpg")
            ' Any nonzero return is treated as a failed scan and nothing is changed.
            Dim result As Integer = ModScan.ScanToFile(hwnd, tempFile)
            If result <> 0 Then
                MessageBox.Show("اسکن انجام نشد.", "", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
            End If
            Dim bytes As Byte() = IO.File.ReadAllBytes(tempFile)
            SetAvatar(bytes)
        Catch ex As Exception
            Logger.Log("AvatarControl.ScanAvatar Error", ex)
            MessageBox.Show("عملیات اسکن با خطا مواجه شد.", "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            ' Runs on every exit path, including the early Exit Subs; DeleteTempFile ignores a
            ' Nothing path, which covers the exit before tempFile is set.
            DeleteTempFile(tempFile)
        End Try
    End Sub

    Private Sub SelectAvatar(sender As Object, e As RoutedEventArgs)
        Dim fileName As String = _getFileName()
        If String.IsNullOrEmpty(fileName) Then Exit Sub
        Try
            Dim fileDialog As New Microsoft.Win32.OpenFileDialog
            fileDialog.Title = "انتخاب تصویر"
            fileDialog.Filter = "فایل های تصویری|*.jpg;*.jpeg;*.png;*.bmp"
            fileDialog.Multiselect = False
            ' Cancelling the dialog returns False and leaves the current image untouched.
            If fileDialog.ShowDialog <> True Then Exit Sub
            Dim bytes As Byte() = IO.File.ReadAllBytes(fileDialog.FileName)
            SetAvatar(bytes)
        Catch ex As Exception
            Logger.Log("AvatarControl.SelectAvatar Error", ex)
            MessageBox.Show("انتخاب تصویر با خطا مواجه شد.", "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Order matters: resizing first means a resize exception reaches the caller's Catch before any
    ''' state changes; raising the version drops a pending load; then the resized bytes are stored,
    ''' shown and persisted, so the original file is never kept.
    ''' </summary>
    Private Sub SetAvatar(bytes As Byte())
        Dim data As Byte() = ResizeAvatar(bytes)
        _loadVersion += 1
        _avatarBytes = data
        ShowAvatar(data)
        SaveAvatar(data)
    End Sub

    Private Function ResizeAvatar(bytes As Byte()) As Byte()
        Dim imageService As New ImageService
        ' Width and quality come from AppConfig; this output is what gets shown, held for Save As
        ' and written to the folder.
        Return imageService.Resize(bytes, AppConfig.AvatarWidth, 0, AppConfig.AvatarQuality)
    End Function

    Private Sub ShowAvatar(bytes As Byte())
        If bytes Is Nothing OrElse bytes.Length = 0 Then
            _shape.Fill = Nothing
            Exit Sub
        End If
        Try
            Dim image As New BitmapImage
            Using stream As New MemoryStream(bytes)
                image.BeginInit()
                ' OnLoad decodes the whole image during EndInit, so the Using block can dispose
                ' the stream right after; Freeze makes the bitmap immutable.
                image.CacheOption = BitmapCacheOption.OnLoad
                image.StreamSource = stream
                image.EndInit()
                image.Freeze()
            End Using
            Dim brush As New ImageBrush(image)
            brush.Stretch = Stretch.Uniform
            brush.AlignmentX = AlignmentX.Center
            brush.AlignmentY = AlignmentY.Top
            ' The relative transform scales the brush 1.22 times horizontally and 1.15 times
            ' vertically around the point at half width and one tenth height. Example: the left
            ' edge moves to 0.5 - 0.5 * 1.22 = -0.11, so the image overflows the shape and is
            ' cropped while its top centre stays nearly fixed.
            Dim transform As New ScaleTransform(1.22, 1.15, 0.5, 0.1)
            brush.RelativeTransform = transform
            _shape.Fill = brush
        Catch ex As Exception
            Logger.Log("AvatarControl.ShowAvatar Error", ex)
            ' A decode failure empties the Fill; _avatarBytes is not touched here.
            _shape.Fill = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' The name is read and captured before queuing, so the write targets the record current at
    ''' pick time even if the callback changes later.
    ''' </summary>
    Private Sub SaveAvatar(bytes As Byte())
        Dim fileName As String = _getFileName()
        If String.IsNullOrEmpty(fileName) Then Exit Sub
        If bytes Is Nothing OrElse bytes.Length = 0 Then Exit Sub
        System.Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                   Try
                                                       CoreData.SaveFile(_folder, fileName & ".jpg", bytes, True)
                                                   Catch ex As Exception
                                                       Logger.Log("CaseView.SaveAvatar Error", ex)
                                                       ' The error message is marshalled to the shape's
                                                       ' dispatcher so it appears on the UI thread.
                                                       _shape.Dispatcher.BeginInvoke(Sub()
                                                                                         MessageBox.Show("ذخیره تصویر با خطا مواجه شد.", "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
                                                                                     End Sub)
                                                   End Try
                                               End Sub)
    End Sub

    ''' <summary>
    ''' Writes the held bytes unchanged, so the export matches what was loaded or what SetAvatar
    ''' produced after resizing.
    ''' </summary>
    Private Sub SaveAvatarAs(sender As Object, e As RoutedEventArgs)
        Dim fileName As String = _getFileName()
        If String.IsNullOrEmpty(fileName) Then Exit Sub
        Try
            If _avatarBytes Is Nothing OrElse _avatarBytes.Length = 0 Then
                MessageBox.Show("تصویری برای ذخیره وجود ندارد", "", MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If
            Dim dialog As New Microsoft.Win32.SaveFileDialog
            dialog.Title = "ذخیره تصویر"
            dialog.FileName = If(String.IsNullOrEmpty(fileName), "Avatar.jpg", fileName & ".jpg")
            dialog.Filter = "تصاویر JPEG|*.jpg|همه فایل ها|*.*"
            dialog.DefaultExt = ".jpg"
            ' With DefaultExt, a typed name without an extension gets .jpg appended.
            dialog.AddExtension = True
            If dialog.ShowDialog <> True Then Exit Sub
            IO.File.WriteAllBytes(dialog.FileName, _avatarBytes)
            MessageBox.Show("تصویر با موفقیت ذخیره شد", "", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            Logger.Log("CaseView.SaveAvatarAs Error", ex)
            MessageBox.Show("ذخیره تصویر با خطا مواجه شد", "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Asks for confirmation first; only a True result from DeleteFile clears the bytes and the
    ''' Fill, so a failed delete leaves the image shown and the menu state as it was.
    ''' </summary>
    Private Sub DeleteAvatar(sender As Object, e As RoutedEventArgs)
        Dim fileName As String = _getFileName()
        If String.IsNullOrEmpty(fileName) Then Exit Sub
        If MessageBox.Show("آیا از حذف تصویر مطمئن هستید؟", "حذف تصویر", MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes Then
            Exit Sub
        End If
        Try
            Dim deleted As Boolean = CoreData.DeleteFile(_folder & "\" & fileName & ".jpg")
            If deleted Then
                _avatarBytes = Nothing
                _shape.Fill = Nothing
            Else
                MessageBox.Show("حذف تصویر انجام نشد.", "", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If
        Catch ex As Exception
            Logger.Log("AvatarControl.DeleteAvatar Error", ex)
            MessageBox.Show("حذف تصویر با خطا مواجه شد.", "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Errors are logged and swallowed so an exception in ScanAvatar's Finally cannot escape the
    ''' click handler or hide the scan's own outcome.
    ''' </summary>
    Private Sub DeleteTempFile(tempFile As String)
        If String.IsNullOrEmpty(tempFile) Then Exit Sub
        Try
            If IO.File.Exists(tempFile) Then IO.File.Delete(tempFile)
        Catch ex As Exception
            Logger.Log("CaseView.DeleteTempFile Error", ex)
        End Try
    End Sub

End Class
