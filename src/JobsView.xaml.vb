' A WPF view that lists jobs and edits them in an overlay form. LoadJobs fetches the list from
' CoreData on a thread-pool thread and marshals the result back through the Dispatcher. Opening a
' list row copies its values into the overlay's fields and into _JobId. Save and delete read that
' state, call CoreData in the background, and on success clear the form, hide the overlay and
' reload the list.
Imports System.Threading
Imports System.Windows

Public Class JobsView
    ''' <summary>
    ''' Id of the job currently loaded into the overlay. It is 0 (Nothing for Integer) when no job
    ''' is open. OpenSelectedJob sets it; closing the overlay and a successful save or delete reset
    ''' it.
    ''' </summary>
    Private _JobId As Integer
    Public Sub New(Optional ByVal caseId? As Int32 = Nothing)
        InitializeComponent()
        ' The license combo is filled here, before any job is opened, so that OpenSelectedJob can
        ' select a value in it.
        cmbLicenseType.ItemsSource = ComboSources.GetLicenseType()
    End Sub

    Private Sub JobsView_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        LoadJobs()
    End Sub
    Private Sub LoadJobs()
        ' The list is cleared first, so it stays empty if the background load fails.
        lstResults.ItemsSource = Nothing

        ThreadPool.QueueUserWorkItem(
        Sub()
            Try
                ' GetJobs runs off the UI thread. Controls may only be touched on the Dispatcher
                ' thread, so the results are applied inside BeginInvoke.
                Dim Jobs = CoreData.GetJobs()
                Me.Dispatcher.BeginInvoke(
                    Sub()
                        lstResults.ItemsSource = Jobs
                        ' A Nothing or zero-length result hides the list and shows txtEmpty
                        ' instead. Otherwise the first row is selected and focused, so Enter opens
                        ' it at once.
                        If Jobs IsNot Nothing AndAlso Jobs.Count > 0 Then
                            txtEmpty.Visibility = Windows.Visibility.Collapsed
                            lstResults.Visibility = Windows.Visibility.Visible
                            lstResults.SelectedIndex = 0
                            lstResults.Focus()
                        Else
                            lstResults.ItemsSource = Nothing
                            lstResults.Visibility = Windows.Visibility.Collapsed
                            txtEmpty.Visibility = Windows.Visibility.Visible
                        End If
                    End Sub)

            Catch ex As Exception
                ' The exception is caught on the pool thread and only reported through the
                ' Dispatcher; the list keeps the empty state set at the start.
                Me.Dispatcher.BeginInvoke(
                    Sub()
                        MessageBox.Show("لیست رسته های صنفی بارگذاری نشد" & vbCrLf & ex.Message, "خطا",
                                        MessageBoxButton.OK, MessageBoxImage.Error)
                    End Sub)
            End Try
        End Sub)
    End Sub
    Private Sub btnAddJob_Click(sender As Object, e As RoutedEventArgs) Handles btnAddJob.Click
        Overlay.Visibility = Windows.Visibility.Visible
        ' Focus is queued at Input priority, which runs after the pending layout and render work
        ' for the newly visible overlay. Calling Focus immediately could fail while the text box
        ' is not yet laid out.
        Me.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Input,
                                  Sub() txtJobName.Focus())
    End Sub
    Private Sub CloseOverlay_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Overlay.Visibility = Windows.Visibility.Hidden
        txtJobName.Text = ""
        txtJobCode.Text = ""
        cmbLicenseType.SelectedValue = Nothing
        ' Assigning Nothing to an Integer stores 0, the "no job open" marker that
        ' btnDeleteJob_Click tests.
        _JobId = Nothing
    End Sub
    Private Sub OpenSelectedJob()
        Try
            Dim job = TryCast(lstResults.SelectedItem, JobDto)
            If job Is Nothing Then Return
            ' Rows without a positive id are ignored, so the overlay only opens for an existing
            ' job.
            If job.JobId <= 0 Then Return
            _JobId = job.JobId.GetValueOrDefault()
            txtJobName.Text = job.JobName.ToString()
            txtJobCode.Text = job.JobCode.ToString()
            ' SelectedValue is matched against the combo's value path, so an unknown LicenseType
            ' leaves the combo with no selection.
            If Not cmbLicenseType.ItemsSource Is Nothing Then cmbLicenseType.SelectedValue = job.LicenseType
            Overlay.Visibility = Windows.Visibility.Visible
        Catch ex As Exception
            ' Any exception while copying the row's values into the form is shown to the user
            ' instead of escaping the event handler.
            MessageBox.Show(ex.Message, "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    Private Sub lstResults_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles lstResults.KeyDown
        If e.Key = System.Windows.Input.Key.Enter Then OpenSelectedJob()
    End Sub
    Private Sub lstResults_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lstResults.MouseDoubleClick
        OpenSelectedJob()
    End Sub


    Private Sub btnSaveJob_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveJob.Click
        ' Both checks are needed: IsNullOrEmpty alone accepts whitespace such as "   ", which the
        ' Trim comparison rejects.
        If (String.IsNullOrEmpty(txtJobName.Text) OrElse txtJobName.Text.Trim() = "") Then
            MessageBox.Show("عنوان رسته صنفی وارد نشده است", "خطا", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If
        If (String.IsNullOrEmpty(txtJobCode.Text) OrElse txtJobCode.Text.Trim() = "") Then
            MessageBox.Show("کد آیسیک رسته صنفی وارد نشده است", "خطا", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If
        If cmbLicenseType.SelectedValue Is Nothing Then
            MessageBox.Show("نوع مجوز انتخاب نشده است", "خطا", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If
        ' The emptiness test runs before parsing, so a blank code and a non-numeric code get
        ' different messages. For example, " 4711 " parses to 4711, while "47a1" is rejected.
        Dim isicCode As Int32
        If Not Int32.TryParse(txtJobCode.Text.Trim(), isicCode) Then
            MessageBox.Show("کد آیسیک معتبر نیست", "خطا", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If
        ' Both action buttons stay disabled while the request runs, so a second save or delete
        ' cannot start. Every outcome below (success, failure response, exception) re-enables
        ' them.
        Me.btnSaveJob.IsEnabled = False
        Me.btnDeleteJob.IsEnabled = False
        ' The DTO is built on the UI thread, so the background thread never reads the controls.
        ' JobId is the current _JobId, which is 0 when no job was opened.
        Dim job = New JobDto() With {
            .JobId = _JobId,
            .JobName = txtJobName.Text,
            .JobCode = isicCode,
            .LicenseType = cmbLicenseType.SelectedValue
        }
        ThreadPool.QueueUserWorkItem(
        Sub()
            Try
                Dim savedResponse = CoreData.SaveJob(job)
                If savedResponse.Success Then
                    ' On success the form is cleared before the modal message box. After the box
                    ' is dismissed, the overlay is hidden and the list is reloaded to show the
                    ' saved row.
                    Me.Dispatcher.BeginInvoke(
                        Sub()
                            _JobId = Nothing
                            txtJobName.Text = ""
                            txtJobCode.Text = ""
                            cmbLicenseType.SelectedValue = Nothing
                            MessageBox.Show("عملیات ذخیره سازی اطلاعات با موفقیت انجام شد", "",
                                            MessageBoxButton.OK, MessageBoxImage.Information)
                            Overlay.Visibility = Windows.Visibility.Hidden
                            LoadJobs()
                            btnSaveJob.IsEnabled = True
                            btnDeleteJob.IsEnabled = True

                        End Sub)
                Else
                    ' A failed response keeps the overlay open with the user's input intact, so it
                    ' can be corrected and saved again.
                    Me.Dispatcher.BeginInvoke(
                        Sub()
                            MessageBox.Show(savedResponse.ErrorMessage, "",
                                            MessageBoxButton.OK, MessageBoxImage.Error)
                            Me.btnSaveJob.IsEnabled = True
                            Me.btnDeleteJob.IsEnabled = True
                        End Sub)
                End If
            Catch ex As Exception
                Me.Dispatcher.BeginInvoke(
                    Sub()
                        MessageBox.Show("عملیات ذخیره سازی اطلاعات با شکست مواجه شد" & vbCrLf & ex.Message, "خطا",
                                        MessageBoxButton.OK, MessageBoxImage.Error)
                        Me.btnSaveJob.IsEnabled = True
                        Me.btnDeleteJob.IsEnabled = True
                    End Sub)
            End Try
        End Sub)
    End Sub
    Private Sub btnDeleteJob_Click(sender As Object, e As RoutedEventArgs) Handles btnDeleteJob.Click
        ' _JobId is 0 unless a job was opened through OpenSelectedJob, so delete does nothing for
        ' a new, unsaved entry.
        If _JobId = Nothing Then Return
        ' Yes is passed as the default result, so pressing Enter in the dialog confirms the
        ' deletion.
        Dim result = MessageBox.Show("آیا می خواهید این رسته صنفی را حذف کنید؟", "", MessageBoxButton.YesNo, MessageBoxImage.Question,
                                     MessageBoxResult.Yes)
        If result <> MessageBoxResult.Yes Then Return
        Me.btnSaveJob.IsEnabled = False
        Me.btnDeleteJob.IsEnabled = False
        ThreadPool.QueueUserWorkItem(
                   Sub()
                       Try
                           ' _JobId is read here on the pool thread, after the buttons were
                           ' disabled on the UI thread.
                           Dim deleteResult = CoreData.DeleteJob(_JobId)
                           If deleteResult.Success Then
                               Me.Dispatcher.BeginInvoke(
                                  Sub()
                                      _JobId = Nothing
                                      txtJobName.Text = ""
                                      txtJobCode.Text = ""
                                      cmbLicenseType.SelectedValue = Nothing
                                      MessageBox.Show("عملیات حذف اطلاعات با موفقیت انجام شد", "",
                                                      MessageBoxButton.OK, MessageBoxImage.Information)
                                      Overlay.Visibility = Windows.Visibility.Hidden
                                      LoadJobs()
                                      btnSaveJob.IsEnabled = True
                                      btnDeleteJob.IsEnabled = True
                                  End Sub)
                           Else
                               ' As with saving, a failure leaves the overlay and its values in
                               ' place and only re-enables the buttons.
                               Me.Dispatcher.BeginInvoke(
                                  Sub()
                                      MessageBox.Show(deleteResult.ErrorMessage, "",
                                                      MessageBoxButton.OK, MessageBoxImage.Error)
                                      Me.btnSaveJob.IsEnabled = True
                                      Me.btnDeleteJob.IsEnabled = True
                                  End Sub)
                           End If
                       Catch ex As Exception
                           Me.Dispatcher.BeginInvoke(
                              Sub()
                                  MessageBox.Show("عملیات حذف اطلاعات با شکست مواجه شد" & vbCrLf & ex.Message, "خطا",
                                                  MessageBoxButton.OK, MessageBoxImage.Error)
                                  Me.btnSaveJob.IsEnabled = True
                                  Me.btnDeleteJob.IsEnabled = True
                              End Sub)
                       End Try

                   End Sub)
    End Sub
End Class
