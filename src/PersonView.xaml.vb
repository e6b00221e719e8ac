' Shows and edits one person attached to a case, loading and saving through CoreData on
' thread-pool workers and applying results on the UI dispatcher. The constructor opens in edit
' mode when a person ID is given, which starts LoadCasePerson, and otherwise in new mode with
' default selections. Saving validates the form, builds a PersonDto, and stores the returned ID,
' role and national ID in fields that delete, the avatar and the letter tabs read later. Letters
' are built from personData and caseData, so they open only after a load or save has filled them.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading

Public Class PersonView

    ''' <summary>
    ''' The case, person and role keys are Nothing until known. A new person has no _personId until
    ''' the first save returns one, and the delete call and the tab keys read these fields.
    ''' </summary>
    Private _caseId As Integer?
    Private _personId As Integer?
    Private _roleType As Integer?

    ''' <summary>
    ''' Holds the person this view was opened for. LoadCasePerson drops its result when the ID it
    ''' loaded differs from this value.
    ''' </summary>
    Private _currentPersonId As Integer
    ''' <summary>
    ''' Read lazily by the avatar's lambda, so the avatar follows whatever national ID the last load
    ''' or save stored here.
    ''' </summary>
    Private _nationalId As String

    ''' <summary>
    ''' Written on thread-pool workers in LoadCasePerson and the save handler, and read on the UI
    ''' thread by the letter handler. personData is replaced by the form values on each save.
    ''' </summary>
    Private caseData As CaseDto
    Private personData As PersonDto
    Private Avatar As AvatarControl

    Public Sub New(Optional ByVal caseId As Integer? = Nothing, Optional ByVal personId As Integer? = Nothing, Optional roleType As Integer? = Nothing)

        InitializeComponent()

        ' Item sources are bound before any SelectedValue is set below or in LoadCasePerson,
        ' because a combo box can only select a value that exists among its items.
        cmbGender.ItemsSource = ComboSources.GetGender
        cmbEducation.ItemsSource = ComboSources.GetEducation
        cmbSerial3.ItemsSource = ComboSources.GetSerial3
        cmbRoleType.ItemsSource = ComboSources.GetRoleType
        cmbPersonLetterTemp.ItemsSource = ComboSources.GetPersonLetterTemp

        _caseId = caseId
        _roleType = roleType
        lblcaseId.Text = caseId.ToString


        ' The function runs when the avatar needs the ID, not now. It therefore sees the value set
        ' later by a load or save instead of the empty one at construction.
        Avatar = New AvatarControl(imgAvatar, "pics", Function() _nationalId)

        ' Edit mode needs caseId and roleType too, because their Value is read. The role combo is
        ' locked because the role is part of the person's key.
        If personId.HasValue Then
            _personId = personId
            _currentPersonId = personId.Value
            LoadCasePerson(caseId.Value, personId.Value, roleType.Value)
            cmbRoleType.IsEnabled = False
        Else
            'set default values
            cmbGender.SelectedValue = 1
            ' New mode preselects gender 1 and role 3 and leaves the role editable until the first
            ' save. Focus is queued at Input priority because the text box is not yet shown while
            ' the constructor runs.
            cmbRoleType.SelectedValue = 3
            'enable roletype comobox
            cmbRoleType.IsEnabled = True
            'set focus on first name
            Me.Dispatcher.BeginInvoke(DispatcherPriority.Input, New Action(Sub() txtFirstName.Focus()))

        End If
    End Sub

    Private Sub btnAvartarMenu_Click(sender As Object, e As RoutedEventArgs) Handles btnAvartarMenu.Click
        Avatar.ShowMenu()
    End Sub

    ''' <summary>
    ''' Fetches the case and the person off the UI thread, then copies the person into the controls
    ''' through the dispatcher, because WPF controls may only be touched on their own thread.
    ''' </summary>
    Private Sub LoadCasePerson(caseId As Integer, personId As Integer, roleType As Integer)
        ThreadPool.QueueUserWorkItem(Sub()

                                         ' A failure in either fetch lands here and is reported as
                                         ' a load failure. Failures while filling the controls are
                                         ' caught separately and reported as an update failure.
                                         Try
                                             'get case info
                                             caseData = CoreData.GetCase(caseId)

                                             'get person info from database
                                             personData = CoreData.GetCasePerson(caseId, personId, roleType)

                                             Me.Dispatcher.BeginInvoke(Sub()

                                                                           ' The lambda captured personId when the load
                                                                           ' started. If the view now points at another person,
                                                                           ' the stale result is thrown away.
                                                                           If personId <> _currentPersonId Then Return

                                                                           Try
                                                                               ' A null person from CoreData leaves the form
                                                                               ' unchanged and shows no message.
                                                                               If Not personData Is Nothing Then
                                                                                   _caseId = personData.CaseId
                                                                                   txtFullName.Text = personData.FirstName + " " + personData.LastName
                                                                                   cmbRoleType.SelectedValue = personData.RoleType
                                                                                   cmbGender.SelectedValue = personData.Gender
                                                                                   txtFirstName.Text = personData.FirstName
                                                                                   txtLastName.Text = personData.LastName
                                                                                   txtFatherName.Text = personData.FatherName
                                                                                   ' Setting the national ID raises
                                                                                   ' txtNationalId_TextChanged, which may fill the
                                                                                   ' birth place and move focus to the birth date. The
                                                                                   ' stored birth place set two lines below overwrites
                                                                                   ' that derived value, so this order keeps the saved
                                                                                   ' data.
                                                                                   txtNationalId.Text = personData.NationalId
                                                                                   txtBirthDate.Text = personData.BirthDate
                                                                                   txtBirthPlace.Text = personData.BirthPlace
                                                                                   txtMobile.Text = personData.Mobile
                                                                                   txtHomePhone.Text = personData.HomePhone
                                                                                   txtSsn.Text = personData.Ssn
                                                                                   txtSerial1.Text = personData.Serial1
                                                                                   txtSerial2.Text = personData.Serial2
                                                                                   cmbSerial3.SelectedValue = personData.Serial3
                                                                                   cmbEducation.SelectedValue = personData.Education
                                                                                   ' _nationalId must be set before Avatar.Load, since
                                                                                   ' the avatar reads it through the lambda given in
                                                                                   ' the constructor.
                                                                                   _nationalId = personData.NationalId
                                                                                   Me.Avatar.Load()
                                                                               End If

                                                                           Catch ex As Exception
                                                                               Me.Dispatcher.BeginInvoke(Sub() MessageBox.Show("اطلاعات پرونده به روزرسانی نشد" + vbNewLine + ex.Message, "خطا", MessageBoxButton.OK, MessageBoxImage.Error))
                                                                           End Try

                                                                       End Sub)

                                         Catch ex As Exception
                                             Me.Dispatcher.BeginInvoke(Sub() MessageBox.Show("اطلاعات پرونده بارگذاری نشد" + vbNewLine + ex.Message, "خطا", MessageBoxButton.OK, MessageBoxImage.Error))
                                         End Try

                                     End Sub)


    End Sub

    ''' <summary>
    ''' The button stays disabled until a validation failure, a preparation error, or the background
    ''' save's success or failure handler turns it back on. This stops a second click from queuing a
    ''' second save.
    ''' </summary>
    Private Sub BtnSave_Click(sender As Object, e As RoutedEventArgs) Handles BtnSave.Click

        BtnSave.IsEnabled = False

        ' Validation and building the DTO share one Try. An exception from Convert.ToInt32 on a
        ' combo value is therefore shown as a preparation error and re-enables the button.
        Try

            'validations

            Dim errors = New List(Of String)

            ' Every missing field is collected before any message, so one dialog lists them all.
            ' Text made only of spaces counts as missing because of the Trim check.
            If cmbGender.SelectedValue Is Nothing Then
                errors.Add("جنسیت")
            End If

            If String.IsNullOrEmpty(txtFirstName.Text) OrElse txtFirstName.Text.Trim() = "" Then
                errors.Add("نام")
            End If

            If String.IsNullOrEmpty(txtLastName.Text) OrElse txtLastName.Text.Trim() = "" Then
                errors.Add("نام خانوادگی")
            End If

            If String.IsNullOrEmpty(txtFatherName.Text) OrElse txtFatherName.Text.Trim() = "" Then
                errors.Add("نام پدر")
            End If

            If String.IsNullOrEmpty(txtNationalId.Text) OrElse txtNationalId.Text.Trim() = "" Then
                errors.Add("کد ملی")
            End If

            If String.IsNullOrEmpty(txtBirthDate.Text) OrElse txtBirthDate.Text.Trim() = "" Then
                errors.Add("تاریخ تولد")
            End If

            If String.IsNullOrEmpty(txtBirthPlace.Text) OrElse txtBirthPlace.Text.Trim() = "" Then
                errors.Add("محل تولد")
            End If

            If errors.Count > 0 Then
                ' For example, a missing first name and birth place give the header, a blank line,
                ' then two lines each starting with an asterisk.
                Dim errText = "لطفا فیلدهای مشخص شده در زیر تکمیل نمایید :" + vbNewLine + vbNewLine
                For Each err As String In errors
                    errText = errText + "* " + err + vbNewLine
                Next

                MessageBox.Show(errText, "خطای اعتبارسنجی", MessageBoxButton.OK,
                                MessageBoxImage.Exclamation)
                BtnSave.IsEnabled = True
                Return
            End If

            'prepaer data
            personData = New PersonDto() With {
                .CaseId = _caseId,
                .PersonId = _personId,
                .RoleType = If(cmbRoleType.SelectedValue Is Nothing, 0, Convert.ToInt32(cmbRoleType.SelectedValue)),
                .Gender = If(cmbGender.SelectedValue Is Nothing, 0, Convert.ToInt32(cmbGender.SelectedValue)),
                .FirstName = txtFirstName.Text,
                .LastName = txtLastName.Text,
                .FatherName = txtFatherName.Text,
                .NationalId = txtNationalId.Text,
                .BirthDate = txtBirthDate.Text,
                .BirthPlace = txtBirthPlace.Text,
                .Mobile = txtMobile.Text,
                .HomePhone = txtHomePhone.Text,
                .Ssn = txtSsn.Text,
                .Serial1 = txtSerial1.Text,
                .Serial2 = txtSerial2.Text,
                .Serial3 = cmbSerial3.Text,
                .Education = If(cmbEducation.SelectedValue Is Nothing, 0, Convert.ToInt32(cmbEducation.SelectedValue))
            }
        Catch ex As Exception
            ' ChrW(&H200C) is a zero-width non-joiner, which keeps the two parts of the Persian
            ' compound word apart without a visible space.
            MessageBox.Show("خطا در آماده" & ChrW(&H200C) & "سازی اطلاعات:" + vbNewLine + ex.Message, "خطا", MessageBoxButton.OK,
                               MessageBoxImage.Error)
            BtnSave.IsEnabled = True
            Return
        End Try

        ' The save runs on a worker and reads the personData built above. Fields are updated
        ' there, and only the UI changes are sent through the dispatcher.
        ThreadPool.QueueUserWorkItem(Sub()

                                         Try
                                             ' The returned ID replaces _personId, so a newly
                                             ' created person gets the key that delete and the
                                             ' letter tab keys need.
                                             _personId = CoreData.SaveCasePerson(personData)
                                             ' Delete and letters also need the saved role and the case.
                                             _roleType = personData.RoleType
                                             ' A person created in new mode never ran
                                             ' LoadCasePerson, so the case is fetched once here
                                             ' and later saves reuse it. _caseId must have a value
                                             ' at this point.
                                             If caseData Is Nothing Then caseData = CoreData.GetCase(_caseId.Value)
                                             _nationalId = personData.NationalId

                                             Me.Dispatcher.BeginInvoke(Sub()
                                                                           ' The saved role is part of the person's key, so it is locked as for an opened person.
                                                                           cmbRoleType.IsEnabled = False
                                                                           MessageBox.Show("عملیات ذخیره سازی اطلاعات با موفقیت انجام شد", "", MessageBoxButton.OK,
                                                                                           MessageBoxImage.Information)
                                                                           BtnSave.IsEnabled = True
                                                                       End Sub)

                                         Catch ex As Exception
                                             Me.Dispatcher.BeginInvoke(Sub()

                                                                           MessageBox.Show("عملیات ذخیره سازی اطلاعات با شکست مواجه شد" + vbNewLine + ex.Message, "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
                                                                           BtnSave.IsEnabled = True
                                                                       End Sub)
                                         End Try

                                     End Sub)
    End Sub

    Private Sub btnDelete_Click(sender As Object, e As RoutedEventArgs) Handles btnDelete.Click

        ' An unsaved person has no _personId, so the click does nothing.
        If _personId Is Nothing Then Return
        If MessageBox.Show("آیا می خواهید اطلاعات این شخص را از پرونده حذف کنید؟", "توجه", MessageBoxButton.YesNo,
                             MessageBoxImage.Exclamation) = MessageBoxResult.No Then
            Return
        End If
        ' The button is only re-enabled on failure. After a successful delete the tab is closed
        ' instead.
        btnDelete.IsEnabled = False

        ThreadPool.QueueUserWorkItem(Sub()

                                         Try
                                             ' Any key still Nothing is sent as 0.
                                             CoreData.DeleteCasePerson(If(_caseId, 0), If(_personId, 0), If(_roleType, 0))
                                             Me.Dispatcher.BeginInvoke(Sub()

                                                                           MessageBox.Show("عملیات حذف اطلاعات با موفقیت انجام شد", "", MessageBoxButton.OK,
                                                                                           MessageBoxImage.Information)

                                                                           ' The tab key is built from the same two IDs; for
                                                                           ' example, case 12 and person 34 give person_12_34.
                                                                           ShellView.RequestCloseTab("person_" + _caseId.ToString() + "_" + _personId.ToString())
                                                                       End Sub)

                                         Catch ex As Exception
                                             Me.Dispatcher.BeginInvoke(Sub()

                                                                           MessageBox.Show("عملیات حذف اطلاعات با شکست مواجه شد" + vbNewLine + ex.Message, "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
                                                                           btnDelete.IsEnabled = True
                                                                       End Sub)
                                         End Try

                                     End Sub)

    End Sub

    Private Sub btnAddLetter_Click(sender As Object, e As RoutedEventArgs) Handles btnAddLetter.Click

        ' Letters need a case ID and a saved person. Without them, nothing opens.
        If Not _caseId.HasValue OrElse personData Is Nothing Then
            ' The letter bodies read personData and caseData, so both a case ID and a loaded or
            ' saved person are required first.
            MessageBox.Show("قبل از ذخیره اطلاعات امکان صدور نامه وجود ندارد", "", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If
        If cmbPersonLetterTemp.SelectedValue Is Nothing Then
            MessageBox.Show("ابتدا نوع نامه را انتخاب کنید", "خطا", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If

        ' personData comes from the last load or save, and caseData from LoadCasePerson or the first save.
        Dim genderText = FixInput.GenderTitle(personData.Gender)
        ' The gender, license and grade titles are computed once before the Select Case and
        ' captured by whichever tab-building lambda runs.
        Dim licText = FixInput.LicenseType(caseData.LicenseType)
        Dim gradeText = FixInput.Grade(caseData.Grade)


        ' The selected template value picks the correspondent, subject and body, and a value
        ' matching no Case opens nothing. Each tab key ends with the case and person IDs, for
        ' example Letter_Behdasht_12_34, and ?. turns a missing ID into an empty part.
        Select Case cmbPersonLetterTemp.SelectedValue.ToString()
            Case "Behdasht"
                ShellView.RequestOpenTab("استعلام بهداشت",
                                         Function()

                                             ' The LetterView is built inside the function passed
                                             ' to RequestOpenTab. Its fields read personData and
                                             ' caseData when that function is called, not when the
                                             ' button is clicked.
                                             Dim result = New LetterView()
                                             result.txtCaseId.Text = _caseId.ToString()
                                             result.PicName = personData.NationalId.ToString()
                                             result.LetterTemplate = "a5.doc"
                                             result.cmbCorrespondent.Text = "مرکز بهداشت شهرستان تبریز"
                                             result.txtSubject.Text = "استعلام بهداشت واحد صنفی"
                                             ' JobCode is joined with & rather than +, since &
                                             ' always concatenates as text while + with a
                                             ' non-string operand attempts numeric addition.
                                             result.txtContent.Text = "احتراما بدینوسیله به استحضار می رساند " + genderText + " " + personData.FirstName + " " _
                                                                          + personData.LastName + " به کد ملی " _
                                                                          + personData.NationalId + " متقاضی اخذ/تمدید پروانه کسب " _
                                                                          + licText + " با درجه صنفی " _
                                                                          + gradeText + " در رسته " _
                                                                          + caseData.JobName + " با کد شغلی " _
                                                                          & caseData.JobCode & " برای واحد صنفی به آدرس " _
                                                                          + caseData.WorkAddress + " پلاک " _
                                                                          + caseData.WorkAddressNo + "  پلاک ثبتی " _
                                                                          + caseData.SabtNo + " به کدپستی " _
                                                                          + caseData.PostalCode + " و نام واحد صنفی " _
                                                                          + caseData.BrandName + " می باشند لذا خواهشمند است نسبت به ارسال نتیجه استعلام بهداشت نامبرده به این اتحادیه اقدامات لازم را معمول فرمائید. "

                                             Return result
                                         End Function, "Letter_Behdasht_" + _caseId?.ToString() + "_" + _personId?.ToString())

            Case "AzmonFani"
                ShellView.RequestOpenTab("آزمون فنی",
                                         Function()

                                             ' This uses the same template file and picture name
                                             ' as the health letter. The body needs only the names
                                             ' and national ID, plus the job name from the case.
                                             Dim result = New LetterView()
                                             result.txtCaseId.Text = _caseId.ToString()
                                             result.PicName = personData.NationalId.ToString()
                                             result.LetterTemplate = "a5.doc"
                                             result.cmbCorrespondent.Text = "اداره کل آموزش فنی و حرفه ای استان"
                                             result.txtSubject.Text = "معرفی به آزمون"
                                             result.txtContent.Text = "احتراما بدینوسیله به استحضار می رساند " + genderText + " " + personData.FirstName + " " _
                                                                          + personData.LastName + " به کد ملی " _
                                                                          + personData.NationalId + " جهت آزمون در رسته " _
                                                                          + caseData.JobName + " به حضور معرفی می گردند " _
                                                                          + "لذا خواهشمند است نسبت به ارسال نتیجه آزمون فنی نامبرده به این اتحادیه اقدامات لازم را معمول فرمائید."

                                             Return result
                                         End Function, "Letter_AzmonFani_" + _caseId?.ToString() + "_" + _personId?.ToString())

            Case "AhkamTejarat"
                ShellView.RequestOpenTab("احکام تجارت",
                                         Function()

                                             Dim result = New LetterView()
                                             result.txtCaseId.Text = _caseId.ToString()
                                             result.PicName = personData.NationalId.ToString()
                                             result.LetterTemplate = "a5.doc"
                                             result.cmbCorrespondent.Text = "مدیریت محترم آموزش و آزمون اتاق اصناف"
                                             result.txtSubject.Text = "معرفی"
                                             ' This body uses & throughout and adds the father
                                             ' name, birth certificate number, birth place and
                                             ' date, and the case barcode. Fixed lines separated
                                             ' by vbCrLf follow it.
                                             result.txtContent.Text = "احتراما بدینوسیله " & genderText & " " & personData.FirstName & " " _
                                                 & personData.LastName & " فرزند " & personData.FatherName & " به شماره شناسنامه " & personData.Ssn & " صادره از " & personData.BirthPlace & " متولد " & personData.BirthDate & " به کد ملی " _
                                                 & personData.NationalId & " با شناسه صنفی " & caseData.Barcode & " جهت شرکت در آموزش و آزمون نظام صنفی به حضور معرفی می گردد." & vbCrLf _
                                                 & vbCrLf _
                                                 & "مدارک پیوستی : " & vbCrLf _
                                                 & "فیش واریزی به مبلغ 9000000 ریال به شماره حساب 0100000000001 بانک ملی " & vbCrLf _
                                                 & "زمان و مکان : " & vbCrLf _
                                                 & "روزهای شنبه تا سه شنبه از ساعت 14 خیابان نمونه ساختمان اتاق اصناف"

                                             Return result
                                         End Function,
                                         "Letter_AhkamTejarat_" + _caseId?.ToString() + "_" + _personId?.ToString())
        End Select
    End Sub

    ''' <summary>
    ''' Shared by six digit-only boxes: a typed character that is not a digit is marked handled and
    ''' never reaches the box. Char.IsDigit accepts any Unicode decimal digit, so Persian digits
    ''' pass too. Pasting does not raise this event, which is why the birth-date handler filters
    ''' digits again.
    ''' </summary>
    Private Sub txtBirthDate_PreviewTextInput(sender As Object, e As TextCompositionEventArgs) Handles _
                txtNationalId.PreviewTextInput, txtBirthDate.PreviewTextInput,
                txtMobile.PreviewTextInput,
                txtHomePhone.PreviewTextInput,
                txtSsn.PreviewTextInput,
                txtSerial1.PreviewTextInput
        If Not Char.IsDigit(e.Text, 0) Then e.Handled = True
    End Sub

    Private Sub txtBirthDate_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtBirthDate.TextChanged
        ' Setting tb.Text below raises this handler again. On that pass formatted equals the text,
        ' so the If is skipped and the recursion stops.
        Dim tb = DirectCast(sender, TextBox)
        ' The caret is counted in digits, so slashes already in the box are not counted twice.
        Dim selStart = tb.Text.Substring(0, tb.SelectionStart).Count(AddressOf Char.IsDigit)

        ' Get only digits
        Dim digitsOnly As String = ""
        For Each c As Char In tb.Text
            If Char.IsDigit(c) Then
                digitsOnly += c
            End If
        Next

        ' Limit to 8 digits (YYYYMMDD)
        If digitsOnly.Length > 8 Then
            digitsOnly = digitsOnly.Substring(0, 8)
        End If

        ' Format as YYYY/MM/DD
        Dim formatted As String = ""
        ' For example, digits 140205 become 1402/05 and 14020515 becomes 1402/05/15. Up to four
        ' digits stay unformatted.
        Select Case digitsOnly.Length
            Case 0 To 4
                formatted = digitsOnly
            Case 5 To 6
                formatted = digitsOnly.Substring(0, 4) + "/" + digitsOnly.Substring(4)
            Case 7 To 8
                formatted = digitsOnly.Substring(0, 4) + "/" + digitsOnly.Substring(4, 2) + "/" + digitsOnly.Substring(6)
        End Select

        ' Update TextBox
        If formatted <> tb.Text Then
            ' Calculate new cursor position based on added "/" characters
            Dim cursorOffset As Integer = 0
            ' The offset counts the slashes placed before the caret: none within the first four
            ' digits, one within digits five and six, and two after that. For example, if the box
            ' shows 1402/05 and a 1 is typed at the end, seven digits precede the caret. The text
            ' becomes 1402/05/1 and the caret goes to 7 + 2 = 9, the end.
            If selStart <= 4 Then
                cursorOffset = 0
            ElseIf selStart <= 6 Then
                cursorOffset = 1
            Else
                cursorOffset = 2
            End If

            tb.Text = formatted
            tb.SelectionStart = selStart + cursorOffset

            ' Ensure cursor does not land on a "/" character
            If tb.SelectionStart < tb.Text.Length AndAlso tb.Text(tb.SelectionStart) = "/" Then
                ' A caret that lands just before a slash, as with selStart 4 in 1402/0, is moved
                ' past it to 5.
                tb.SelectionStart += 1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True when every character is in the Arabic block U+0600 to U+06FF, a space, or a
    ''' zero-width non-joiner, and an empty string returns True. Persian digits fall inside the
    ''' block and pass, while a Latin letter or an ASCII digit makes it False.
    ''' </summary>
    Private Function IsPersianText(text As String) As Boolean
        For Each c As Char In text
            Dim code As Integer = AscW(c)
            If code >= &H600 AndAlso code <= &H6FF Then
                ' Arabic/Persian unicode range (basic)
                Continue For
            End If
            If c = " "c OrElse c = ChrW(&H200C) Then Continue For ' allow space and ZWNJ
            Return False
        Next
        Return True
    End Function

    Private Sub txtNationalId_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtNationalId.TextChanged
        Dim txtBox = DirectCast(sender, TextBox)

        ' Below ten characters the birth place is cleared, so it never keeps a value derived from
        ' an earlier, longer ID.
        If txtBox.Text.Length < 10 Then
            txtBirthPlace.Text = ""
            Return
        End If

        ' Only a valid ID moves focus to the birth date and fills the birth place from
        ' NationalId.GetIssuePlace. An invalid input of ten or more characters clears the birth
        ' place.
        If NationalId.IsValid(txtBox.Text) Then
            txtBirthDate.Focus()
            txtBirthPlace.Text = NationalId.GetIssuePlace(txtBox.Text)
        Else
            txtBirthPlace.Text = ""
        End If
    End Sub

End Class
