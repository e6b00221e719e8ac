' Edits one case in a WPF user control. The constructor fills the combo boxes, sets the captions
' of the custom fields and, when given an id, starts the background load and the avatar load.
' SaveCase copies every form control into a CaseDto on the UI thread and calls CoreData.SaveCase
' on a pool thread. It then returns to the UI through the Dispatcher to update caseData and call
' onSaveCompleted or onSaveFailed. _caseId is state shared by the avatar's path function and by
' SaveCase, which uses it to tell an insert from an update. The attachment gallery builds one card
' per file; its menu hands the chosen file to the save and delete handlers through the
' madrekImageFile and madrekCard fields.
Imports System.Data.SqlClient
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Shapes


Partial Public Class CaseView
    Inherits System.Windows.Controls.UserControl

#Region "Declarations"
    ''' <summary>
    ''' Nothing means the case has not been stored yet. SaveCase sends it as CaseId and checks it to
    ''' decide whether to read back the action date, and the avatar function reads it on every
    ''' action.
    ''' </summary>
    Private _caseId As Integer?
    ''' <summary>
    ''' Set together with _caseId when the control is opened on an existing case.
    ''' </summary>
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
    ''' <summary>
    ''' The last case saved from this form. Its Partners are carried into the next save because no
    ''' control on the form edits them; a new case with no caseData sends Nothing.
    ''' </summary>
    Private caseData As CaseDto
    Private Avatar As AvatarControl
    Private _lastTask As Task
#End Region

    ''' <summary>
    ''' With a case id the case is loaded in the background; without one the form is a new case,
    ''' which takes its id from the first save.
    ''' </summary>
    Public Sub New(Optional caseId As Integer? = Nothing)
        InitializeComponent()

        ' Each combo gets its item list before any case load starts below. SaveCase reads
        ' SelectedValue, so a combo with nothing selected saves Nothing.
        cmbGender.ItemsSource = ComboSources.GetGender
        cmbSerial3.ItemsSource = ComboSources.GetSerial3
        cmbMilitaryStatus.ItemsSource = ComboSources.GetMilitaryStatus
        cmbMaritalStatus.ItemsSource = ComboSources.GetMaritalStatus
        cmbEducation.ItemsSource = ComboSources.GetEducation
        cmbInsurance.ItemsSource = ComboSources.GetInsurance
        cmbOwnershipr.ItemsSource = ComboSources.GetOwnership
        cmbHoliday.ItemsSource = ComboSources.GetHoliday
        cmbHouseStatus.ItemsSource = ComboSources.GetHouseStatus
        cmbStatus.ItemsSource = ComboSources.GetStatus
        cmbLicenseType.ItemsSource = ComboSources.GetLicenseType
        cmbGrade.ItemsSource = ComboSources.GetGrade
        cmbValidity.ItemsSource = ComboSources.GetValidity
        cmbLegalType.ItemsSource = ComboSources.GetLegalType
        cmbPlateType.ItemsSource = ComboSources.GetPlateType
        cmbSubsidyType.ItemsSource = ComboSources.GetSubsidyType
        cmbFuelType.ItemsSource = ComboSources.GetFuelType
        cmbLetterTemp.ItemsSource = ComboSources.GetLetterTemp
        cmbLedgerType.ItemsSource = ComboSources.GetLedgerType
        cmbDescription.ItemsSource = ComboSources.GetDescription

        ' The custom-field boxes show their Tag as caption; ChangeCaption renames them.
        txtModel.Tag = AppConfig.CustomField1
        txtTip.Tag = AppConfig.CustomField2
        txtVin.Tag = AppConfig.CustomField3
        txtMotor.Tag = AppConfig.CustomField4
        txtShasi.Tag = AppConfig.CustomField5
        txtSerial.Tag = AppConfig.CustomField6

        _lockObj = New Object
        ' The photo is pics\<case id>.jpg, the name LetterView's PicName reads. The id is read on
        ' every action, so a new case gets its photo menu after the first save.
        Avatar = New AvatarControl(imgAvatar, "pics", Function() _caseId.ToString())

        ' Without an id, the form stays empty and no avatar is loaded.
        If caseId.HasValue Then
            _caseId = caseId
            _currentCaseId = caseId.Value
            LoadCaseInBackground(caseId.Value)
            ' Started right after the case load begins and does not wait for it; it only needs the
            ' id already held in _caseId.
            Avatar.Load()
        End If
    End Sub

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click
        SaveCase()
    End Sub

    Private Sub btnAvartarMenu_Click(sender As Object, e As RoutedEventArgs) Handles btnAvartarMenu.Click
        Avatar.ShowMenu()
    End Sub

    ''' <summary>
    ''' Builds the case from the form, the reverse of LoadCaseInBackground, and saves it on a pool
    ''' thread. pnlActions stays disabled until onSaveCompleted or onSaveFailed. A successful save
    ''' becomes caseData, so letters and the ledger use what was saved.
    ''' </summary>
    Private Sub SaveCase()
        ' This stops a second click from queueing another save of the same form while one is still
        ' in flight. For a new case that matters doubly, because _caseId still has no value.
        pnlActions.IsEnabled = False
        ' All control values are read here on the UI thread, because the pool thread below must
        ' not touch controls. If the job combo has text but no selected item, JobName keeps the
        ' text and JobCode is Nothing.
        Dim data As New CaseDto With {
            .CaseId = _caseId,
            .Gender = cmbGender.SelectedValue,
            .FirstName = txtFirstName.Text,
            .LastName = txtLastName.Text,
            .FatherName = txtFatherName.Text,
            .NationalId = txtNationalId.Text,
            .BirthDate = txtBirthDate.Text,
            .BirthPlace = txtBirthPlace.Text,
            .Mobile = txtMobile.Text,
            .WorkPhone = txtWorkPhone.Text,
            .HomePhone = txtHomePhone.Text,
            .Ssn = txtSsn.Text,
            .Serial1 = txtSerial1.Text,
            .Serial2 = txtSerial2.Text,
            .Serial3 = cmbSerial3.SelectedValue,
            .CardSerial = txtCardSerial.Text,
            .Education = cmbEducation.SelectedValue,
            .MilitaryStatus = cmbMilitaryStatus.SelectedValue,
            .MaritalStatus = cmbMaritalStatus.SelectedValue,
            .MaritalCount = FixInput.TryGetNullableInteger(txtMaritalCount.Text),
            .Insurance = cmbInsurance.SelectedValue,
            .InsuranceCode = txtInsuranceCode.Text,
            .Ownershipr = cmbOwnershipr.SelectedValue,
            .WorkAddress = txtWorkAddress.Text,
            .WorkAddressNo = txtWorkAddressNo.Text,
            .SabtNo = txtSabtNo.Text,
            .BrandName = txtBrandName.Text,
            .PostalCode = txtPostalCode.Text,
            .ZoneId = txtZoneId.Text,
            .Area = FixInput.TryGetNullableInteger(txtArea.Text),
            .SubsidyType = cmbSubsidyType.SelectedValue,
            .FuelType = cmbFuelType.SelectedValue,
            .PlateType = cmbPlateType.SelectedValue,
            .Model = txtModel.Text,
            .Tip = txtTip.Text,
            .Vin = txtVin.Text,
            .Motor = txtMotor.Text,
            .Shasi = txtShasi.Text,
            .Serial = txtSerial.Text,
            .Holiday = cmbHoliday.SelectedValue,
            .HouseStatus = cmbHouseStatus.SelectedValue,
            .HomeAddress = txtHomeAddress.Text,
            .HomeAddressNo = txtHomeAddressNo.Text,
            .LicenseType = cmbLicenseType.SelectedValue,
            .Grade = cmbGrade.SelectedValue,
            .JobName = cmbJobName.Text,
            .JobCode = cmbJobName.SelectedValue,
            .Status = cmbStatus.SelectedValue,
            .Validity = cmbValidity.SelectedValue,
            .Barcode = txtBarcode.Text,
            .ActionDate = txtActionDate.Text,
            .IssueDate = txtIssueDate.Text,
            .ExpiryDate = txtExpiryDate.Text,
            .LegalType = cmbLegalType.SelectedValue,
            .CompanyName = txtCompanyName.Text,
            .CompanyId = txtCompanyId.Text,
            .Notes = txtNote.Text,
            .Partners = caseData?.Partners}

        ' The closure captures data, which is the only thing the work item uses besides CoreData
        ' and _caseId.
        System.Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                          Try
                                                              ' The response may be Nothing, so every use below
                                                              ' checks it before reading Success.
                                                              Dim response = CoreData.SaveCase(data)
                                                              ' An insert stamps its own action date; it is read back so the form
                                                              ' shows what was stored and the next save keeps it.
                                                              If response IsNot Nothing AndAlso response.Success AndAlso Not _caseId.HasValue Then
                                                                  ' response.Data is passed to GetCase as the stored
                                                                  ' case's key. If GetCase returns Nothing, ActionDate
                                                                  ' becomes Nothing and the box is cleared.
                                                                  data.ActionDate = CoreData.GetCase(response.Data)?.ActionDate
                                                              End If
                                                              ' caseData and txtActionDate belong to the UI, so
                                                              ' the result is applied through the Dispatcher.
                                                              Dispatcher.BeginInvoke(Sub()
                                                                                         If response IsNot Nothing AndAlso response.Success Then
                                                                                             ' Only a successful save replaces caseData, so a
                                                                                             ' failed save leaves the previous case and its
                                                                                             ' Partners in place.
                                                                                             caseData = data
                                                                                             txtActionDate.Text = data.ActionDate
                                                                                         End If
                                                                                         ' Called for every response, including Nothing and
                                                                                         ' unsuccessful ones, so onSaveCompleted has to
                                                                                         ' handle those itself.
                                                                                         onSaveCompleted(response)
                                                                                     End Sub)
                                                          Catch ex As Exception
                                                              ' An exception from either the save or the read-back
                                                              ' lands here, and onSaveFailed is then run on the UI
                                                              ' thread.
                                                              Logger.Log("SaveCase Error : ", ex)
                                                              Dispatcher.BeginInvoke(Sub() onSaveFailed(ex))
                                                          End Try
                                                      End Sub)
    End Sub

    ''' <summary>
    ''' The older name of the case load; LoadCaseInBackground fetches and fills the form.
    ''' </summary>
    Private Sub LoadCase(caseId As Integer)
        LoadCaseInBackground(caseId)
    End Sub

    Private Sub LoadCaseFiles(caseId As Integer)
        ' پاکسازی قبلی گالری
        wrapGallery.Children.Clear()

        ' The gallery is cleared first because the background load appends cards; without this, a
        ' reload would show the old cards twice.
        LoadCaseFilesInBackground(caseId)
    End Sub


    ' افزودن هر عکس به WrapPanel
    Private Sub AddImageToGallery(imageData As Byte(), file As String)
        ' Only the bare name is kept. It is the label, the image Tag and the key passed to view,
        ' save-as and delete.
        Dim filename As String = System.IO.Path.GetFileName(file)

        ' 160 wide fits the 140-wide image grid plus 6 of stack margin on each side and a border
        ' of 1 on each side: 140 + 12 + 2 = 154.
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

        ' When the bytes do not decode, no card is added at all, so the gallery can show fewer
        ' cards than there are files.
        Dim bitmap = ImageExtensions.ToBitmapImage(imageData, 0, 0)

        ' تصویر - فقط اگر مسیر عکس درست باشه
        If bitmap IsNot Nothing Then

            Dim img As New Image() With {
                .Stretch = Stretch.Uniform,
                .HorizontalAlignment = HorizontalAlignment.Center,
                .VerticalAlignment = VerticalAlignment.Center,
                .Source = bitmap,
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

            stack.Children.Add(imageGrid)
            stack.Children.Add(lbl)

            card.Child = stack

            ' Each lambda captures this call's card and filename, so every card highlights and
            ' opens its own file.
            AddHandler card.MouseEnter, Sub(s, e)
                                            HighlightGalleryItem(card)
                                        End Sub

            AddHandler card.MouseLeave, Sub(s, e)
                                            UnhighlightGalleryItem(card)
                                        End Sub

            ' A click anywhere on the card opens the file, except a click on the menu button,
            ' which is marked handled.
            AddHandler card.MouseLeftButtonUp, Sub(s, e)
                                                   ShowFullImage(filename)
                                               End Sub

            ' One menu per card. It is not assigned as the card's ContextMenu, so right-clicking
            ' does nothing; it opens only from the menu button.
            Dim fileMenu As New ContextMenu()
            Dim viewItem As New MenuItem() With {.Header = "مشاهده"}
            Dim saveAsItem As New MenuItem() With {.Header = "ذخیره با نام..."}
            Dim deleteItem As New MenuItem() With {.Header = "حذف"}

            fileMenu.Items.Add(viewItem)
            fileMenu.Items.Add(saveAsItem)
            fileMenu.Items.Add(New Separator())
            fileMenu.Items.Add(deleteItem)


            ' FindResource throws if IconMoreVert cannot be found in the resources, and the whole
            ' card is then lost.
            Dim menuPath As New Path() With {
                .Width = 16,
                .Height = 16,
                .Data = FindResource("IconMoreVert"),
                .Fill = New SolidColorBrush(Color.FromRgb(110, 110, 110)),
                .Stretch = Stretch.Uniform,
                .HorizontalAlignment = HorizontalAlignment.Center,
                .VerticalAlignment = VerticalAlignment.Center}

            ' ایجاد Grid برای دایره شفاف
            Dim menuButton As New Grid() With {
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
            menuButton.Children.Add(menuPath)
            ' Added after the image, so it is drawn above it in the grid's top-right corner.
            imageGrid.Children.Add(menuButton)

            ' افکت هاور
            AddHandler menuButton.MouseEnter, Sub(s, e) menuButton.Opacity = 1
            AddHandler menuButton.MouseLeave, Sub(s, e) menuButton.Opacity = 0.75

            ' هندلینگ کلیک روی منو
            AddHandler menuButton.MouseLeftButtonUp, Sub(s, e)
                                                         fileMenu.PlacementTarget = menuButton
                                                         fileMenu.Placement = Primitives.PlacementMode.Bottom
                                                         ' For the 20-wide button this is -10, which shifts
                                                         ' the menu left by half the button's width.
                                                         fileMenu.HorizontalOffset = -menuButton.ActualWidth / 2
                                                         fileMenu.VerticalOffset = 0


                                                         fileMenu.IsOpen = True
                                                         e.Handled = True ' جلوگیری از انتشار به Border
                                                     End Sub
            ' رویدادهای منو
            AddHandler viewItem.Click, Sub(s, e)
                                           ShowFullImage(filename)
                                       End Sub

            AddHandler saveAsItem.Click, Sub(s, e)
                                             ' madrekImageFile is one field shared by all cards,
                                             ' so it is set right before the call to name this
                                             ' card's file.
                                             madrekImageFile = filename
                                             saveMadrekFile_Click(s, e)
                                         End Sub

            AddHandler deleteItem.Click, Sub(s, e)
                                             ' deleteMadrekFile_Click asks first, and removes this
                                             ' card once the file is deleted.
                                             madrekImageFile = filename
                                             ' The card itself is handed over so that the delete
                                             ' handler can take it out of wrapGallery.
                                             madrekCard = card
                                             deleteMadrekFile_Click(s, e)
                                         End Sub

            ' Inside the If, so cards are added only for images that decoded.
            wrapGallery.Children.Add(card)
        End If
    End Sub

    Private Sub ShowFullImage(fileName As String)
        Try
            ' --- IMAGE FILE CLICK HANDLER ---

            ' Get the extension to know what to try and load
            Dim extension As String = System.IO.Path.GetExtension(fileName).ToLower()

            ' openAttachment fetches on a pool thread, so the UI does not lag
            openAttachment(extension, New LedgerAttachment With {.FileName = fileName})

        Catch ex As Exception
            ' Any exception thrown while preparing or starting the open is shown to the user and
            ' is not logged.
            MessageBox.Show("خطا: " & ex.Message)

            ' --- END IMAGE FILE CLICK HANDLER ---
        End Try
    End Sub
End Class
