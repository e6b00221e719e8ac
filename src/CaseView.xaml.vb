Imports System.Data.SqlClient
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Shapes


<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class CaseView
    Inherits System.Windows.Controls.UserControl

#Region "Declarations"
    Private _caseId As Integer?
    Dim _currentCaseId As Integer
    Dim _jobsLoaded As Boolean
    Dim _jobsLoading As Boolean
    Dim _lockObj As Object
    Dim _currentJobValue As Object
    Dim _caseFilesLoaded As Boolean
    Private _caseLettersLoaded As Boolean
    Private _caseLedgerLoaded As Boolean
    Private _casePersonsLoaded As Boolean
    Dim _debtBalance As Integer
    Private _uploadButton As Border
    Private _LedgerId As Integer?
    Private caseData As CaseDto
    Private Avatar As AvatarControl
#End Region

    Friend WithEvents pnlActions As System.Windows.Controls.WrapPanel
    Friend WithEvents pnlInfoCards As System.Windows.Controls.WrapPanel
    Friend WithEvents imgAvatar As System.Windows.Shapes.Ellipse
    Friend WithEvents btnAvartarMenu As System.Windows.Controls.Button
    Friend WithEvents txtFullName As System.Windows.Controls.TextBlock
    Friend WithEvents TabControlMain As System.Windows.Controls.TabControl
    Friend WithEvents cmbGender As System.Windows.Controls.ComboBox
    Friend WithEvents txtFirstName As System.Windows.Controls.TextBox
    Friend WithEvents txtLastName As System.Windows.Controls.TextBox
    Friend WithEvents txtFatherName As System.Windows.Controls.TextBox
    Friend WithEvents txtNationalId As System.Windows.Controls.TextBox
    Friend WithEvents txtBirthDate As System.Windows.Controls.TextBox
    Friend WithEvents txtBirthPlace As System.Windows.Controls.TextBox
    Friend WithEvents txtMobile As System.Windows.Controls.TextBox
    Friend WithEvents txtWorkPhone As System.Windows.Controls.TextBox
    Friend WithEvents txtHomePhone As System.Windows.Controls.TextBox
    Friend WithEvents txtSsn As System.Windows.Controls.TextBox
    Friend WithEvents txtSerial1 As System.Windows.Controls.TextBox
    Friend WithEvents txtSerial2 As System.Windows.Controls.TextBox
    Friend WithEvents cmbSerial3 As System.Windows.Controls.ComboBox
    Friend WithEvents txtCardSerial As System.Windows.Controls.TextBox
    Friend WithEvents cmbMilitaryStatus As System.Windows.Controls.ComboBox
    Friend WithEvents cmbMaritalStatus As System.Windows.Controls.ComboBox
    Friend WithEvents txtMaritalCount As System.Windows.Controls.TextBox
    Friend WithEvents cmbEducation As System.Windows.Controls.ComboBox
    Friend WithEvents cmbInsurance As System.Windows.Controls.ComboBox
    Friend WithEvents txtInsuranceCode As System.Windows.Controls.TextBox
    Friend WithEvents cmbOwnershipr As System.Windows.Controls.ComboBox
    Friend WithEvents txtWorkAddress As System.Windows.Controls.TextBox
    Friend WithEvents txtWorkAddressNo As System.Windows.Controls.TextBox
    Friend WithEvents txtPostalCode As System.Windows.Controls.TextBox
    Friend WithEvents txtBrandName As System.Windows.Controls.TextBox
    Friend WithEvents txtSabtNo As System.Windows.Controls.TextBox
    Friend WithEvents txtArea As System.Windows.Controls.TextBox
    Friend WithEvents cmbHoliday As System.Windows.Controls.ComboBox
    Friend WithEvents cmbHouseStatus As System.Windows.Controls.ComboBox
    Friend WithEvents txtHomeAddress As System.Windows.Controls.TextBox
    Friend WithEvents txtHomeAddressNo As System.Windows.Controls.TextBox
    Friend WithEvents cmbStatus As System.Windows.Controls.ComboBox
    Friend WithEvents cmbJobName As System.Windows.Controls.ComboBox
    Friend WithEvents cmbLicenseType As System.Windows.Controls.ComboBox
    Friend WithEvents cmbGrade As System.Windows.Controls.ComboBox
    Friend WithEvents txtBarcode As System.Windows.Controls.TextBox
    Friend WithEvents txtZoneId As System.Windows.Controls.TextBox
    Friend WithEvents cmbValidity As System.Windows.Controls.ComboBox
    Friend WithEvents txtActionDate As System.Windows.Controls.TextBox
    Friend WithEvents txtIssueDate As System.Windows.Controls.TextBox
    Friend WithEvents txtExpiryDate As System.Windows.Controls.TextBox
    Friend WithEvents cmbLegalType As System.Windows.Controls.ComboBox
    Friend WithEvents txtCompanyName As System.Windows.Controls.TextBox
    Friend WithEvents txtCompanyId As System.Windows.Controls.TextBox
    Friend WithEvents cmbPlateType As System.Windows.Controls.ComboBox
    Friend WithEvents cmbSubsidyType As System.Windows.Controls.ComboBox
    Friend WithEvents cmbFuelType As System.Windows.Controls.ComboBox
    Friend WithEvents txtModel As System.Windows.Controls.TextBox
    Friend WithEvents txtTip As System.Windows.Controls.TextBox
    Friend WithEvents txtVin As System.Windows.Controls.TextBox
    Friend WithEvents txtMotor As System.Windows.Controls.TextBox
    Friend WithEvents txtShasi As System.Windows.Controls.TextBox
    Friend WithEvents txtSerial As System.Windows.Controls.TextBox
    Friend WithEvents wrapGallery As System.Windows.Controls.WrapPanel
    Friend WithEvents TglDebit As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents cmbLetterTemp As System.Windows.Controls.ComboBox
    Friend WithEvents btnAddLetter As System.Windows.Controls.Button
    Friend WithEvents lstCaseLetters As System.Windows.Controls.ListBox
    Friend WithEvents txtEmptyLetter As System.Windows.Controls.TextBlock
    Friend WithEvents btnAddLedger As System.Windows.Controls.Button
    Friend WithEvents btnPrintLedger As System.Windows.Controls.Button
    Friend WithEvents lstCaseLedger As System.Windows.Controls.ListBox
    Friend WithEvents txtEmptyLedger As System.Windows.Controls.TextBlock
    Friend WithEvents txtDebtBalance As System.Windows.Controls.TextBox
    Friend WithEvents btnAddPerson As System.Windows.Controls.Button
    Friend WithEvents lstCasePersons As System.Windows.Controls.ListBox
    Friend WithEvents txtEmptypersons As System.Windows.Controls.TextBlock
    Friend WithEvents txtNote As System.Windows.Controls.TextBox
    Friend WithEvents Overlay As System.Windows.Controls.Grid
    Friend WithEvents cmbLedgerType As System.Windows.Controls.ComboBox
    Friend WithEvents txtEntryDate As System.Windows.Controls.TextBox
    Friend WithEvents cmbDescription As System.Windows.Controls.ComboBox
    Friend WithEvents txtamount As System.Windows.Controls.TextBox
    Friend WithEvents btnSaveLedger As System.Windows.Controls.Button
    Friend WithEvents btnDeleteLedger As System.Windows.Controls.Button
    Friend WithEvents btnSave As System.Windows.Controls.Button
    Friend WithEvents btnAction As System.Windows.Controls.Button
    Friend WithEvents btnIssue As System.Windows.Controls.Button
    Friend WithEvents btnCancelled As System.Windows.Controls.Button
    Friend WithEvents btnDelete As System.Windows.Controls.Button

    Private Sub LoadCase(caseId As Integer)
        ' The case is fetched on a pool thread so the screen stays responsive. caseData is written
        ' here, before BeginInvoke queues the UI work that follows.
        System.Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                          Try
                                                              caseData = DbManager.GetCompleteCaseById(CInt(caseId))
                                                              If Not caseData Is Nothing Then
                                                                  ' ContextIdle runs this after pending layout and
                                                                  ' input work, so the named elements in the visual
                                                                  ' tree can be found. If the fetch returns Nothing,
                                                                  ' no handlers are wired at all.
                                                                  Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.ContextIdle, New Action(Sub()
                                                                                                                                                                ' The Try around the worker does not cover this
                                                                                                                                                                ' lambda. It runs later on the UI thread, so
                                                                                                                                                                ' exceptions here surface on the dispatcher, not in
                                                                                                                                                                ' that Catch.
                                                                                                                                                                Avatar = FindName("AvatarControl1")
                                                                                                                                                                If Not Avatar Is Nothing Then
                                                                                                                                                                    ' Handlers are added here and never removed. Each
                                                                                                                                                                    ' load that reaches this point adds another copy, so
                                                                                                                                                                    ' after two loads each one fires twice.
                                                                                                                                                                    cmbJobName.AddHandler(SelectionChangedEvent, New SelectionChangedEventHandler(AddressOf CmbJobName_SelectionChanged))

                                                                                                                                                                    AddHandler Avatar.GetUploadBox.PreviewMouseLeftButtonUp, Sub(s, e)
                                                                                                                                                                                                                                 OpenCamera(Avatar)
                                                                                                                                                                                                                             End Sub
                                                                                                                                                                    ' This handler is attached to CaptureLostEvent, so
                                                                                                                                                                    ' it runs when the upload box loses mouse capture,
                                                                                                                                                                    ' not when the button is released.
                                                                                                                                                                    Avatar.GetUploadBox.AddHandler(CaptureLostEvent, New MouseEventHandler(AddressOf GetUploadBoxMouseLeftButtonUp))
                                                                                                                                                                End If
                                                                                                                                                            End Sub))
                                                              End If
                                                          Catch ex As Exception

                                                          End Try
                                                      End Sub)
    End Sub

    ''' <summary>
    ''' Call this from the UI thread, because wrapGallery is cleared directly before the worker
    ''' starts.
    ''' </summary>
    Private Sub LoadCaseFiles(caseId As Integer)
        ' پاکسازی قبلی گالری
        wrapGallery.Children.Clear()

        System.Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                          Dim files = DbManager.GetAllFilesForCase(caseId)
                                                          For Each f As DocumentsDto In files
                                                              ' Invoke is synchronous, so the worker waits for
                                                              ' each card to be built before it sends the next.
                                                              ' Cards appear in the order GetAllFilesForCase
                                                              ' returns them.
                                                              Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, New Action(Sub()
                                                                                                                                                       AddImageToGallery(f.FileData, f.FileName)
                                                                                                                                                   End Sub))

                                                          Next

                                                      End Sub)
    End Sub


    ' افزودن هر عکس به WrapPanel
    Private Sub AddImageToGallery(imageData As Byte(), file As String)
        ' Only the last path segment is kept for the label, the Tag and the viewer. For example,
        ' "scans\a.jpg" becomes "a.jpg".
        Dim filename As String = System.IO.Path.GetFileName(file)

        ' The card is 160 wide. Its contents take 140 for the image grid, plus 2×6 for the stack
        ' margin and 2×1 for the border, which is 154.
        Dim card As New Border() With {
            .BorderBrush = Brushes.LightGray,
            .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(6),
            .Margin = New Thickness(6),
            .Background = Brushes.White,
            .Width = 160,
            .Cursor = Cursors.Hand
        }
        Dim stack As New StackPanel() With {
            .Margin = New Thickness(6)}

        ' Grid داخلی برای تصویر و منوی سه‌خطی
        Dim imageGrid As New Grid() With {
            .Width = 140,
            .Height = 100,
            .Background = Brushes.LightGray
        }

        ' When this returns Nothing, the whole card is skipped, so that file does not appear in
        ' the gallery at all.
        Dim imagePath = ImageExtensions.ToBitmapImage(imageData, 0, 0)

        ' تصویر - فقط اگر مسیر عکس درست باشه
        If imagePath IsNot Nothing Then

            ' Uniform keeps the aspect ratio inside the 140×100 grid. A 400×200 scan scales by
            ' min(140/400, 100/200) = 0.35 and shows at 140×70.
            Dim img As New Image() With {
                .Stretch = Stretch.Uniform,
                .HorizontalAlignment = HorizontalAlignment.Center,
                .VerticalAlignment = VerticalAlignment.Center,
                .Source = imagePath,
                .Tag = filename}

            imageGrid.Children.Add(img)

            ' نام فایل
            Dim lbl As New TextBlock() With {
                .Text = filename,
                .FontSize = 10,
                .TextAlignment = TextAlignment.Center,
                .TextWrapping = TextWrapping.Wrap,
                .Margin = New Thickness(0, 6, 0, 0),
                .FlowDirection = FlowDirection.LeftToRight}

            ' The image grid is added before the label so the picture sits above the name.
            stack.Children.Add(imageGrid)
            stack.Children.Add(lbl)

            card.Child = stack

            AddHandler card.MouseEnter, Sub(s, e)
                                            ShowOverlay(card)
                                        End Sub

            AddHandler card.MouseLeave, Sub(s, e)
                                            HideOverlay(card)
                                        End Sub

            ' The menu icon marks its button-up as handled, so this only runs for clicks elsewhere
            ' on the card.
            AddHandler card.MouseLeftButtonUp, Sub(s, e)
                                                   Dim selectedFileName = filename
                                                   ShowFullImage(selectedFileName)
                                               End Sub

            ' Each card gets its own menu. It is not set as card.ContextMenu, so a right-click
            ' shows nothing and the menu opens only from the icon.
            Dim fileMenu As New ContextMenu()
            Dim viewItem As New MenuItem() With {.Header = "مشاهده"}
            Dim saveAsItem As New MenuItem() With {.Header = "ذخیره با نام..."}
            Dim deleteItem As New MenuItem() With {.Header = "حذف"}

            fileMenu.Items.Add(viewItem)
            fileMenu.Items.Add(saveAsItem)
            fileMenu.Items.Add(New Separator())
            fileMenu.Items.Add(deleteItem)


            ' FindResource throws if "IconMoreVert" cannot be found in this control's resources,
            ' its ancestors' resources or the application resources.
            Dim menuPath As New Path() With {
                .Width = 16,
                .Height = 16,
                .Data = FindResource("IconMoreVert"),
                .Fill = New SolidColorBrush(Color.FromRgb(110, 110, 110)),
                .Stretch = Stretch.Uniform,
                .HorizontalAlignment = HorizontalAlignment.Center,
                .VerticalAlignment = VerticalAlignment.Center}

            ' ایجاد Grid برای دایره شفاف
            Dim iconBorder As New Grid() With {
                .Width = 20,
                .Height = 20,
                .Background = Brushes.Transparent, ' شفاف
                .HorizontalAlignment = HorizontalAlignment.Right,
                .VerticalAlignment = VerticalAlignment.Top,
                .Margin = New Thickness(0, 4, 4, 0),
                .Cursor = Cursors.Hand,
                .Opacity = 0.75,
                .ToolTip = "عملیات فایل"}

            ' اضافه کردن Path داخل Grid
            iconBorder.Children.Add(menuPath)
            ' The icon is added after the image, so it draws on top and is hit first. Its
            ' transparent background makes the whole 20×20 square clickable, not only the path's
            ' filled pixels.
            imageGrid.Children.Add(iconBorder)

            ' افکت هاور
            AddHandler iconBorder.MouseEnter, Sub(s, e) iconBorder.Opacity = 1
            ' This restores the starting opacity of 0.75 set on the icon.
            AddHandler iconBorder.MouseLeave, Sub(s, e) iconBorder.Opacity = 0.75

            ' هندلینگ کلیک روی منو
            AddHandler iconBorder.MouseLeftButtonUp, Sub(s, e)
                                                         fileMenu.PlacementTarget = iconBorder
                                                         fileMenu.Placement = Primitives.PlacementMode.Bottom
                                                         ' With Bottom placement the menu's left edge lines
                                                         ' up with the icon's left edge. Shifting by half the
                                                         ' icon width, 20 / 2 = 10 pixels, moves it left.
                                                         fileMenu.HorizontalOffset = -iconBorder.ActualWidth / 2
                                                         fileMenu.VerticalOffset = 0


                                                         ' Placement is set before opening so the menu
                                                         ' appears at this icon.
                                                         fileMenu.IsOpen = True
                                                         e.Handled = True ' جلوگیری از انتشار به Border
                                                     End Sub
            ' رویدادهای منو
            AddHandler viewItem.Click, Sub(s, e)
                                           ShowFullImage(filename)
                                       End Sub

            AddHandler saveAsItem.Click, Sub(s, e)
                                         End Sub

            AddHandler deleteItem.Click, Sub(s, e)
                                             Dim msg = "آیا مطمئن به خذف این فایل هستید؟"
                                             ' ShowMessage returns False when the user declines,
                                             ' and then nothing further happens.
                                             Dim result As Boolean = MessageBoxes.ShowMessage(msg, "هشدار")

                                             If Not result Then Exit Sub
                                         End Sub

            ' Cards are only added when the image decoded.
            wrapGallery.Children.Add(card)
        End If
    End Sub

    ''' <summary>
    ''' GetExtension returns Nothing for a Nothing name, and then ToLower throws. That exception is
    ''' caught below and shown in a message box. For a name like "a.JPG" the extension becomes
    ''' ".jpg".
    ''' </summary>
    Private Sub ShowFullImage(fileName As String)
        Try
            ' --- IMAGE FILE CLICK HANDLER ---

            ' Get the extension to know what to try and load
            Dim extension As String = System.IO.Path.GetExtension(fileName).ToLower()

            ' Run it asynchronously to prevent UI lag
            System.Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                          End Sub)

        Catch ex As Exception
            ' This Catch covers only work done on the calling thread. Anything thrown inside the
            ' queued work item is not caught here.
            MessageBox.Show("خطا: " & ex.Message)

            ' --- END IMAGE FILE CLICK HANDLER ---
        End Try
    End Sub
End Class
