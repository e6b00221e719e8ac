' Part of the case view that builds the case's letters, saves and removes payment ledger entries,
' and opens related tabs in the shell. GetCaseLetters returns a map from letter-type keys to
' factories. Each factory builds a new LetterView and fills it from caseData, _caseId and the four
' texts the caller supplies. SaveLedger and DeleteLedger call CoreData off the UI thread and keep
' the running task in _lastTask. They pass the returned debt balance back through the Dispatcher,
' where the form is reset, the ledger reloaded and updateStatus run. The Show methods give
' ShellView a title, a view factory and a key built from IDs.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class CaseView
    Inherits UserControl

#Region "Letters Processing"
    ''' <summary>
    ''' The four texts go into the letter bodies exactly as given, with no trimming or checks here.
    ''' personTitle appears in every letter. companyText and partnerText appear only in the
    ''' in-progress, authenticity and cancellation letters, and licenseTitle only in the in-progress
    ''' letter. No letter is built here; only the factories are created.
    ''' </summary>
    Private Function GetCaseLetters(ByVal personTitle As String, ByVal companyText As String, ByVal partnerText As String, ByVal licenseTitle As String) As Dictionary(Of String, Func(Of UserControl))


        Dim createExamIntroLetter As Func(Of UserControl) =
            Function()
                ' This letter and the lease letter call the LetterView constructor with Nothing,
                ' while the three certificate letters use the parameterless constructor.
                Dim letter As New LetterView(Nothing)

                letter.txtCaseId.Text = _caseId.ToString
                letter.PicName = _caseId.ToString
                ' Four of the five letters share this template file; only the lease letter names a
                ' different one.
                letter.LetterTemplate = "a5.doc"

                letter.cmbCorrespondent.Text = "مدیریت محترم آموزش و آزمون اتاق اصناف"
                letter.txtSubject.Text = "معرفی"
                ' The body is one concatenation of caseData fields in a fixed order. A Nothing
                ' string field adds nothing, since VB's & operator treats Nothing as an empty
                ' string.
                letter.txtContent.Text =
                        "احتراما بدینوسیله " & personTitle & " " & caseData.FirstName & " " & caseData.LastName & " فرزند " &
                        caseData.FatherName &
                        " به شماره شناسنامه " & caseData.Ssn & " صادره از " & caseData.BirthPlace & " متولد " &
                        caseData.BirthDate &
                        " به کد ملی " & caseData.NationalId & " با شناسه صنفی " & caseData.Barcode &
                        " جهت شرکت در آموزش و آزمون نظام صنفی به حضور معرفی می گردد." & vbNewLine &
                        vbNewLine & "مدارک پیوستی : " & vbNewLine &
                        "فیش واریزی به مبلغ 9000000 ریال به شماره حساب 1234567890123 بانک ملی " & vbNewLine &
                        "زمان و مکان : " & vbNewLine &
                        "روزهای شنبه تا سه شنبه از ساعت 13 خیابان نمونه ساختمان شماره 1"
                Return letter
            End Function

        ' This is the only letter that uses licenseTitle. Like the other certificate letters, it
        ' leaves cmbCorrespondent blank.
        Dim createInProgressLetter As Func(Of UserControl) =
            Function()
                Dim letter As New LetterView

                letter.txtCaseId.Text = _caseId.ToString
                letter.PicName = _caseId.ToString
                letter.LetterTemplate = "a5.doc"

                letter.cmbCorrespondent.Text = ""
                letter.txtSubject.Text = "گواهی در دست اقدام"
                ' No separator is placed between companyText and personTitle, or before
                ' partnerText. Any spacing has to come with those arguments.
                letter.txtContent.Text = "احتراما بدینوسیله به استحضار می رساند " & companyText & personTitle &
                    " " &
                    caseData.FirstName & " " & caseData.LastName & " به کد ملی " & caseData.NationalId & partnerText &
                    " متقاضی اخذ/تمدید پروانه کسب " & licenseTitle & " در رسته " & caseData.JobName & " با کد شغلی " &
                    caseData.JobCode & " برای واحد صنفی به آدرس " & caseData.WorkAddress & " پلاک " & caseData.WorkAddressNo &
                    "  پلاک ثبتی " & caseData.SabtNo & " به کدپستی " & caseData.PostalCode &
                    " می باشند که درخواست ایشان در سامانه در دست اقدام می باشد لذا این گواهی بنا به درخواست نامبرده صادر گردیده و ارزش دیگری ندارد." &
                    "شایان ذکر است مدت اعتبار این گواهی یک ماه می باشد."
                Return letter
            End Function

        Dim createAuthenticityLetter As Func(Of UserControl) =
            Function()
                Dim letter As New LetterView

                letter.txtCaseId.Text = _caseId.ToString
                letter.PicName = _caseId.ToString
                letter.LetterTemplate = "a5.doc"

                letter.cmbCorrespondent.Text = ""
                letter.txtSubject.Text = "گواهی اصالت پروانه کسب"
                ' The body has the same identification layout as the in-progress letter, but it
                ' opens with Barcode and IssueDate and ends with a confirmation sentence instead
                ' of the in-progress notice.
                letter.txtContent.Text = "احتراما بدینوسیله به استحضار می رساند اصالت پروانه کسب با شناسه صنفی " &
                    caseData.Barcode & " تاریخ صدور " &
                    caseData.IssueDate & " بنام " & companyText & personTitle & " " & caseData.FirstName & " " & caseData.LastName &
                    " به کد ملی " & caseData.NationalId & partnerText & " در رسته " & caseData.JobName & " با کد شغلی " &
                    caseData.JobCode & " برای واحد صنفی به آدرس " & caseData.WorkAddress & " پلاک " & caseData.WorkAddressNo &
                    "  پلاک ثبتی " & caseData.SabtNo & " به کدپستی " & caseData.PostalCode &
                    " مورد تایید این اتحادیه می باشد لذا این گواهی بنا به درخواست نامبرده صادر گردیده و ارزش دیگری ندارد."
                Return letter
            End Function

        Dim createCancellationLetter As Func(Of UserControl) =
            Function()
                Dim letter As New LetterView

                letter.txtCaseId.Text = _caseId.ToString
                letter.PicName = _caseId.ToString
                letter.LetterTemplate = "a5.doc"

                letter.cmbCorrespondent.Text = ""
                letter.txtSubject.Text = "گواهی ابطال پروانه کسب"
                ' The body differs from the authenticity letter only in its opening and closing
                ' sentences; the identification part between them uses the same fields in the same
                ' order.
                letter.txtContent.Text = "احتراما بدینوسیله به استحضار می رساند  پروانه کسب با شناسه صنفی " &
                    caseData.Barcode & " تاریخ صدور " &
                    caseData.IssueDate & " بنام " & companyText & personTitle & " " & caseData.FirstName & " " & caseData.LastName &
                    " به کد ملی " & caseData.NationalId & partnerText & " در رسته " & caseData.JobName & " با کد شغلی " &
                    caseData.JobCode & " برای واحد صنفی به آدرس " & caseData.WorkAddress & " پلاک " & caseData.WorkAddressNo &
                    "  پلاک ثبتی " & caseData.SabtNo & " به کدپستی " & caseData.PostalCode &
                    " بنا به درخواست صاحب پروانه ابطال و از این اتحادیه تسویه حساب گردید، " &
                    "لذا این گواهی بنا به درخواست نامبرده صادر گردیده و ارزش دیگری ندارد."
                Return letter
            End Function

        Dim createLeaseLetter As Func(Of UserControl) =
            Function()
                Dim letter As New LetterView(Nothing)

                letter.txtCaseId.Text = _caseId.ToString
                letter.PicName = _caseId.ToString
                letter.LetterTemplate = "ejare.doc"

                letter.cmbCorrespondent.Text = "دفاتر اسناد رسمی"
                letter.txtSubject.Text = "تعهد نامه اجاره نامه عادی"
                ' The body repeats the subject text followed by personTitle and the name; no other
                ' case fields are used.
                letter.txtContent.Text = "تعهد نامه اجاره نامه عادی " & personTitle & " " & caseData.FirstName & " " & caseData.LastName
                Return letter
            End Function

        ' Keyed by cmbLetterTemp's values. A factory runs when its tab is opened, so the letter
        ' reads caseData and _caseId as they are at that moment.
        Return New Dictionary(Of String, Func(Of UserControl)) From {{"EjarehNameh", createLeaseLetter}, {"AhkamTejarat", createExamIntroLetter}, {"Egdam", createInProgressLetter}, {"Esalat", createAuthenticityLetter}, {"Canceled", createCancellationLetter}}
    End Function

#End Region

#Region "Payment Ledger Processing"

    ''' <summary>
    ''' The DTO is built and CoreData.SaveLedger is called on a thread-pool task, so the UI thread
    ''' is not blocked while the save runs. _lastTask is overwritten on each call, so it refers only
    ''' to the most recent save or delete started from this view.
    ''' </summary>
    Private Sub SaveLedger(ByVal ledgerId As Integer?, ByVal caseId As Integer?, ByVal fullName As String, ByVal entryDate As String, ByVal description As String, ByVal debit As Integer, ByVal credit As Integer, ByVal userName As String)
        _lastTask = Task.Run(
            Sub()
                Try
                    Dim entry As New LedgerDto With {
                        .LedgerId = ledgerId,
                        .CaseId = caseId,
                        .FullName = fullName,
                        .EntryDate = entryDate,
                        .Description = description,
                        .Debit = debit,
                        .Credit = credit,
                        .UserName = userName}
                    ' CoreData.SaveLedger returns the debt balance after the save. The dispatcher
                    ' callback stores this save's own balance in the field.
                    Dim balance = CoreData.SaveLedger(entry)

                    ' WPF controls and the view's fields are touched only inside BeginInvoke,
                    ' which queues the work on the UI thread. BeginInvoke returns at once, so the
                    ' task completes without waiting for this block to run.
                    Me.Dispatcher.BeginInvoke(
                        New Action(
                            Sub()
                                ' _LedgerId is reset along with the input boxes, so the form holds
                                ' no selected entry after a successful save.
                                _debtBalance = balance
                                _LedgerId = Nothing
                                cmbDescription.Text = ""
                                txtamount.Text = ""
                                ' "N0" formats with group separators and no decimals under the
                                ' current culture; for example, 1234567 becomes 1,234,567 under an
                                ' English culture.
                                txtDebtBalance.Text = _debtBalance.ToString("N0")
                                MessageBox.Show("عملیات ذخیره سازی اطلاعات با موفقیت انجام شد", "", MessageBoxButton.OK, MessageBoxImage.Information)
                                Overlay.Visibility = Windows.Visibility.Hidden
                                ' The reload uses the _caseId field rather than the caseId
                                ' argument. updateStatus runs after _debtBalance has already been
                                ' set to this save's balance.
                                LoadCaseLedger(_caseId)
                                updateStatus()
                            End Sub))
                Catch ex As Exception
                    ' The Catch covers only building the DTO and the CoreData call. An exception
                    ' inside the success callback happens later on the UI thread and is not caught
                    ' here. The failure message also goes through the Dispatcher, because this
                    ' code runs off the UI thread.
                    Me.Dispatcher.BeginInvoke(
                        New Action(
                            Sub()
                                MessageBox.Show(
                                    "عملیات ذخیره سازی اطلاعات با شکست مواجه شد" & vbCrLf &
                                    ex.Message, "خطا", MessageBoxButton.OK, MessageBoxImage.Hand)
                            End Sub))
                End Try
            End Sub)
    End Sub

    ''' <summary>
    ''' Follows the same pattern as SaveLedger: CoreData.DeleteLedger returns the new balance, and
    ''' the UI-thread callback stores and shows it.
    ''' </summary>
    Private Sub DeleteLedger(ByVal ledgerId As Integer)
        _lastTask = Task.Run(
            Sub()
                Try
                    Dim balance = CoreData.DeleteLedger(ledgerId)

                    Me.Dispatcher.BeginInvoke(
                        New Action(
                            Sub()
                                _debtBalance = balance
                                _LedgerId = Nothing
                                ' Unlike a save, a delete also clears the entry date and shows no
                                ' success message.
                                txtEntryDate.Text = ""
                                cmbDescription.Text = ""
                                txtamount.Text = ""
                                txtDebtBalance.Text = _debtBalance.ToString("N0")
                                Overlay.Visibility = Windows.Visibility.Hidden

                                LoadCaseLedger(_caseId)
                                updateStatus()

                            End Sub))
                Catch ex As Exception
                    Me.Dispatcher.BeginInvoke(
                        New Action(
                            Sub()
                                MessageBox.Show(
                                    "عملیات حذف اطلاعات با شکست مواجه شد" & vbCrLf &
                                    ex.Message, "خطا", MessageBoxButton.OK, MessageBoxImage.Hand)
                            End Sub))
                End Try
            End Sub)
    End Sub

#End Region

#Region "Person Processing"

    Private Sub ShowLetterView(ByVal letterId As Integer)
        ' The key carries the letter ID, so each letter has its own key. The LetterView is created
        ' by the lambda, not by this method.
        ShellView.RequestOpenTab("نامه :" & letterId.ToString(), Function() New LetterView(letterId), "Letter_" & letterId)
    End Sub

    ''' <summary>
    ''' The role picks the person's table in PersonView. The tab key is the one PersonView closes
    ''' after a delete.
    ''' </summary>
    Private Sub ShowPersonView(ByVal person As PersonDto)
        ' The key adds PersonId to CaseId, so two people in the same case get separate keys. Their
        ' titles carry only the case ID, so those tabs show the same title.
        ShellView.RequestOpenTab("اشخاص مرتبط :" & person.CaseId.ToString(),
                                 Function() New PersonView(person.CaseId, person.PersonId, person.RoleType),
                                 "person_" & person.CaseId.ToString() & "_" & person.PersonId.ToString())
    End Sub

    ''' <summary>
    ''' The tab title and key both carry the case ID, so each case gets its own statement tab.
    ''' </summary>
    Private Sub ShowReportView(document As System.Windows.Documents.FlowDocument)
        ' The & operator turns _caseId into text for both the title and the key. The factory
        ' captures the same FlowDocument reference that was passed in.
        ShellView.RequestOpenTab(" صورتحساب" & _caseId, Function() New ReportView(document), "report1_" & _caseId)
    End Sub

#End Region


End Class
