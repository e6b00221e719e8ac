' Covers uploading an attachment for a saved case, loading the case's ledger, letters and persons
' lists, filling the job combo, and reacting to the outcome of a save. Every loader follows one
' pattern. The CoreData or ComboSources call runs on a thread-pool thread, then
' Dispatcher.BeginInvoke hands the result to the UI thread, which binds it or shows an error box.
' Upload ends by calling LoadCaseFiles. A successful save stores the returned id in _caseId, which
' upload needs before it will run. LoadJobs uses _jobsLoading and _jobsLoaded so that only one job
' load runs at a time.
Imports System.IO
Imports System.IO.Path
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Win32

Partial Public Class CaseView

#Region " Fields "
    ''' <summary>
    ''' Sentinel combo values. LoadJobs treats both as "no selection", so no real job may use
    ''' either number.
    ''' </summary>
    Private Enum DdlJobValueTypes
        EmptyItem = -2000000000
        LoadMoreItem = -1999999999
    End Enum

#End Region

#Region " Methods "

    Private Sub Upload_Click(sender As Object, e As RoutedEventArgs)

        ' Files are named after the case id, so a case must be saved before files can be added.
        If Not _caseId.HasValue Then
            MessageBox.Show("قبل از ذخیره اطلاعات امکان افزودن پیوست وجود ندارد", "",
                                     MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        Dim fileDialog As New OpenFileDialog()
        fileDialog.Filter = "سریع ترین پسوند ها|*.pdf;*.jpg;*.png;*.jpeg;*.bmp;*.doc;*.docx;|" +
                            "گزینه های دیگر(*.*)|*.*"
        fileDialog.Title = "انتخاب فایل"
        fileDialog.CheckFileExists = True
        fileDialog.CheckPathExists = True
        fileDialog.Multiselect = False
        ' Title is assigned twice, and only this second value reaches the dialog.
        fileDialog.Title = "انتخاب فایل ضمیمه"

        ' Passing the owner window makes the dialog modal to it, and only an explicit True
        ' continues.
        If fileDialog.ShowDialog(Window.GetWindow(Me)) = True Then
            ' The button stays disabled while the upload runs so it cannot start a second one; the
            ' Finally block below re-enables it.
            _uploadButton.IsEnabled = False
            _uploadButton.Opacity = 0.5

            ' The path is copied to a local before the worker starts, so the worker never touches
            ' the dialog.
            Dim madrekImagePath = fileDialog.FileName

            System.Threading.ThreadPool.QueueUserWorkItem(
            Sub()
                Try
                    Dim b As Byte() = IO.File.ReadAllBytes(madrekImagePath)
                    Dim extension = IO.Path.GetExtension(madrekImagePath)
                    ' The stored name is the case id plus the original extension. For example,
                    ' case 1234 and "scan.PDF" give "1234.PDF"; with overwrite False, SaveFile
                    ' numbers a second upload with the same extension ("1234-1.PDF").
                    Dim filename = _caseId.GetValueOrDefault.ToString + extension
                    Dim res = CoreData.SaveFile("madarek",
                                                filename,
                                                b,
                                                False)
                    ' An empty or Nothing result from SaveFile is treated as a failed save and
                    ' ends the upload without refreshing the gallery.
                    If String.IsNullOrEmpty(res) Then
                        Dispatcher.BeginInvoke(
                        Sub()
                            MessageBox.Show("ذخیره فایل انجام نشد",
                                     "",
                                     MessageBoxButton.OK, MessageBoxImage.Error)
                        End Sub)
                        Return
                    End If

                    Dispatcher.BeginInvoke(
                    Sub()
                        ' On success the gallery is reloaded for this case, so the new file
                        ' appears under the name it was stored with.
                        LoadCaseFiles(_caseId.GetValueOrDefault)
                    End Sub)
                Catch ex As Exception
                    ' The exception is logged in full, while the user only sees a generic message
                    ' without its details.
                    Logger.Log("SaveFile In Case Error : ", ex)
                    Dispatcher.BeginInvoke(
                    Sub()
                        MessageBox.Show("عملیات با خطا مواجه شد",
                                 "خطا",
                                 MessageBoxButton.OK, MessageBoxImage.Error)
                    End Sub)
                Finally
                    ' Finally also runs after the Return above and after a caught error, so the
                    ' button comes back on every path.
                    Dispatcher.BeginInvoke(
                    Sub()
                        _uploadButton.IsEnabled = True
                        _uploadButton.Opacity = 1
                    End Sub)
                End Try
            End Sub)
        End If
        e.Handled = True
    End Sub

    Private Sub LoadCaseLedger(ByVal caseId As Integer)

        ' The fetch runs off the UI thread, and ItemsSource and visibility are set only inside the
        ' dispatcher callback.
        System.Threading.ThreadPool.QueueUserWorkItem(
        Sub()
            Try
                Dim ledgers = CoreData.GetCaseLedger(caseId)
                Me.Dispatcher.BeginInvoke(New Action(
                Sub()
                    Me.lstCaseLedger.ItemsSource = ledgers

                    ' Exactly one of the list and its empty-state text ends up visible. A
                    ' non-empty result shows the list, while Nothing or zero items clears
                    ' ItemsSource and shows the placeholder.
                    If ledgers IsNot Nothing AndAlso ledgers.Count > 0 Then
                        Me.txtEmptyLedger.Visibility = Windows.Visibility.Collapsed
                        Me.lstCaseLedger.Visibility = Windows.Visibility.Visible
                    Else
                        Me.lstCaseLedger.ItemsSource = Nothing
                        Me.lstCaseLedger.Visibility = Windows.Visibility.Collapsed
                        Me.txtEmptyLedger.Visibility = Windows.Visibility.Visible
                    End If
                End Sub))
            Catch ex As Exception
                ' On a failed fetch the list keeps whatever it showed before, and only the error
                ' box appears.
                Dispatcher.BeginInvoke(New Action(
                Sub()
                    MessageBox.Show("بارگذاری لیست تراکنش های مالی پرونده با خطا مواجه شد" + vbCrLf + ex.Message,
                                    "خطا",
                                    MessageBoxButton.OK, MessageBoxImage.Error)
                End Sub))
            End Try
        End Sub)

    End Sub

    ''' <summary>
    ''' Same flow as LoadCaseLedger, for the case's letters, with txtEmptyLetter as the placeholder.
    ''' </summary>
    Private Sub LoadCaseLetters(ByVal caseId As Integer)

        System.Threading.ThreadPool.QueueUserWorkItem(
        Sub()
            Try
                Dim letters = CoreData.GetCaseLetters(caseId)
                Me.Dispatcher.BeginInvoke(New Action(
                Sub()
                    Me.lstCaseLetters.ItemsSource = letters

                    If letters IsNot Nothing AndAlso letters.Count > 0 Then
                        Me.txtEmptyLetter.Visibility = Windows.Visibility.Collapsed
                        Me.lstCaseLetters.Visibility = Windows.Visibility.Visible
                    Else
                        Me.lstCaseLetters.ItemsSource = Nothing
                        Me.lstCaseLetters.Visibility = Windows.Visibility.Collapsed
                        Me.txtEmptyLetter.Visibility = Windows.Visibility.Visible
                    End If
                End Sub))
            Catch ex As Exception
                Dispatcher.BeginInvoke(New Action(
                Sub()
                    MessageBox.Show("بارگذاری لیست مکاتبات پرونده با خطا مواجه شد" + vbCrLf + ex.Message,
                                    "خطا",
                                    MessageBoxButton.OK, MessageBoxImage.Error)
                End Sub))
            End Try
        End Sub)

    End Sub

    ''' <summary>
    ''' Same flow as LoadCaseLedger, for the case's persons, with txtEmptypersons as the
    ''' placeholder.
    ''' </summary>
    Private Sub LoadCasePersons(ByVal caseId As Integer)

        System.Threading.ThreadPool.QueueUserWorkItem(
        Sub()
            Try
                Dim persons = CoreData.GetCasePersons(caseId)
                Me.Dispatcher.BeginInvoke(New Action(
                Sub()
                    Me.lstCasePersons.ItemsSource = persons

                    If persons IsNot Nothing AndAlso persons.Count > 0 Then
                        Me.txtEmptypersons.Visibility = Windows.Visibility.Collapsed
                        Me.lstCasePersons.Visibility = Windows.Visibility.Visible
                    Else
                        Me.lstCasePersons.ItemsSource = Nothing
                        Me.lstCasePersons.Visibility = Windows.Visibility.Collapsed
                        Me.txtEmptypersons.Visibility = Windows.Visibility.Visible
                    End If
                End Sub))
            Catch ex As Exception
                Dispatcher.BeginInvoke(New Action(
                Sub()
                    MessageBox.Show("بارگذاری لیست اشخاص پرونده با خطا مواجه شد" + vbCrLf + ex.Message,
                                    "خطا",
                                    MessageBoxButton.OK, MessageBoxImage.Error)
                End Sub))
            End Try
        End Sub)

    End Sub

    Private Sub LoadJobs(Optional ByVal selectedValue As Integer? = Nothing)

        ' Returns early while a load is running, and also once the list is loaded unless a real
        ' job value is given. For example, after the first load, LoadJobs() and
        ' LoadJobs(EmptyItem) do nothing, while LoadJobs(42) fetches the list again and selects
        ' 42.
        If _jobsLoading OrElse (_jobsLoaded AndAlso
            (selectedValue Is Nothing OrElse selectedValue = DdlJobValueTypes.EmptyItem OrElse selectedValue = DdlJobValueTypes.LoadMoreItem)) Then
            Return
        End If

        ' Set on the UI thread before the worker starts, so a second call made meanwhile is turned
        ' away by the guard above.
        _jobsLoading = True
        ' Without a value the case's current job, set by LoadCaseInBackground, stays selected.
        If selectedValue IsNot Nothing Then _currentJobValue = selectedValue

        System.Threading.ThreadPool.QueueUserWorkItem(
        Sub()
            Try
                ' Each item carries its licence type in Tag, which cmbJobName_SelectionChanged reads.
                Dim items As List(Of ComboItem) = ComboSources.GetJobs()

                Dispatcher.BeginInvoke(
                Sub()
                    ' The stored value is reapplied only after the new items are in place, so it
                    ' can match one of them.
                    cmbJobName.ItemsSource = items
                    _jobsLoaded = True
                    _jobsLoading = False
                    If _currentJobValue IsNot Nothing Then
                        cmbJobName.SelectedValue = _currentJobValue
                    End If
                End Sub)
            Catch ex As Exception
                Dispatcher.BeginInvoke(
                Sub()
                    ' Only _jobsLoading is reset on failure, so a later call can try the load
                    ' again.
                    _jobsLoading = False
                    MessageBox.Show("لیست رسته های صنفی بارگذاری نشد" + vbCrLf + ex.Message,
                                    "خطا",
                                    MessageBoxButton.OK, MessageBoxImage.Error)
                End Sub)
            End Try
        End Sub)

    End Sub

    Private Sub onSaveCompleted(ByVal updateResponseData As ApiResponseDto(Of Integer))

        ' A Nothing response does nothing at all, so pnlActions keeps its current enabled state.
        If updateResponseData IsNot Nothing Then
            If updateResponseData.Success Then
                ' The returned id is stored before updateStatus runs, so the status display and
                ' later uploads see the saved case.
                _caseId = updateResponseData.Data
                updateStatus()
                MessageBox.Show("عملیات ذخیره سازی اطلاعات با موفقیت انجام شد", [String].Empty, MessageBoxButton.OK, MessageBoxImage.Information)
                ' pnlActions is re-enabled both on success and on a failure reported in the
                ' response.
                pnlActions.IsEnabled = True
                Return
            Else
                MessageBox.Show(updateResponseData.ErrorMessage, [String].Empty, MessageBoxButton.OK, MessageBoxImage.Error)
                pnlActions.IsEnabled = True
                Return
            End If
        End If

    End Sub

    Private Sub onSaveFailed(ByVal ex As Exception)

        ' When ex is Nothing, no message is shown and pnlActions is left as it was.
        If ex IsNot Nothing Then
            MessageBox.Show("عملیات ذخیره سازی اطلاعات با شکست مواجه شد" + vbCrLf + ex.Message, "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
            pnlActions.IsEnabled = True

        End If

    End Sub

#End Region

End Class
