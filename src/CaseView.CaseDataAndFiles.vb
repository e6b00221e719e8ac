' Loads a case record and its document files on thread-pool threads and hands every result back to
' the UI thread through the Dispatcher, where it fills the form or the gallery. Field loads are
' matched against _currentCaseId so that a late result for an earlier case is dropped. File loads
' add one tile per document and then the upload tile, whose halves call back into the file-add and
' scan requests. The rest handles gallery hover and menu styling, plus resetting the ledger
' overlay after a save.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class CaseView
	Inherits UserControl

#Region "Controls"
#End Region

#Region "Case Data"
	'Load case data in background and fill the form
	Private Sub LoadCaseInBackground(caseId As Integer)
		' The fetch runs off the UI thread, and every control update is queued through
		' Dispatcher.BeginInvoke because WPF controls may only be touched from the thread that
		' owns them.
		ThreadPool.QueueUserWorkItem(Sub()
										 Try
											 Dim loaded = CoreData.GetCase(caseId)
											 Dispatcher.BeginInvoke(Sub()
																		' Drops stale results: if case 5 is requested and
																		' then case 7, _currentCaseId is 7 by the time case
																		' 5 arrives, so case 5's data is ignored.
																		If caseId = _currentCaseId Then
																			caseData = loaded
																			Try
																				' A Nothing record is still stored in caseData but
																				' leaves every field as it was, with no message.
																				If caseData IsNot Nothing Then
																					txtFullName.Text = caseData.FirstName & " " & caseData.LastName
																					cmbGender.SelectedValue = caseData.Gender
																					txtFirstName.Text = caseData.FirstName
																					txtLastName.Text = caseData.LastName
																					txtFatherName.Text = caseData.FatherName
																					txtNationalId.Text = caseData.NationalId
																					txtBirthDate.Text = caseData.BirthDate
																					txtBirthPlace.Text = caseData.BirthPlace
																					txtMobile.Text = caseData.Mobile
																					txtWorkPhone.Text = caseData.WorkPhone
																					txtHomePhone.Text = caseData.HomePhone
																					txtSsn.Text = caseData.Ssn
																					txtSerial1.Text = caseData.Serial1
																					txtSerial2.Text = caseData.Serial2
																					cmbSerial3.SelectedValue = caseData.Serial3
																					txtCardSerial.Text = caseData.CardSerial
																					cmbEducation.SelectedValue = caseData.Education
																					cmbMilitaryStatus.SelectedValue = caseData.MilitaryStatus
																					cmbMaritalStatus.SelectedValue = caseData.MaritalStatus
																					txtMaritalCount.Text = caseData.MaritalCount.ToString()
																					cmbInsurance.SelectedValue = caseData.Insurance
																					txtInsuranceCode.Text = caseData.InsuranceCode
																					cmbOwnershipr.SelectedValue = caseData.Ownershipr
																					txtWorkAddress.Text = caseData.WorkAddress
																					txtWorkAddressNo.Text = caseData.WorkAddressNo
																					txtSabtNo.Text = caseData.SabtNo
																					txtBrandName.Text = caseData.BrandName
																					txtPostalCode.Text = caseData.PostalCode
																					txtZoneId.Text = caseData.ZoneId
																					txtArea.Text = caseData.Area.ToString()
																					cmbSubsidyType.SelectedValue = caseData.SubsidyType
																					cmbFuelType.SelectedValue = caseData.FuelType
																					cmbPlateType.SelectedValue = caseData.PlateType
																					txtModel.Text = caseData.Model
																					txtTip.Text = caseData.Tip
																					txtVin.Text = caseData.Vin
																					txtMotor.Text = caseData.Motor
																					txtShasi.Text = caseData.Shasi
																					txtSerial.Text = caseData.Serial
																					cmbHoliday.SelectedValue = caseData.Holiday
																					cmbHouseStatus.SelectedValue = caseData.HouseStatus
																					txtHomeAddress.Text = caseData.HomeAddress
																					txtHomeAddressNo.Text = caseData.HomeAddressNo
																					cmbLicenseType.SelectedValue = caseData.LicenseType
																					cmbGrade.SelectedValue = caseData.Grade
																					' The job combo is given a one-item list holding
																					' only this case's job, which replaces any earlier
																					' items, and the chosen code is kept in
																					' _currentJobValue.
																					cmbJobName.ItemsSource = New List(Of ComboItem) From {New ComboItem With {.Text = caseData.JobName, .Value = caseData.JobCode}}
																					cmbJobName.SelectedValue = caseData.JobCode
																					_currentJobValue = caseData.JobCode
																					cmbStatus.SelectedValue = caseData.Status
																					cmbValidity.SelectedValue = caseData.Validity
																					txtBarcode.Text = caseData.Barcode
																					txtActionDate.Text = caseData.ActionDate
																					txtIssueDate.Text = caseData.IssueDate
																					txtExpiryDate.Text = caseData.ExpiryDate
																					cmbLegalType.SelectedValue = caseData.LegalType
																					txtCompanyName.Text = caseData.CompanyName
																					txtCompanyId.Text = caseData.CompanyId
																					txtNote.Text = caseData.Notes
																					' A missing debt balance counts as 0 and is kept in
																					' _debtBalance, which the ledger handlers later show
																					' again; N0 prints it rounded, with no decimals.
																					_debtBalance = caseData.DebtBalance.GetValueOrDefault()
																					txtDebtBalance.Text = _debtBalance.ToString("N0")
																					updateStatus()
																				End If
																			Catch ex As Exception
																				' This code already runs on the UI thread, so the
																				' error box is queued to show after the current
																				' update ends.
																				Dispatcher.BeginInvoke(Sub()
																										   MessageBox.Show("اطلاعات پرونده به روزرسانی نشد" & vbCrLf & ex.Message, "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
																									   End Sub)
																			End Try
																		End If
																	End Sub)
										 Catch ex As Exception
											 ' This outer catch covers failures of
											 ' CoreData.GetCase itself; the message differs from
											 ' the one for filling the form.
											 Dispatcher.BeginInvoke(Sub()
																		MessageBox.Show("اطلاعات پرونده بارگذاری نشد" & vbCrLf & ex.Message, "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
																	End Sub)
										 End Try
									 End Sub)
	End Sub
#End Region

#Region "Case Files"
	'Load case documents in background and add them to gallery
	Private Sub LoadCaseFilesInBackground(caseId As Integer)
		ThreadPool.QueueUserWorkItem(Sub()
										 Try
											 ' The extension list limits the listing to images and
											 ' PDFs. Returning on Nothing still runs the Finally
											 ' block, so the upload tile is added anyway.
											 Dim files As List(Of String) = CoreData.GetFiles("madarek", caseId, ".jpg,.jpeg,.png,.bmp,.pdf")
											 If files Is Nothing Then
												 Return
											 End If

											 ' Each file has its own Try, so one unreadable file
											 ' is only logged and the rest still load.
											 For Each fileName As String In files
												 Try
													 Dim ext As String = System.IO.Path.GetExtension(fileName).ToLower()
													 If ext = ".jpg" OrElse ext = ".jpeg" OrElse ext = ".png" OrElse ext = ".bmp" Then
														 ' A thumbnail that comes back missing or empty is
														 ' skipped, and that file gets no tile.
														 Dim thumb As Byte() = CoreData.GetImage(fileName, 0, 100, 50L)
														 If thumb Is Nothing OrElse thumb.Length = 0 Then
															 Continue For
														 End If
														 Dispatcher.BeginInvoke(Sub()
																					' The view may be unloaded before the queued work
																					' runs, so tiles are only added while it is still
																					' loaded.
																					If IsLoaded Then
																						AddImageToGallery(thumb, fileName)
																					End If
																				End Sub)
													 ElseIf ext = ".pdf" Then
														 ' PDFs have no thumbnail and show a fixed icon from
														 ' the application's resources, which is read again
														 ' for each PDF.
														 Dim resource As System.Windows.Resources.StreamResourceInfo = Application.GetResourceStream(New Uri("pack://application:,,,/Icons/pdf-64.png"))
														 If resource Is Nothing Then
															 Continue For
														 End If
														 ' In VB the bound is the upper index, so a 2048-byte
														 ' stream gives New Byte(2047), which holds 2048
														 ' elements; the data is read with a single Read
														 ' call.
														 Dim icon As Byte() = New Byte(CInt(resource.Stream.Length - 1)) {}
														 resource.Stream.Read(icon, 0, icon.Length)
														 resource.Stream.Dispose()
														 Dispatcher.BeginInvoke(Sub()
																					If IsLoaded Then
																						AddImageToGallery(icon, fileName)
																					End If
																				End Sub)
													 End If
												 Catch ex As Exception
													 Logger.Log("Load image error : " & fileName, ex)
												 End Try
											 Next
										 Catch ex As Exception
											 Logger.Log("LoadCaseFiles Error", ex)
											 Dispatcher.BeginInvoke(Sub()
																		If IsLoaded Then
																			MessageBox.Show("بارگذاری مدارک پرونده با خطا مواجه شد", "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
																		End If
																	End Sub)
										 Finally
											 ' Finally runs after success, early return or
											 ' failure, and it is queued after every tile, so the
											 ' upload tile always ends up last in the gallery.
											 Dispatcher.BeginInvoke(Sub()
																		If IsLoaded Then
																			AddUploadButton()
																		End If
																	End Sub)
										 End Try
									 End Sub)
	End Sub

	'Add file from disk
	Private Sub RequestAddCaseFile()
		' Reuses the Upload_Click handler with fresh event args, so adding from disk follows the
		' same path as the upload button.
		Upload_Click(Me, New RoutedEventArgs())
	End Sub

	'Add file from scanner
	Private Sub RequestScanCaseFile()
		ScanCaseFile()
	End Sub

	'Add the upload tile after the gallery; its file and scan halves call the two requests above
	Private Sub AddUploadButton()
		' The tile is kept in _uploadButton so EnableUploadButton can restore it later.
		_uploadButton = LetterView.CreateUploadTile(AddressOf RequestAddCaseFile, AddressOf RequestScanCaseFile)
		wrapGallery.Children.Add(_uploadButton)
	End Sub

	'Scan a page into "madarek" under the case id, then reload the gallery
	Private Sub ScanCaseFile()
		' RefreshCaseFiles is passed as the callback so the gallery can be rebuilt after the scan
		' stores its page.
		LetterView.ScanFile(Me, "madarek", _caseId, AddressOf RefreshCaseFiles)
	End Sub

	'Reload case files
	Private Sub RefreshCaseFiles()
		' A case id of Nothing becomes 0 here.
		LoadCaseFiles(_caseId.GetValueOrDefault())
	End Sub

	'Enable upload button again
	Private Sub EnableUploadButton()
		' AddUploadButton must have run first so that _uploadButton is set.
		_uploadButton.IsEnabled = True
		_uploadButton.Opacity = 1.0#
	End Sub
#End Region

#Region "Gallery Item"
	'Highlight gallery item on hover
	Private Sub HighlightGalleryItem(border As Border)
		border.BorderBrush = Brushes.DodgerBlue
		border.Background = Brushes.AliceBlue
	End Sub

	'Restore gallery item on leave
	Private Sub UnhighlightGalleryItem(border As Border)
		border.BorderBrush = Brushes.LightGray
		border.Background = Brushes.White
	End Sub

	'Show full image of gallery item
	Private Sub OpenGalleryItem(fileName As String)
		ShowFullImage(fileName)
	End Sub

	'Highlight item menu button on hover
	Private Sub HighlightMenuButton(menuButton As Grid, menuIcon As System.Windows.Shapes.Path)
		menuButton.Opacity = 1.0#
		menuIcon.Fill = Brushes.DodgerBlue
	End Sub

	'Restore item menu button on leave
	Private Sub UnhighlightMenuButton(menuButton As Grid, menuIcon As System.Windows.Shapes.Path)
		menuButton.Opacity = 0.75
		' The resting icon colour is grey (110,110,110), and a new brush is built on each leave.
		menuIcon.Fill = New SolidColorBrush(Color.FromRgb(110, 110, 110))
	End Sub

	'Open item context menu under its button
	Private Sub OpenItemMenu(menuButton As Grid, menu As ContextMenu, e As MouseButtonEventArgs)
		' Marking the click handled stops it from bubbling to parent elements before the menu
		' opens under its button.
		e.Handled = True
		menu.PlacementTarget = menuButton
		menu.IsOpen = True
	End Sub
#End Region

#Region "Overlay Ledger"
	''' <summary>
	''' After a successful save, the entry inputs are cleared but the entry date is kept, and the
	''' stored debt balance is shown again. The ledger is then reloaded for _caseId, which must have
	''' a value or .Value throws.
	''' </summary>
	Private Sub OnSaveSuccess()
		_LedgerId = Nothing
		cmbDescription.Text = ""
		txtamount.Text = ""
		txtDebtBalance.Text = _debtBalance.ToString("N0")

		MessageBox.Show("عملیات ذخیره سازی اطلاعات با موفقیت انجام شد", "", MessageBoxButton.OK, MessageBoxImage.Information)
		Overlay.Visibility = Visibility.Collapsed

		LoadCaseLedger(_caseId.Value)
		updateStatus()
	End Sub

	''' <summary>
	''' A failed save shows no message here. Unlike on success, it also clears the entry date, and
	''' then it reloads the ledger and status the same way.
	''' </summary>
	Private Sub OnSaveFailure()
		_LedgerId = Nothing
		txtEntryDate.Text = ""
		cmbDescription.Text = ""
		txtamount.Text = ""
		txtDebtBalance.Text = _debtBalance.ToString("N0")
		Overlay.Visibility = Visibility.Collapsed

		LoadCaseLedger(_caseId.Value)
		updateStatus()
	End Sub
#End Region

End Class
