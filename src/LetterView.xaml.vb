' Edits one letter record: loads it on a worker thread, checks and saves it, manages the image and
' PDF files attached to it in a gallery, and fills Word templates so the letter can be viewed or
' printed. Each slow CoreData call runs on the thread pool and sends its result back through
' Dispatcher.BeginInvoke, so controls are only touched on the UI thread. _LetterId is the shared
' gate: until the constructor gets an id or a save returns one, the code refuses or skips
' attaching, scanning, Word output, printing and the attachment tab load. LoadLetterFiles rebuilds
' the gallery by clearing it, posting one card per file and then posting a fresh upload tile.
' LetterData, filled by LoadLetter or btnSave_Click, is the record that LetterSendToWord writes
' into the document.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports System.IO

Public Class LetterView

    '-- Fields --
    Private _LetterId As Integer?
    ''' <summary>
    ''' Id of the letter this view was opened for. LoadLetter's UI callback compares its own id with
    ''' this value and drops its result when they differ. Only the constructor sets it, so for a
    ''' letter created in this view it keeps its default of zero.
    ''' </summary>
    Private _currentLetterId As Integer
    ''' <summary>
    ''' Makes the attachment tab load the gallery at most once per view. Later refreshes come from
    ''' the upload and scan paths, which call LoadLetterFiles directly.
    ''' </summary>
    Private _letterFilesLoaded As Boolean = False
    ''' <summary>
    ''' Word template file name. It comes from the loaded letter and is sent back on save.
    ''' LetterSendToWord uses a5.doc when it is empty and picks its bookmark set from this value.
    ''' </summary>
    Private _template As String
    ''' <summary>
    ''' Picture name from the loaded letter, saved back unchanged. When the picture toggle is on,
    ''' LetterSendToWord fetches the file under pics with this name plus ".jpg".
    ''' </summary>
    Private _picName As String
    ''' <summary>
    ''' The upload tile now in the gallery. AddUploadButton replaces it with a new tile on each
    ''' call, and AddLetterFile disables and dims whatever tile this holds while an upload runs.
    ''' </summary>
    Private _uploadButton As Border
    ''' <summary>
    ''' Last loaded or saved letter. LoadLetter fills it on a worker thread, btnSave_Click rebuilds
    ''' it from the form, and LetterSendToWord reads the case id, registry number, date,
    ''' correspondent, subject and text from it.
    ''' </summary>
    Private LetterData As LetterDto

    '-- property --
    Public Property LetterTemplate() As String
        Get
            ' Reads the same field that LoadLetter fills and btnSave_Click sends, so a value set
            ' through this property reaches the next save and the next Word output.
            Return _template
        End Get
        Set(ByVal value As String)
            _template = value
        End Set
    End Property
    Public Property PicName() As String
        Get
            ' Same backing field that LoadLetter fills and LetterSendToWord uses to find the
            ' letter picture.
            Return _picName
        End Get
        Set(ByVal value As String)
            _picName = value
        End Set
    End Property

    '-- Constructor --
    Public Sub New(Optional ByVal LetterId As Integer? = Nothing)

        InitializeComponent()

        '-- fill combo lists  --
        cmbLetterType.ItemsSource = ComboSources.GetLetterType()
        ' Both combos are filled before any letter data arrives, so the type value and
        ' correspondent text set later can match the loaded items.
        cmbCorrespondent.ItemsSource = ComboSources.GetCorrespondent()
        ' Adds the upload tile at once, so a new letter shows it even though its gallery is never
        ' loaded. A later LoadLetterFiles clears this tile and posts a replacement at the end.
        AddUploadButton()

        ' An id means an existing letter: it is loaded in the background and its registry fields
        ' become editable. Without an id, defaults are set later through the dispatcher.
        If LetterId IsNot Nothing Then
            _LetterId = LetterId
            _currentLetterId = LetterId
            ' Returns at once. The fields fill in only when the worker posts its result back, so
            ' code that runs right after the constructor still sees an empty form.
            LoadLetter(LetterId)
            txtRegistryNumber.IsReadOnly = False
            txtRegistryDate.IsReadOnly = False
        Else
            ' Input priority runs after the dispatcher's pending Loaded and Render work. By then
            ' the view is realized when the correspondent combo takes focus and the defaults are
            ' written.
            Me.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Input,
                                    Sub()
                                        ' A new letter defaults to type "S", and its letter date
                                        ' and registry date both start with the server's current
                                        ' date string.
                                        cmbLetterType.SelectedValue = "S"
                                        cmbCorrespondent.Focus()
                                        lblLetterDate.Text = ServerClock.TodayShamsi()
                                        txtRegistryDate.Text = ServerClock.TodayShamsi()
                                    End Sub)
        End If

    End Sub

    '-- Load letter info --
    Private Sub LoadLetter(ByVal LetterId As Integer)

        ' Runs the fetch off the UI thread. The outer Try catches a failure of GetLetter itself.
        ' The inner Try in the posted callback catches a failure while filling controls. Each
        ' shows its own message.
        ThreadPool.QueueUserWorkItem(
            Sub()
                Try
                    ' Written on the worker thread and read by the posted callback.
                    ' LetterSendToWord and btnSave_Click later read or replace this same field.
                    LetterData = CoreData.GetLetter(LetterId)

                    ' The closure captures LetterId, so the check below compares the id this load
                    ' was started for with the view's current id.
                    Me.Dispatcher.BeginInvoke(
                        Sub()

                            ' ⚠️ Check if this Load is still relevant
                            If LetterId <> _currentLetterId Then Return

                            Try
                                ' A letter that is not found leaves the form as it was and shows
                                ' no message.
                                If LetterData Is Nothing Then Exit Try

                                ' Selects the combo item whose value equals the stored type. An
                                ' unknown type leaves nothing selected, and btnSave_Click would
                                ' then report the type as missing.
                                cmbLetterType.SelectedValue = LetterData.LetterType

                                lblLetterId.Text = LetterData.LetterId.ToString()
                                lblLetterDate.Text = LetterData.LetterDate
                                ' CaseId goes through ToString. An empty nullable gives an empty
                                ' string, so the box is blank, not zero.
                                txtCaseId.Text = LetterData.CaseId.ToString()

                                txtRegistryNumber.Text = LetterData.RegistryNumber
                                txtRegistryDate.Text = LetterData.RegistryDate
                                ' Set through Text, not SelectedValue, so a correspondent name
                                ' that is not in the list still shows and is saved as typed.
                                cmbCorrespondent.Text = LetterData.Correspondent
                                txtSubject.Text = LetterData.Subject
                                txtContent.Text = LetterData.Content
                                ' Template and picture name have no controls. They are kept in
                                ' fields so a save returns them unchanged and Word output can use
                                ' them.
                                _template = LetterData.Template
                                _picName = LetterData.PicName

                            Catch ex As Exception
                                ' The code is already on the UI thread here, so this post only
                                ' delays the message until the current callback has finished.
                                Me.Dispatcher.BeginInvoke(
                                    Sub()
                                        MessageBox.Show("اطلاعات نامه به روزرسانی نشد" & vbCrLf & ex.Message,
                                                   "خطا", MessageBoxButton.OK, MessageBoxImage.Hand)
                                    End Sub)
                            End Try
                        End Sub)

                Catch ex As Exception
                    Me.Dispatcher.BeginInvoke(Sub()
                                                  MessageBox.Show("اطلاعات نامه بارگذاری نشد" & vbCrLf & ex.Message,
                                                                   "خطا", MessageBoxButton.OK, MessageBoxImage.Hand)
                                              End Sub)
                End Try
            End Sub)
    End Sub

    '-- Load Letter Files --
    Private Sub LoadLetterFiles(letterId As Integer)

        ' Clearing also removes the upload tile, and the Finally block below posts a new one. Each
        ' card is posted before that, and BeginInvoke runs items of the same priority in order, so
        ' the tile ends up after all cards. For three files there are three card posts and then
        ' the tile post, so the gallery reads file, file, file, +.
        Me.wrapGallery.Children.Clear()

        ThreadPool.QueueUserWorkItem(
            Sub()
                Try
                    ' The extension list asks for images and PDFs only. Any other name that comes
                    ' back matches neither branch in the loop and is skipped.
                    Dim files As List(Of String) = CoreData.GetFiles("docs", letterId, ".jpg,.jpeg,.png,.bmp,.pdf")
                    ' A Nothing list ends the load here; Finally still posts the upload tile.
                    If files Is Nothing Then Exit Sub

                    For Each file In files

                        ' Lowercased for the comparison, so "SCAN.JPG" matches ".jpg" even though
                        ' AddLetterFile keeps the extension's original case when it stores a file.
                        Dim ext As String = System.IO.Path.GetExtension(file).ToLower()

                        If ext = ".jpg" OrElse ext = ".jpeg" OrElse
                            ext = ".png" OrElse ext = ".bmp" Then
                            ' --- IMAGE FILE ---
                            Try
                                Dim imageData As Byte()
                                ' Called with different arguments from the GetImage call in
                                ' ShowFullImage. A missing or empty result skips the file, with no
                                ' card and no message.
                                imageData = CoreData.GetImage(file, 0, 100, 50)
                                If imageData Is Nothing OrElse imageData.Length = 0 Then Continue For
                                Me.Dispatcher.BeginInvoke(
                                Sub()
                                    ' imageData is declared inside the loop body, so each posted
                                    ' callback keeps its own bytes and file name, not the last
                                    ' iteration's.
                                    AddImageToGallery(imageData, file)
                                End Sub)
                            Catch ex As Exception
                                ' This Try sits inside the loop, so one failing image shows a
                                ' message and the loop moves on to the next file.
                                Me.Dispatcher.BeginInvoke(Sub()
                                                              MessageBox.Show("پیوست های نامه بارگذاری نشد" & vbCrLf & ex.Message,
                                                                              "خطا", MessageBoxButton.OK, MessageBoxImage.Hand)
                                                          End Sub)
                            End Try
                        ElseIf ext = ".pdf" Then
                            ' --- PDF FILE → show PDF icon image ---
                            Dim pdfIcon As Byte()
                            ' PDFs get no preview. The same packaged icon bytes are read for each
                            ' PDF, and the card keeps the real file name, so opening it fetches
                            ' the PDF itself.
                            Dim pdfStream = Application.GetResourceStream(
                                        New Uri("pack://application:,,,/Icons/pdf-64.png"))
                            ' If the icon resource is missing, the PDF gets no card.
                            If pdfStream IsNot Nothing Then
                                ReDim pdfIcon(pdfStream.Stream.Length - 1)
                                pdfStream.Stream.Read(pdfIcon, 0, pdfIcon.Length)
                                pdfStream.Stream.Dispose()
                                Me.Dispatcher.BeginInvoke(
                                Sub()
                                    ' Only the PDF path checks IsLoaded, so no PDF card is added
                                    ' to a view that has been unloaded by the time the callback
                                    ' runs.
                                    If Me.IsLoaded Then
                                        AddImageToGallery(pdfIcon, file)
                                    End If
                                End Sub)
                            End If
                        End If
                    Next

                Catch ex As Exception
                    ' A failure in GetFiles, or in the PDF branch, which has no Try of its own,
                    ' ends the whole loop. Cards already posted stay in the gallery.
                    Me.Dispatcher.BeginInvoke(Sub()
                                                  MessageBox.Show("پیوست های نامه بارگذاری نشد" & vbCrLf & ex.Message,
                                                                  "خطا", MessageBoxButton.OK, MessageBoxImage.Hand)
                                              End Sub)
                Finally
                    ' Add "+" button after all items are added
                    Me.Dispatcher.BeginInvoke(
Sub()
    AddUploadButton()
End Sub)
                End Try
            End Sub)
    End Sub

    '-- Add Image --
    Private Sub AddRemovableImageToGallery(ByVal imageData As Byte(), ByVal file As String)
        ' Extract filename from full path
        Dim fileName As String = System.IO.Path.GetFileName(file)

        ' Builds a thumbnail card 160 wide with an X button that deletes the file after
        ' confirmation, in place of the options menu that AddImageToGallery uses. The card is
        ' added only when the bytes decode to an image.
        Dim border As New Border() With {
            .BorderBrush = Brushes.LightGray,
            .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(6),
            .Margin = New Thickness(6),
            .Background = Brushes.White,
            .Width = 160,
            .Cursor = Cursors.Hand
        }

        ' The StackPanel stacks the fixed 140 by 100 image area above the file name.
        Dim content As New StackPanel() With {.Margin = New Thickness(6)}

        ' Image area with remove button
        Dim imageGrid As New Grid() With {
            .Width = 140,
            .Height = 100,
            .Background = Brushes.LightGray
        }

        ' Nothing here means the bytes did not decode. Then nothing is added to the gallery and no
        ' message appears.
        Dim img = ImageExtensions.ToBitmapImage(imageData, 0, 0)

        If img IsNot Nothing Then
            ' Add the image
            Dim image = New System.Windows.Controls.Image() With {
                .Stretch = System.Windows.Media.Stretch.Uniform,
                .HorizontalAlignment = System.Windows.HorizontalAlignment.Center,
                .VerticalAlignment = System.Windows.VerticalAlignment.Center,
                .Source = img,
                .Tag = fileName  ' Store filename in Tag for later use
            }
            ' The handlers below read the captured fileName, not this Tag.
            imageGrid.Children.Add(image)

            ' --- Remove Button (X) ---
            Dim removeButton As New System.Windows.Controls.Grid() With {
                .Width = 20,
                .Height = 20,
                .HorizontalAlignment = System.Windows.HorizontalAlignment.Right,
                .VerticalAlignment = System.Windows.VerticalAlignment.Top,
                .Margin = New Thickness(0, 4, 4, 0),
                .Cursor = Cursors.Hand,
                .Opacity = 0.75,
                .ToolTip = "حذف فایل"
            }

            ' X icon
            Dim removeIcon As New System.Windows.Shapes.Path() With {
                .Width = 16,
                .Height = 16,
                .Data = CType(Me.FindResource("IconRemove"), System.Windows.Media.Geometry),
                .Fill = New SolidColorBrush(System.Windows.Media.Color.FromRgb(120, 120, 120)),
                .Stretch = System.Windows.Media.Stretch.Uniform,
                .HorizontalAlignment = System.Windows.HorizontalAlignment.Center,
                .VerticalAlignment = System.Windows.VerticalAlignment.Center
            }
            ' The remove button is a Grid holding a Path drawn from the view's IconRemove
            ' geometry. FindResource throws if that key is missing.
            removeButton.Children.Add(removeIcon)

            ' Hover: red-ish background on remove button
            AddHandler removeButton.MouseEnter, Sub(s, e)
                                                    ' On hover the button becomes fully opaque and the
                                                    ' icon turns red. Leaving restores 0.75 opacity and
                                                    ' grey.
                                                    removeButton.Opacity = 1
                                                    removeIcon.Fill = New SolidColorBrush(System.Windows.Media.Color.FromRgb(170, 60, 60))
                                                End Sub
            AddHandler removeButton.MouseLeave, Sub(s, e)
                                                    removeButton.Opacity = 0.75
                                                    removeIcon.Fill = New SolidColorBrush(System.Windows.Media.Color.FromRgb(120, 120, 120))
                                                End Sub

            ' Click to remove (with stopPropagation to avoid opening full view)
            AddHandler removeButton.MouseLeftButtonUp, Sub(s, e)
                                                           e.Handled = True
                                                           ' The confirmation names the file. Only Yes starts
                                                           ' the delete; No does nothing.
                                                           If MessageBox.Show("آیا می خواهید این فایل را حذف شود؟" & vbCrLf & fileName,
                                                                          "حذف فایل",
                                                                          MessageBoxButton.YesNo,
                                                                          MessageBoxImage.Question) = MessageBoxResult.Yes Then
                                                               ' DeleteFile runs off the UI thread. It gets the
                                                               ' docs folder prefix plus the bare name, since
                                                               ' GetFileName has already removed any path.
                                                               ThreadPool.QueueUserWorkItem(
                                                               Sub()
                                                                   Try
                                                                       Dim result As Boolean =
                                                                       CoreData.DeleteFile("docs\" & fileName)
                                                                       Me.Dispatcher.BeginInvoke(
                                                                           Sub()
                                                                               If result Then
                                                                                   ' The card is removed only when DeleteFile returns
                                                                                   ' True. False leaves it in place without a message;
                                                                                   ' an exception shows one.
                                                                                   wrapGallery.Children.Remove(border)
                                                                               End If
                                                                           End Sub)
                                                                   Catch ex As Exception
                                                                       Me.Dispatcher.BeginInvoke(Sub()
                                                                                                     MessageBox.Show("حذف فایل با شکست مواجه شد" & vbCrLf & ex.Message,
                                                                                                      "خطا", MessageBoxButton.OK, MessageBoxImage.Hand)
                                                                                                 End Sub)
                                                                   End Try
                                                               End Sub)
                                                           End If
                                                       End Sub
            ' Added after the image, so it is drawn above the image in the same Grid cell, at the
            ' top right.
            imageGrid.Children.Add(removeButton)

            ' File name below image
            Dim textBlock As New TextBlock() With {
                .Text = fileName,
                .FontSize = 10,
                .TextAlignment = System.Windows.TextAlignment.Center,
                .TextWrapping = System.Windows.TextWrapping.Wrap,
                .Margin = New Thickness(0, 6, 0, 0),
                .FlowDirection = FlowDirection.LeftToRight
            }

            ' The name below the image is forced to left-to-right flow, so file names and
            ' extensions keep their order whatever flow direction the view uses.
            content.Children.Add(imageGrid)
            content.Children.Add(textBlock)
            border.Child = content

            ' Hover effect
            AddHandler border.MouseEnter, Sub(s, e)
                                              ' Hover only changes the card's border and
                                              ' background colours. The card's size and contents
                                              ' stay as they are.
                                              border.BorderBrush = Brushes.DodgerBlue
                                              border.Background = Brushes.AliceBlue
                                          End Sub
            AddHandler border.MouseLeave, Sub(s, e)
                                              border.BorderBrush = Brushes.LightGray
                                              border.Background = Brushes.White
                                          End Sub

            ' click to view full image
            AddHandler border.MouseLeftButtonUp, Sub(s, e)
                                                     ' A click on the card reaches this handler only when
                                                     ' no inner element has already handled it.
                                                     ShowFullImage(fileName)
                                                 End Sub

            Me.wrapGallery.Children.Add(border)

        End If

    End Sub
    '---------------------------------------------------------------------
    Private Sub AddImageToGallery(ByVal imageData As Byte(), ByVal file As String)
        ' Extract filename from full path
        Dim fileName As String = System.IO.Path.GetFileName(file)

        ' Builds the same card as AddRemovableImageToGallery, but the file actions sit behind an
        ' options button that opens a menu with view, save-as and delete. LoadLetterFiles uses
        ' this builder for both image thumbnails and PDF icons.
        Dim border As New Border() With {
            .BorderBrush = Brushes.LightGray,
            .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(6),
            .Margin = New Thickness(6),
            .Background = Brushes.White,
            .Width = 160,
            .Cursor = Cursors.Hand
        }

        Dim content As New StackPanel() With {.Margin = New Thickness(6)}

        ' Image area
        Dim imageGrid As New Grid() With {
            .Width = 140,
            .Height = 100,
            .Background = System.Windows.Media.Brushes.LightGray
        }

        ' Decoded at its own size. For a PDF these are the packaged icon bytes, not the document.
        Dim img = ImageExtensions.ToBitmapImage(imageData, 0, 0)

        If img IsNot Nothing Then
            '-- Add the image  --
            Dim image = New System.Windows.Controls.Image() With {
                .Stretch = System.Windows.Media.Stretch.Uniform,
                .HorizontalAlignment = System.Windows.HorizontalAlignment.Center,
                .VerticalAlignment = System.Windows.VerticalAlignment.Center,
                .Source = img,
                .Tag = fileName  ' Store filename in Tag for later use
            }
            imageGrid.Children.Add(image)

            ' File name below image
            Dim textBlock As New TextBlock() With {
                .Text = fileName,
                .FontSize = 10,
                .TextAlignment = System.Windows.TextAlignment.Center,
                .TextWrapping = System.Windows.TextWrapping.Wrap,
                .Margin = New Thickness(0, 6, 0, 0),
                .FlowDirection = FlowDirection.LeftToRight
            }

            content.Children.Add(imageGrid)
            content.Children.Add(textBlock)
            border.Child = content

            ' Hover effect
            AddHandler border.MouseEnter, Sub(s, e)
                                              border.BorderBrush = Brushes.DodgerBlue
                                              border.Background = Brushes.AliceBlue
                                          End Sub
            AddHandler border.MouseLeave, Sub(s, e)
                                              border.BorderBrush = Brushes.LightGray
                                              border.Background = Brushes.White
                                          End Sub

            ' click to view full image
            AddHandler border.MouseLeftButtonUp, Sub(s, e)
                                                     ' fileName is the bare name, so ShowFullImage
                                                     ' fetches the stored file again from docs. It does
                                                     ' not reuse the thumbnail bytes.
                                                     ShowFullImage(fileName)
                                                 End Sub

            ' ─── Context menu ────────────────────────────────────────────────
            Dim ctxMenu As New ContextMenu()

            ' The menu is built once per card and opened from code by the options button, not by a
            ' right-click.
            Dim miView As New MenuItem() With {.Header = "مشاهده"}
            Dim miSaveAs As New MenuItem() With {.Header = "ذخیره با نام..."}
            Dim miDelete As New MenuItem() With {.Header = "حذف"}

            ctxMenu.Items.Add(miView)
            ctxMenu.Items.Add(miSaveAs)
            ctxMenu.Items.Add(New Separator())
            ctxMenu.Items.Add(miDelete)
            '-- Options Button with Icon --
            Dim optionsGrid As New Grid() With {
                .Width = 20,
                .Height = 20,
                .Background = Brushes.Transparent,
                .HorizontalAlignment = System.Windows.HorizontalAlignment.Right,
                .VerticalAlignment = System.Windows.VerticalAlignment.Top,
                .Margin = New Thickness(0, 4, 4, 0),
                .Cursor = Cursors.Hand,
                .Opacity = 0.75,
                .ToolTip = "عملیات فایل"
            }

            ' -- Icon --
            Dim optIcon As New System.Windows.Shapes.Path() With {
                .Width = 16,
                .Height = 16,
                .Data = CType(Me.FindResource("IconMoreVert"), System.Windows.Media.Geometry),
                .Fill = New SolidColorBrush(System.Windows.Media.Color.FromRgb(110, 110, 110)),
                .Stretch = System.Windows.Media.Stretch.Uniform,
                .HorizontalAlignment = System.Windows.HorizontalAlignment.Center,
                .VerticalAlignment = System.Windows.VerticalAlignment.Center
            }
            optionsGrid.Children.Add(optIcon)
            ' Placed in the image's Grid cell, so it sits over the top-right corner of the
            ' thumbnail.
            imageGrid.Children.Add(optionsGrid)

            ' -- Hover effect --
            AddHandler optionsGrid.MouseEnter, Sub(s, e)
                                                   ' Hover brightens the options icon to full opacity
                                                   ' in blue. Leaving restores 0.75 and grey.
                                                   optionsGrid.Opacity = 1
                                                   optIcon.Fill = Brushes.DodgerBlue
                                               End Sub
            AddHandler optionsGrid.MouseLeave, Sub(s, e)
                                                   optionsGrid.Opacity = 0.75
                                                   optIcon.Fill = New SolidColorBrush(System.Windows.Media.Color.FromRgb(110, 110, 110))
                                               End Sub

            '-- Click then Show Menu --
            AddHandler optionsGrid.MouseLeftButtonUp, Sub(s, e)
                                                          ' Handled stops the bubbling mouse-up from also
                                                          ' reaching the card's handler and opening the full
                                                          ' view.
                                                          e.Handled = True
                                                          ' The menu belongs to no element, so it is given the
                                                          ' options icon as its placement target before it is
                                                          ' opened from code.
                                                          ctxMenu.PlacementTarget = optionsGrid
                                                          ctxMenu.IsOpen = True

                                                      End Sub

            '--  Event handlers for menu items --
            AddHandler miView.Click, Sub(s, e)
                                         ' View does the same as a click on the card.
                                         ShowFullImage(fileName)
                                     End Sub

            AddHandler miSaveAs.Click, Sub(s, e)
                                           ' The dialog suggests the stored file name. The filter
                                           ' accepts any extension, so a PDF keeps its own.
                                           Dim saveDialog As New Microsoft.Win32.SaveFileDialog() With {
        .FileName = fileName,
        .Filter = "همه فایل ها|*.*"
    }
                                           ' ShowDialog returns a nullable Boolean. Anything but
                                           ' True, including Nothing, counts as a cancel.
                                           If saveDialog.ShowDialog() <> True Then Exit Sub ' user cancelled
                                           ThreadPool.QueueUserWorkItem(
                                           Sub()
                                               Try
                                                   ' Fetches the stored bytes with the same arguments
                                                   ' ShowFullImage uses and writes them to disk as
                                                   ' returned.
                                                   Dim data() As Byte =
                                                   CoreData.GetImage("docs\" & fileName, 0, 0, 75)
                                                   If data Is Nothing Then
                                                       Me.Dispatcher.BeginInvoke(
                                                       Sub() MessageBox.Show("خطا در دریافت فایل.", "خطا",
                                                                             MessageBoxButton.OK, MessageBoxImage.Error))
                                                       Exit Sub
                                                   End If
                                                   ' Any write failure, such as a locked or read-only
                                                   ' target, falls into the Catch and shows the
                                                   ' exception message.
                                                   IO.File.WriteAllBytes(saveDialog.FileName, data)
                                                   Me.Dispatcher.BeginInvoke(
                                                Sub() MessageBox.Show("فایل با موفقیت ذخیره شد.", "ذخیره فایل",
                                                                      MessageBoxButton.OK, MessageBoxImage.Information))
                                               Catch ex As Exception
                                                   Me.Dispatcher.BeginInvoke(
                                                Sub() MessageBox.Show(ex.Message, "خطا",
                                                                      MessageBoxButton.OK, MessageBoxImage.Error))
                                               End Try
                                           End Sub)
                                       End Sub

            AddHandler miDelete.Click, Sub(s, e)
                                           ' Handled on the menu item's Click keeps this routed
                                           ' event from going further up the tree.
                                           e.Handled = True
                                           If MessageBox.Show("آیا می خواهید این فایل را حذف شود؟" & vbCrLf & fileName,
                                                          "حذف فایل",
                                                          MessageBoxButton.YesNo,
                                                          MessageBoxImage.Question) = MessageBoxResult.Yes Then
                                               ' Same background delete as the X button on
                                               ' removable cards: docs prefix plus bare name, and
                                               ' the card is removed only on True.
                                               ThreadPool.QueueUserWorkItem(
                                               Sub()
                                                   Try
                                                       Dim result As Boolean =
                                                       CoreData.DeleteFile("docs\" & fileName)
                                                       Me.Dispatcher.BeginInvoke(
                                                       Sub()
                                                           If result Then
                                                               ' border is the card captured for this file, so only
                                                               ' this card leaves the gallery.
                                                               wrapGallery.Children.Remove(border)
                                                           End If
                                                       End Sub)
                                                   Catch ex As Exception
                                                       Me.Dispatcher.BeginInvoke(Sub()
                                                                                     MessageBox.Show("حذف فایل با شکست مواجه شد" & vbCrLf & ex.Message,
                                                                                                    "خطا", MessageBoxButton.OK, MessageBoxImage.Hand)
                                                                                 End Sub)
                                                   End Try
                                               End Sub)
                                           End If
                                       End Sub

            Me.wrapGallery.Children.Add(border)
        End If

    End Sub

    '-- Show full image in a separate window --
    Private Sub ShowFullImage(fileName As String)
        ' This Try covers the queueing. The fetch and the display run later on other threads, each
        ' in a Try of its own.
        Try
            ' Async File Get
            Dim ext As String = System.IO.Path.GetExtension(fileName).ToLower()
            ' ext is worked out before queueing and captured, so the UI callback chooses between
            ' the PDF and image paths by the file name, not by the bytes.
            ThreadPool.QueueUserWorkItem(
            Sub()
                Try
                ' Same docs prefix and arguments as the save-as path.
                Dim data As Byte() = CoreData.GetImage("docs\" & fileName, 0, 0, 75)
                ' Back on the UI thread for the message, the image window or the PDF handoff.
                Me.Dispatcher.BeginInvoke(
            Sub()
                Try
                If data Is Nothing Then
                    MessageBox.Show("خطا در بارگذاری تصویر", "", System.Windows.MessageBoxButton.OK,
                                    System.Windows.MessageBoxImage.Error)
                    Return
                End If
                ' A PDF is written to the temp folder under its own name, which replaces any
                ' earlier copy with that name, and the path is passed to Process.Start.
                If ext = ".pdf" Then
                    ' Save to temp and open with default PDF viewer
                    Dim tempPath As String = System.IO.Path.Combine(
            System.IO.Path.GetTempPath(),
            System.IO.Path.GetFileName(fileName))
                    IO.File.WriteAllBytes(tempPath, data)
                    Process.Start(tempPath)
                Else
                    ' Open image in a window
                    Dim bitmapImage = ImageExtensions.ToBitmapImage(data, 0, 0)

                    ' Images open in a modal window, 800 by 600 and centred. ShowDialog keeps this
                    ' dispatcher callback waiting until the window closes.
                    Dim win As New Window() With {
                .Title = fileName,
                .Width = 800, .Height = 600,
                .WindowStartupLocation = WindowStartupLocation.CenterScreen
            }
                    Dim img As New System.Windows.Controls.Image() With {
                .Source = bitmapImage,
                .Stretch = System.Windows.Media.Stretch.Uniform,
                .Margin = New Thickness(10)
            }
                    win.Content = img
                    win.ShowDialog()
                End If
                Catch ex As Exception
                    ' Errors in writing, launching or decoding on the UI thread are caught here
                    ' and shown with their message.
                    MessageBox.Show("خطا: " & ex.Message)
                End Try
            End Sub)
                Catch ex As Exception
                    Me.Dispatcher.BeginInvoke(Sub() MessageBox.Show("خطا: " & ex.Message))
                End Try
            End Sub)

        Catch ex As Exception
            MessageBox.Show("خطا: " & ex.Message)
        End Try

    End Sub

    '-- Upload Files --
    Private Sub AddUploadButton()
        ' Builds a new tile on each call and stores it, so AddLetterFile always works on the
        ' latest tile. Its two halves call this view's AddLetterFile and ScanLetterFile.
        _uploadButton = CreateUploadTile(AddressOf AddLetterFile, AddressOf ScanLetterFile)
        Me.wrapGallery.Children.Add(_uploadButton)
    End Sub

    ''' <summary>
    ''' Builds the "+" tile whose file and scan halves run addFile and scanFile. The case gallery
    ''' uses it too.
    ''' </summary>
    Friend Shared Function CreateUploadTile(addFile As Action, scanFile As Action) As Border

        ' Create upload button border
        Dim uploadBorder As New Border() With {
    .Width = 160,
    .Height = 140,
    .Margin = New Thickness(6),
    .CornerRadius = New CornerRadius(6),
    .BorderThickness = New Thickness(1),
    .BorderBrush = New SolidColorBrush(System.Windows.Media.Color.FromRgb(210, 210, 210)),
    .Background = Brushes.White,
    .Cursor = System.Windows.Input.Cursors.Hand
}

        ' The star row gives the "+" all the height left after the 40-high action bar in the Auto
        ' row below it.
        Dim uploadGrid As New Grid()
        uploadGrid.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})
        uploadGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})

        '-- "+" symbol (top) --
        Dim uploadText As New TextBlock() With {
    .Text = "+",
    .FontSize = 42,
    .FontWeight = FontWeights.Normal,
    .Foreground = New SolidColorBrush(System.Windows.Media.Color.FromRgb(150, 150, 150)),
    .HorizontalAlignment = System.Windows.HorizontalAlignment.Center,
    .VerticalAlignment = System.Windows.VerticalAlignment.Center
}
        ' The "+" goes in row 0 and the action bar in row 1. Both are added to the grid further
        ' down.
        Grid.SetRow(uploadText, 0)

        '-- Bottom action bar --
        Dim actionBar As New Border() With {
    .Height = 40,
    .Background = New SolidColorBrush(System.Windows.Media.Color.FromRgb(245, 245, 245)),
    .CornerRadius = New CornerRadius(0, 0, 10, 10),
    .BorderBrush = New SolidColorBrush(System.Windows.Media.Color.FromRgb(225, 225, 225)),
    .BorderThickness = New Thickness(0, 1, 0, 0)
}
        Grid.SetRow(actionBar, 1)

        '-- Two columns: file | scan --
        Dim actionGrid As New Grid()
        ' Two default star columns split the bar evenly between the file half and the scan half.
        actionGrid.ColumnDefinitions.Add(New ColumnDefinition())
        actionGrid.ColumnDefinitions.Add(New ColumnDefinition())

        '-- File add button --
        Dim fileButton As New Border() With {
    .Background = Brushes.Transparent,
    .Cursor = System.Windows.Input.Cursors.Hand
}
        Grid.SetColumn(fileButton, 0)

        Dim filePanel As New StackPanel() With {
    .Orientation = Orientation.Horizontal,
    .HorizontalAlignment = System.Windows.HorizontalAlignment.Center,
    .VerticalAlignment = System.Windows.VerticalAlignment.Center
}
        ' A Shared member has no instance, so the icons come from application resources, not from
        ' the view as in the gallery cards. FindResource throws if a key is missing.
        Dim fileIcon As New System.Windows.Shapes.Path() With {
    .Data = CType(Application.Current.FindResource("IconFolder"), System.Windows.Media.Geometry),
    .Fill = System.Windows.Media.Brushes.DimGray,
    .Width = 14,
    .Height = 14,
    .Stretch = System.Windows.Media.Stretch.Uniform,
    .Margin = New Thickness(0, 0, 4, 0)
}
        Dim fileText As New TextBlock() With {
    .Text = "فایل",
    .FontSize = 11,
    .Foreground = System.Windows.Media.Brushes.DimGray,
    .VerticalAlignment = System.Windows.VerticalAlignment.Center
}
        filePanel.Children.Add(fileIcon)
        filePanel.Children.Add(fileText)
        fileButton.Child = filePanel

        '-- Scan add button --
        Dim scanButton As New Border() With {
    .Background = Brushes.Transparent,
    .Cursor = System.Windows.Input.Cursors.Hand
}
        Grid.SetColumn(scanButton, 1)

        Dim scanPanel As New StackPanel() With {
    .Orientation = Orientation.Horizontal,
    .HorizontalAlignment = System.Windows.HorizontalAlignment.Center,
    .VerticalAlignment = System.Windows.VerticalAlignment.Center
}
        Dim scanIcon As New System.Windows.Shapes.Path() With {
    .Data = CType(Application.Current.FindResource("IconScan"), System.Windows.Media.Geometry),
    .Fill = System.Windows.Media.Brushes.DimGray,
    .Width = 16,
    .Height = 16,
    .Stretch = System.Windows.Media.Stretch.Uniform,
    .Margin = New Thickness(0, 0, 4, 0)
}
        Dim scanText As New TextBlock() With {
    .Text = "اسکن",
    .FontSize = 11,
    .Foreground = System.Windows.Media.Brushes.DimGray,
    .VerticalAlignment = System.Windows.VerticalAlignment.Center
}
        scanPanel.Children.Add(scanIcon)
        scanPanel.Children.Add(scanText)
        scanButton.Child = scanPanel

        actionGrid.Children.Add(fileButton)
        actionGrid.Children.Add(scanButton)
        actionBar.Child = actionGrid

        uploadGrid.Children.Add(uploadText)
        uploadGrid.Children.Add(actionBar)
        uploadBorder.Child = uploadGrid

        '-- Top-level hover --
        AddHandler uploadBorder.MouseEnter, Sub(s, e)
                                                ' Hover on the whole tile turns its border and "+"
                                                ' blue. The hover handlers on each half below add
                                                ' their own highlight.
                                                uploadBorder.BorderBrush =
            New SolidColorBrush(System.Windows.Media.Color.FromRgb(0, 120, 215))
                                                uploadBorder.Background =
            New SolidColorBrush(System.Windows.Media.Color.FromRgb(250, 252, 255))
                                                uploadText.Foreground =
            New SolidColorBrush(System.Windows.Media.Color.FromRgb(0, 120, 215))
                                            End Sub
        AddHandler uploadBorder.MouseLeave, Sub(s, e)
                                                uploadBorder.BorderBrush =
            New SolidColorBrush(System.Windows.Media.Color.FromRgb(210, 210, 210))
                                                uploadBorder.Background = Brushes.White
                                                uploadText.Foreground =
            New SolidColorBrush(System.Windows.Media.Color.FromRgb(150, 150, 150))
                                            End Sub

        '-- File hover --
        AddHandler fileButton.MouseEnter, Sub(s, e)
                                              ' Each half changes only its own icon, text and
                                              ' background, so the pointer shows which action a
                                              ' click would start.
                                              fileIcon.Fill = New SolidColorBrush(System.Windows.Media.Color.FromRgb(0, 120, 215))
                                              fileText.Foreground = New SolidColorBrush(System.Windows.Media.Color.FromRgb(0, 120, 215))
                                              fileButton.Background = New SolidColorBrush(System.Windows.Media.Color.FromRgb(235, 244, 255))
                                          End Sub
        AddHandler fileButton.MouseLeave, Sub(s, e)
                                              fileIcon.Fill = Brushes.DimGray
                                              fileText.Foreground = Brushes.DimGray
                                              fileButton.Background = Brushes.Transparent
                                          End Sub

        '-- Scan hover --
        AddHandler scanButton.MouseEnter, Sub(s, e)
                                              scanIcon.Fill = New SolidColorBrush(System.Windows.Media.Color.FromRgb(0, 120, 215))
                                              scanText.Foreground = New SolidColorBrush(System.Windows.Media.Color.FromRgb(0, 120, 215))
                                              scanButton.Background = New SolidColorBrush(System.Windows.Media.Color.FromRgb(235, 244, 255))
                                          End Sub
        AddHandler scanButton.MouseLeave, Sub(s, e)
                                              scanIcon.Fill = Brushes.DimGray
                                              scanText.Foreground = Brushes.DimGray
                                              scanButton.Background = Brushes.Transparent
                                          End Sub

        '-- کلیک بر روی فایل --
        AddHandler fileButton.MouseLeftButtonUp, Sub(s, e) addFile()

        '-- کلیک بر روی اسکن --
        AddHandler scanButton.MouseLeftButtonUp, Sub(s, e) scanFile()

        ' Only the two halves have click handlers. A click on the "+" area above them does
        ' nothing.
        Return uploadBorder

    End Function

    Private Sub AddLetterFile()

        ' A letter with no id has no owner for files, so attaching is refused until the first
        ' save.
        If _LetterId Is Nothing Then
            MessageBox.Show("قبل از ذخیره اطلاعات امکان افزودن پیوست وجود ندارد", "",
                                     MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        ' Two filter entries, images and PDF, match the types LoadLetterFiles asks for.
        Dim ofd As New Microsoft.Win32.OpenFileDialog With {
            .Title = "انتخاب فایل",
            .Filter = "IMAGE|*.jpg;*.jpeg;*.png;*.bmp|PDF  |*.pdf"
        }

        If ofd.ShowDialog <> True Then
            Exit Sub
        End If

        Dim fileName As String = ofd.FileName
        ' The tile is disabled and dimmed for the upload, and the Finally below restores it.
        _uploadButton.IsEnabled = False
        _uploadButton.Opacity = 0.5

        ThreadPool.QueueUserWorkItem(
            Sub()
                Try
                    ' The chosen file is read whole into memory on the worker thread.
                    Dim bytes As Byte() = File.ReadAllBytes(fileName)
                    Dim ext As String = IO.Path.GetExtension(fileName)
                    ' The stored name is the letter id plus the original extension, with its case
                    ' unchanged: letter 42 and "Scan.PNG" give "42.PNG".
                    Dim LetterFileName As String = _LetterId.GetValueOrDefault().ToString() & ext

                    ' An empty or Nothing result from SaveFile counts as failure. Any other result
                    ' triggers a gallery reload.
                    If (String.IsNullOrEmpty(CoreData.SaveFile("docs", LetterFileName, bytes, False))) Then
                        Me.Dispatcher.BeginInvoke(Sub()
                                                      MessageBox.Show("ذخیره فایل انجام نشد", "",
                                                                  MessageBoxButton.OK, MessageBoxImage.Error)
                                                  End Sub)
                        Exit Sub
                    Else
                        Me.Dispatcher.BeginInvoke(
                            Sub()
                                ' The reload clears the gallery and later posts a new upload tile,
                                ' which starts enabled.
                                LoadLetterFiles(_LetterId.GetValueOrDefault())
                            End Sub)
                    End If
                Catch ex As Exception
                    ' The error is logged before the message. Exit Sub still runs the Finally, so
                    ' the tile is restored.
                    Logger.Log("SaveFile In Letter Error : ", ex)
                    Me.Dispatcher.BeginInvoke(Sub()
                                                  MessageBox.Show("عملیات با خطا مواجه شد", "خطا",
                                                              MessageBoxButton.OK, MessageBoxImage.Error)
                                              End Sub)
                    Exit Sub
                Finally
                    ' This runs after the reload's own post and acts on whatever tile
                    ' _uploadButton holds at that moment.
                    Me.Dispatcher.BeginInvoke(
                        Sub()
                            _uploadButton.IsEnabled = True
                            _uploadButton.Opacity = 1
                        End Sub)
                End Try
            End Sub)
    End Sub

    'Scan Scanner --
    Private Sub ScanLetterFile()
        ' Passes this view as owner, its id, and a reload delegate. The shared ScanFile does the
        ' rest on the calling UI thread.
        ScanFile(Me, "docs", _LetterId, Sub() LoadLetterFiles(_LetterId.GetValueOrDefault()))
    End Sub

    ''' <summary>
    ''' Scans one page into folder as the owner id plus ".jpg", then runs reload. The case gallery
    ''' uses it too.
    ''' </summary>
    Friend Shared Sub ScanFile(owner As Visual, folder As String, ownerId As Integer?, reload As Action)
        ' Declared outside the Try so the Finally can delete the temp scan on every exit path,
        ' including the early ones.
        Dim tempPath As String = Nothing
        Try
            If ownerId Is Nothing Then
                MessageBox.Show("قبل از ذخیره اطلاعات امکان اسکن پیوست وجود ندارد", "",
                                         MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
            End If

            ' The scanner call needs the handle of the owning window. If owner is not yet in a
            ' window, FromVisual gives Nothing and reading Handle throws into the Catch below.
            Dim hwnd As IntPtr = CType(PresentationSource.FromVisual(owner), System.Windows.Interop.HwndSource).Handle
            ' A GUID name keeps repeated scans from sharing a temp file.
            tempPath = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".jpg")

            ' Runs synchronously on the calling thread. Any nonzero return code counts as a failed
            ' scan.
            Dim rc As Integer = ModScan.ScanToFile(hwnd, tempPath)
            If rc <> 0 Then
                MessageBox.Show("اسکن انجام نشد", "", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
            End If

            Dim bytes As Byte() = IO.File.ReadAllBytes(tempPath)

            ' Resize before saving to DB
            Dim imgSvc As New ImageService()
            ' Resized with arguments 0, 0 and 75 before upload. The original scan bytes go away
            ' with the temp file.
            Dim resized As Byte() = imgSvc.Resize(bytes, 0, 0, 75)

            ' A scan is always stored as the owner id plus ".jpg", after resizing.
            If String.IsNullOrEmpty(CoreData.SaveFile(folder, ownerId.ToString() & ".jpg", resized, False)) Then
                MessageBox.Show("ذخیره فایل انجام نشد", "", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

            ' reload runs only after a successful save, on the caller's thread.
            reload()

        Catch ex As Exception
            Logger.Log("ScanFile Error : ", ex)
            MessageBox.Show("عملیات اسکن با خطا مواجه شد", "خطا",
                       MessageBoxButton.OK, MessageBoxImage.Error)

        Finally
            ' Errors from the delete are swallowed, so cleanup never replaces the scan's own
            ' outcome or message.
            If Not String.IsNullOrEmpty(tempPath) AndAlso IO.File.Exists(tempPath) Then
                Try
                    IO.File.Delete(tempPath)
                Catch
                End Try
            End If
        End Try
    End Sub

    '------------------------------------------------
    Private Sub TabControlMain_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles TabControlMain.SelectionChanged
        ' Reads the TabControl's own selection, not e, because SelectionChanged also bubbles up
        ' from selectors such as the combo boxes inside the tabs.
        Dim tab = TryCast(TabControlMain.SelectedItem, TabItem)

        ' A new letter never loads attachments here. Once it is saved, the next selection of the
        ' matching tab loads them.
        If _LetterId IsNot Nothing AndAlso tab IsNot Nothing Then
            Select Case tab.Header.ToString()
                Case "پیوست ها"
                    If Not _letterFilesLoaded Then
                        ' The flag is set before the load, so later tab switches skip it even
                        ' while the first load is still running.
                        _letterFilesLoaded = True
                        LoadLetterFiles(_LetterId.GetValueOrDefault())
                    End If

            End Select
        End If
    End Sub
    '--------------------------------------------
    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click

        ' Collects one label for each missing required field, so a single message lists them all.
        ' For example, a blank subject and blank content give two bulleted lines.
        Dim errors As New List(Of String)

        If cmbLetterType.SelectedValue Is Nothing Then errors.Add("نوع نامه")
        ' The test for null or empty plus Trim treats text made only of spaces as missing.
        If String.IsNullOrEmpty(cmbCorrespondent.Text) OrElse cmbCorrespondent.Text.Trim() = "" Then errors.Add("صاحب نامه")
        If String.IsNullOrEmpty(txtSubject.Text) OrElse txtSubject.Text.Trim() = "" Then errors.Add("موضوع")
        If String.IsNullOrEmpty(txtContent.Text) OrElse txtContent.Text.Trim() = "" Then errors.Add("شرح")

        If errors.Count > 0 Then
            Dim errorMessage As String = "لطفا فیلدهای مشخص شده در زیر تکمیل نمایید :" & vbCrLf & vbCrLf
            For Each errField As String In errors
                errorMessage &= "* " & errField & vbCrLf
            Next
            MessageBox.Show(errorMessage, "خطای اعتبارسنجی",
                         MessageBoxButton.OK, MessageBoxImage.Warning)
            Exit Sub
        End If
        '-- try to detect entry --
        Try
            ' _LetterId is Nothing for a new letter and is passed that way. Template and picture
            ' name come from the fields, not the form, so a save keeps what LoadLetter read.
            LetterData = New LetterDto With {
                .LetterId = _LetterId,
                .LetterDate = lblLetterDate.Text,
                .CaseId = FixInput.TryGetNullableInteger(txtCaseId.Text),
                .LetterType = cmbLetterType.SelectedValue.ToString(),
                .RegistryNumber = txtRegistryNumber.Text,
                .RegistryDate = txtRegistryDate.Text,
                .Correspondent = cmbCorrespondent.Text,
                .Subject = txtSubject.Text,
                .Content = txtContent.Text,
                .UserName = AppSession.UserId.ToString(),
                .Template = _template,
                .PicName = _picName
            }
        Catch ex As Exception
            MessageBox.Show("پردازش مقادیر وارد شده با خطا مواجه شد" & vbCrLf & ex.Message,
                         "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

        '-- Save in background --
        ' The button stays disabled until the save ends, so a second click cannot insert the new
        ' letter twice.
        btnSave.IsEnabled = False
        ThreadPool.QueueUserWorkItem(
            Sub()
                Try
                    ' The returned id becomes the view's id. For a letter that was new, this opens
                    ' the attach, scan, Word and print paths.
                    _LetterId = CoreData.SaveLetter(LetterData)
                    Me.Dispatcher.BeginInvoke(Sub()
                                                  lblLetterId.Text = _LetterId.ToString()
                                                  ' A blank registry number is replaced by the new id
                                                  ' in both the box and LetterData, so Word output
                                                  ' shows it. Saved id 57 gives registry number "57".
                                                  If txtRegistryNumber.Text Is Nothing OrElse txtRegistryNumber.Text.Trim() = "" Then
                                                      txtRegistryNumber.Text = _LetterId.ToString()
                                                      LetterData.RegistryNumber = _LetterId.ToString()
                                                  End If

                                                  MessageBox.Show("عملیات ذخیره سازی اطلاعات با موفقیت انجام شد", "",
                                                                  MessageBoxButton.OK, MessageBoxImage.Information)

                                              End Sub)
                Catch ex As Exception
                    Me.Dispatcher.BeginInvoke(Sub()
                                                  MessageBox.Show("عملیات ذخیره سازی اطلاعات با شکست مواجه شد" & vbCrLf & ex.Message,
                                                      "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
                                              End Sub)

                Finally
                    ' Posted in Finally, so the button comes back after both success and failure.
                    Me.Dispatcher.BeginInvoke(Sub() btnSave.IsEnabled = True)
                End Try
            End Sub)

    End Sub

    ' word
    Private Sub btnWord_Click(sender As Object, e As RoutedEventArgs) Handles btnWord.Click
        ' Word output needs a saved letter. The print handler below uses the same gate.
        If _LetterId Is Nothing Then
            MessageBox.Show("قبل از ذخیره اطلاعات امکان نمایش وجود ندارد", "",
                        MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        Else
            ' False opens the document in Word without printing it.
            LetterSendToWord(False)
        End If
    End Sub
    ' Print
    Private Sub btnPrint_Click(sender As Object, e As RoutedEventArgs) Handles btnPrint.Click
        If _LetterId Is Nothing Then
            MessageBox.Show("قبل از ذخیره اطلاعات امکان چاپ وجود ندارد", "",
                        MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        Else
            LetterSendToWord(True)
        End If
    End Sub

    Private Sub LetterSendToWord(print As Boolean)
        ' Declared outside the Try so the Catch can close a Word instance that was started but
        ' never shown.
        Dim objWord As Object = Nothing
        Try

            ' An empty template is replaced in the field itself, so later calls and the next save
            ' also use a5.doc.
            If _template Is Nothing OrElse _template.Trim().Length = 0 Then _template = "a5.doc"
            Dim letterTemp As String = _template

            ' File choice: a5.doc becomes a51.doc when the duplicate toggle is off, and the paper
            ' toggle sets a4.doc over both. For example, an empty template with duplicate off and
            ' paper off gives a51.doc; with paper on it gives a4.doc whatever the template.
            If letterTemp = "a5.doc" AndAlso Not TglDuplicate.IsChecked Then letterTemp = "a51.doc"
            If TglPaper.IsChecked = True Then letterTemp = "a4.doc"

            'template path --
            Dim templatePath As String = ""
            ' A configured data path takes priority. Otherwise the templates folder next to the
            ' application is used.
            If Not String.IsNullOrEmpty(AppConfig.DataPath) Then
                ' Shared server
                templatePath = System.IO.Path.Combine(
                      System.IO.Path.Combine(AppConfig.DataPath, "templates"),
                      letterTemp)
            Else
                ' Local / offline
                templatePath = System.IO.Path.Combine(
                      System.IO.Path.Combine(AppInfo.AppPath, "templates"),
                      letterTemp)
            End If

            ' Checked before Word starts, so a missing template costs no Word instance.
            If Not IO.File.Exists(templatePath) Then
                MessageBox.Show("فایل قالب پیدا نشد:" & vbCrLf & templatePath,
                          "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            End If
            '-----------------

            objWord = CreateObject("Word.Application")
            ' Late-bound COM: Documents.Add opens a new document based on the template, so the
            ' template file itself is not changed.
            Dim objDoc = objWord.Documents.add(templatePath)
            Dim bookmarks = objDoc.Bookmarks

            ' Access and set the value of each bookmark
            If _template = "tagaza.doc" Then
                ' The bookmark set is picked by _template, not by the file name chosen above, so
                ' tagaza.doc still gets its case bookmarks when the paper toggle switched the file
                ' to a4.doc. Its data comes from the case that LetterData.CaseId points to.
                Dim caseData = CoreData.GetCase(LetterData.CaseId)
                If caseData Is Nothing Then Throw New Exception("اطلاعات پرونده پیدا نشد")

                ' Partner info — "تقاضای استفاده از تسهیلات بانکی و مشارکت مدنی با"
                Dim partnerLine As String = ""
                If caseData IsNot Nothing AndAlso caseData.Partners IsNot Nothing AndAlso caseData.Partners.Count > 0 Then
                    Dim sb As New System.Text.StringBuilder()
                    sb.Append(" با مشارکت ")
                    ' Separators: a comma after each name except the last two, and " و " between
                    ' the last two. Three partners give A، B و C. One partner gets no separator,
                    ' because Count - 2 is -1.
                    For p = 0 To caseData.Partners.Count - 1
                        Dim partner = caseData.Partners(p)
                        Dim partnerName = String.Format("{0} {1}", partner.FirstName, partner.LastName).Trim()
                        sb.AppendFormat("{0} {1} به کد ملی {2}",
                        FixInput.GenderTitle(partner.Gender), partnerName, partner.NationalId)
                        If p < caseData.Partners.Count - 2 Then
                            sb.Append("، ")
                        ElseIf p = caseData.Partners.Count - 2 Then
                            sb.Append(" و ")
                        End If
                    Next
                    partnerLine = sb.ToString()
                End If

                ' Each SetBookmark call fills one named bookmark of the case template. A name the
                ' template lacks is skipped without error.
                SetBookmark(bookmarks, "shomare", LetterData.CaseId.ToString())
                SetBookmark(bookmarks, "date", FixInput.DateForWord(LetterData.LetterDate))
                SetBookmark(bookmarks, "nam", caseData.FirstName & " " & caseData.LastName)
                SetBookmark(bookmarks, "namped", caseData.FatherName)
                SetBookmark(bookmarks, "shenas", caseData.Ssn)
                SetBookmark(bookmarks, "tavalod", FixInput.DateForWord(caseData.BirthDate))
                SetBookmark(bookmarks, "sadere", caseData.BirthPlace)
                SetBookmark(bookmarks, "codemeli", caseData.NationalId)
                SetBookmark(bookmarks, "codeposti", caseData.PostalCode)
                SetBookmark(bookmarks, "namvahed", caseData.BrandName)
                SetBookmark(bookmarks, "advahed", caseData.WorkAddress & " پلاک " & caseData.WorkAddressNo)
                SetBookmark(bookmarks, "telvahed", caseData.WorkPhone)
                SetBookmark(bookmarks, "admanzel", caseData.HomeAddress & " پلاک " & caseData.HomeAddressNo)
                SetBookmark(bookmarks, "telmanzel", caseData.HomePhone)
                SetBookmark(bookmarks, "raste", caseData.JobName)
                SetBookmark(bookmarks, "tahsil", FixInput.Education(caseData.Education))
                ' The partner text is appended to the mobile bookmark, so it appears right after
                ' the mobile number.
                SetBookmark(bookmarks, "mobil", caseData.Mobile & partnerLine)
                ' The bookmarks ending in 2 repeat the applicant's identity in a second place in
                ' the template.
                SetBookmark(bookmarks, "nam2", caseData.FirstName & " " & caseData.LastName)
                SetBookmark(bookmarks, "namped2", caseData.FatherName)
                SetBookmark(bookmarks, "shenas2", caseData.Ssn)
                SetBookmark(bookmarks, "sadere2", caseData.BirthPlace)
                SetBookmark(bookmarks, "codemeli2", caseData.NationalId)

            ElseIf _template = "ejare.doc" Then
                ' ejare.doc fills only identity and address bookmarks from the same case lookup.
                ' It uses a different house-number wording from tagaza.
                Dim caseData = CoreData.GetCase(LetterData.CaseId)
                If caseData Is Nothing Then Throw New Exception("اطلاعات پرونده پیدا نشد")
                SetBookmark(bookmarks, "nam", caseData.FirstName & " " & caseData.LastName)
                SetBookmark(bookmarks, "namped", caseData.FatherName)
                SetBookmark(bookmarks, "shenas", caseData.Ssn)
                SetBookmark(bookmarks, "sadere", caseData.BirthPlace)
                SetBookmark(bookmarks, "codemeli", caseData.NationalId)
                SetBookmark(bookmarks, "admanzel", caseData.HomeAddress & " پلاک: " & caseData.HomeAddressNo)
                SetBookmark(bookmarks, "advahed", caseData.WorkAddress & " پلاک: " & caseData.WorkAddressNo)
            Else

                ' Fixed temp name, deleted first so a picture left from an earlier run is never
                ' inserted when this run's fetch fails. SetBookmarkImage skips a file that is
                ' missing.
                Dim picPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "LorlavoWordImage.jpg")
                Try
                    If IO.File.Exists(picPath) Then IO.File.Delete(picPath)
                Catch ex As Exception
                End Try

                If TglPicture.IsChecked = True Then
                    Try
                        ' Fetch and write errors are swallowed, and the letter then goes out
                        ' without its picture.
                        Dim bytes As Byte() = CoreData.GetImage("pics\" & _picName & ".jpg", 0, 0, 75)
                        If bytes IsNot Nothing AndAlso bytes.Length > 0 Then
                            IO.File.WriteAllBytes(picPath, bytes)
                        End If
                    Catch ex As Exception
                    End Try
                End If

                ' The header and footer bookmarks come from AppSession, and the body bookmarks
                ' come from LetterData.
                SetBookmark(bookmarks, "sarbarg", AppSession.UnionTitle)
                SetBookmark(bookmarks, "shomare", LetterData.RegistryNumber.ToString())
                SetBookmark(bookmarks, "date", FixInput.DateForWord(LetterData.LetterDate))
                SetBookmark(bookmarks, "girande", LetterData.Correspondent)
                SetBookmark(bookmarks, "mozo", LetterData.Subject)
                SetBookmark(bookmarks, "matn", LetterData.Content)
                SetBookmark(bookmarks, "etrais", AppSession.UnionManager)
                SetBookmark(bookmarks, "etaddress", AppSession.UnionAddress)
                SetBookmark(bookmarks, "ettel", AppSession.UnionPhone)
                SetBookmark(bookmarks, "etfax", AppSession.UnionFax)
                ' The picture is inserted only when the toggle is on. It is sized to 25 by 34 mm.
                If TglPicture.IsChecked = True Then
                    SetBookmarkImage(bookmarks, "pic", picPath, 25, 34)
                End If

                ' The bookmarks ending in 1 fill the second copy. They are set only with duplicate
                ' on and paper off, which is the case where a5.doc is kept. SetBookmark ignores
                ' any that the template lacks.
                If TglDuplicate.IsChecked AndAlso Not TglPaper.IsChecked Then
                    SetBookmark(bookmarks, "sarbarg1", AppSession.UnionTitle)
                    SetBookmark(bookmarks, "shomare1", LetterData.RegistryNumber.ToString())
                    SetBookmark(bookmarks, "date1", FixInput.DateForWord(LetterData.LetterDate))
                    SetBookmark(bookmarks, "girande1", LetterData.Correspondent)
                    SetBookmark(bookmarks, "mozo1", LetterData.Subject)
                    SetBookmark(bookmarks, "matn1", LetterData.Content)
                    SetBookmark(bookmarks, "etrais1", AppSession.UnionManager)
                    SetBookmark(bookmarks, "etaddress1", AppSession.UnionAddress)
                    SetBookmark(bookmarks, "ettel1", AppSession.UnionPhone)
                    SetBookmark(bookmarks, "etfax1", AppSession.UnionFax)
                    If TglPicture.IsChecked = True Then
                        SetBookmarkImage(bookmarks, "pic2", picPath, 25, 34)
                    End If
                End If
            End If

            ' Word is shown before printing, so if PrintOut fails the Catch below leaves the
            ' visible document open.
            objWord.Visible = True
            If print Then objWord.PrintOut()

        Catch ex As Exception
            ' A Word instance still hidden is closed with its document unsaved; one already shown
            ' stays open for the user.
            Try
                If objWord IsNot Nothing AndAlso Not objWord.Visible Then objWord.Quit(False)
            Catch
            End Try
            MessageBox.Show("ارسال اطلاعات به ورد با خطا مواجه شد" & vbCrLf & ex.Message,
                          "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    '-- set words --
    Private Sub SetBookmark(bookmarks As Object, name As String, value As String)
        ' Each bookmark is written on its own. A missing bookmark or a COM error is ignored, so
        ' the rest still fill.
        Try
            ' Setting Range.Text replaces the bookmark's current content with value.
            bookmarks(name).Range.Text = value
        Catch
        End Try
    End Sub
    '-- set images by data size --
    Private Sub SetBookmarkImage(bookmarks As Object, bookmarkName As String,
                                  imagePath As String, widthMm As Single, heightMm As Single)
        Try
            ' No file means no picture. This happens when the fetch failed or returned nothing.
            If Not IO.File.Exists(imagePath) Then Exit Sub

            ' Inserted inline at the bookmark's range. Its size is then set explicitly below.
            Dim inlineShape = bookmarks(bookmarkName).Range.InlineShapes.AddPicture(imagePath)

            ' Word uses points (1 cm = 28.3465 pt)
            inlineShape.Width = widthMm * 2.83465
            ' Millimetres to points at 2.83465 points per mm: 25 by 34 mm becomes about 70.9 by
            ' 96.4 points.
            inlineShape.Height = heightMm * 2.83465

        Catch ex As Exception

        End Try
    End Sub

End Class
