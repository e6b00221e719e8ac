' Handles the user actions of the case screen: issuing letters, adding, editing and deleting
' ledger entries, opening related-person tabs, changing the case status, and loading the detail
' tabs on first view. Letters, new ledger entries and related persons require a saved case
' (_caseId has a value), and the work is then handed to helpers such as SaveCase, SaveLedger,
' DeleteLedger, the Load methods and ShellView.RequestOpenTab. The ledger overlay shares its state
' through _LedgerId: OpenSelectedLedger sets it to edit a row, CloseOverlay_Click clears it, and
' btnSaveLedger_Click passes it to SaveLedger. Input handlers filter keystrokes and reformat the
' date boxes, and updateStatus rebuilds the summary cards from the current field values.
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Threading
Imports System.Text

Partial Public Class CaseView
    Inherits UserControl

    ''' <summary>
    ''' Runs three guards in order before any text is built: the case must be saved, an unsettled
    ''' debt blocks letters only while TglDebit is checked, and a template must be chosen. The
    ''' chosen template value then decides which tab is opened.
    ''' </summary>
    Private Sub btnAddLetter_Click(sender As Object, e As RoutedEventArgs) Handles btnAddLetter.Click
        If Not _caseId.HasValue Then
            MessageBox.Show("قبل از ذخیره اطلاعات پرونده امکان صدور نامه وجود ندارد", "",
               MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        If TglDebit.IsChecked AndAlso _debtBalance > 0 Then
            MessageBox.Show("توجه...! این  پرونده دارای بدهی تسویه نشده است" & vbCrLf & "قبل از تسویه بدهی امکان صدور نامه وجود ندارد", "",
                        MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        If cmbLetterTemp.SelectedValue Is Nothing Then
            MessageBox.Show("ابتدا نوع نامه را انتخاب کنید", "خطا",
                   MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        Dim gender = FixInput.GenderTitle(caseData.Gender)
        Dim licenseType = FixInput.LicenseType(caseData.LicenseType)
        Dim grade = FixInput.Grade(caseData.Grade)

        ' --------------------------------------------------
        ' 1. اطلاعات شرکت (در صورت وجود)
        ' --------------------------------------------------
        Dim companyText As String = ""

        ' Only LegalType 2 adds a company prefix (name, company id, then the words introducing the
        ' manager); otherwise companyText stays empty and simply vanishes from every concatenation
        ' below.
        If caseData IsNot Nothing AndAlso caseData.LegalType = 2 Then
            companyText = caseData.CompanyName & " با شناسه ملی " & caseData.CompanyId & " و مدیرعامل "
        End If

        ' --------------------------------------------------
        ' 2. اطلاعات شرکا
        ' --------------------------------------------------
        Dim partnerText As String = ""

        ' Builds one phrase for all partners, starting with a joining word. A comma follows every
        ' partner except the last two, the joining word goes between the last two, and nothing
        ' follows the last. With three partners A, B and C the result reads ' و A، B و C'; with
        ' one partner no separator is added.
        If caseData IsNot Nothing AndAlso caseData.Partners IsNot Nothing AndAlso caseData.Partners.Count > 0 Then
            Dim sb As New StringBuilder()

            sb.Append(" و ")
            For i As Integer = 0 To caseData.Partners.Count - 1
                Dim p = caseData.Partners(i)
                ' Trim removes the stray space when either name part is empty.
                Dim name = $"{p.FirstName} {p.LastName}".Trim()

                sb.AppendFormat("{0} {1} به کد ملی {2}",
                                FixInput.GenderTitle(p.Gender),
                                name,
                                p.NationalId)

                ' جداکننده‌ها
                If i < caseData.Partners.Count - 2 Then
                    sb.Append("، ")
                ElseIf i = caseData.Partners.Count - 2 Then
                    sb.Append(" و ")
                End If
            Next

            partnerText = sb.ToString()
        End If

        ' The texts above feed the templates: LetterContentBuilder takes them as title, suffix after
        ' the national id, licence type and grade; GetCaseLetters as its four intro arguments.
        Dim letterTexts As New LetterContentBuilder(Nothing) With {.Owner = Me, .PersonTitle = companyText & gender, .NationalIdSuffix = partnerText, .LicenseTitle = licenseType, .GuildDegree = grade}
        ' The dictionary is built once here, so the cases below that index it all share the same
        ' texts; a key missing from it would throw when that tab's function runs.
        Dim caseLetters = GetCaseLetters(gender, companyText, partnerText, licenseType)

        ' Each case passes a function rather than the content, so a letter is built only when
        ' RequestOpenTab calls it; the third argument joins the letter type with _caseId.
        Select Case cmbLetterTemp.SelectedValue.ToString
            Case "Tagaza"
                ShellView.RequestOpenTab("تقاضانامه",
                   Function()
                       ' Makes a copy of letterTexts with a trailing space on the partner suffix,
                       ' so the shared builder stays unchanged for the other cases.
                       Return (New LetterContentBuilder(letterTexts) With {.Owner = Me, .NationalIdSuffix = partnerText & " "}).PersianLetterContent()
                   End Function,
                   "Letter_Tagaza_" & _caseId)

            Case "Behdasht"
                ShellView.RequestOpenTab("استعلام بهداشت",
                    Function()
                        Return letterTexts.HealthLetterContent()
                    End Function,
                    "Letter_Behdasht_" & _caseId)

            Case "AzmonFani"
                ShellView.RequestOpenTab("آزمون فنی",
                    Function()
                        ' Replaces the title with gender alone, so the company prefix never
                        ' appears in this letter.
                        Return (New LetterContentBuilder(letterTexts) With {.Owner = Me, .PersonTitle = gender}).TechnicalEducationLetterContent()
                    End Function,
                    "Letter_AzmonFani_" & _caseId)

            Case "AhkamTejarat"
                ShellView.RequestOpenTab("احکام تجارت",
                    Function()
                        Return caseLetters("AhkamTejarat").Invoke()
                    End Function,
                    "Letter_AhkamTejarat_" & _caseId)

            Case "Egdam"
                ShellView.RequestOpenTab("گواهی اقدام",
                    Function()
                        Return caseLetters("Egdam").Invoke()
                    End Function,
                    "Letter_Egdam_" & _caseId)

            Case "Esalat"
                ShellView.RequestOpenTab("گواهی اصالت",
                 Function()
                     Return caseLetters("Esalat").Invoke()
                 End Function,
                 "Letter_Esalat_" & _caseId)

            Case "Canceled"
                ShellView.RequestOpenTab("گواهی ابطال",
                 Function()
                     Return caseLetters("Canceled").Invoke()
                 End Function,
                 "Letter_Canceled_" & _caseId)

            Case "EjarehNameh"
                ShellView.RequestOpenTab("تعهد اجاره نامه",
                 Function()
                     ' Unlike the cases above, builds a fresh dictionary whose first argument
                     ' already carries the company prefix in front of the gender title.
                     Return GetCaseLetters(companyText & gender, companyText, partnerText, licenseType)("EjarehNameh").Invoke()
                 End Function,
                 "Letter_Ejare_" & _caseId)


        End Select

    End Sub

    ''' <summary>
    ''' Opens the ledger overlay for a new entry, with Credit as the default type and today's server
    ''' date.
    ''' </summary>
    Private Sub btnAddLedger_Click(sender As Object, e As RoutedEventArgs) Handles btnAddLedger.Click
        If Not _caseId.HasValue Then
            MessageBox.Show("قبل از ذخیره اطلاعات پرونده امکان ثبت رویداد مالی وجود ندارد", "",
               MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        Overlay.Visibility = Windows.Visibility.Visible
        cmbLedgerType.SelectedValue = "Credit"
        txtEntryDate.Text = ServerClock.TodayShamsi()
        ' Focus is deferred at Input priority so it runs after the overlay's visibility change has
        ' been processed; a collapsed control cannot take focus.
        Dispatcher.BeginInvoke(
            System.Windows.Threading.DispatcherPriority.Input,
        New System.Action(
            Sub()
                cmbDescription.Focus()
            End Sub
    ))


    End Sub

    ''' <summary>
    ''' Checks date, description, type and amount in that order and stops at the first failure, then
    ''' sends a single row to SaveLedger.
    ''' </summary>
    Private Sub btnSaveLedger_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveLedger.Click
        If String.IsNullOrEmpty(txtEntryDate.Text) OrElse txtEntryDate.Text.Trim = "" Then
            MessageBox.Show("تاریخ عملکرد وارد نشده است", "خطا", MessageBoxButton.OK, MessageBoxImage.Warning)
            Exit Sub
        End If

        If String.IsNullOrEmpty(cmbDescription.Text) OrElse cmbDescription.Text.Trim = "" Then
            MessageBox.Show("شرح عملکرد وارد نشده است", "خطا", MessageBoxButton.OK, MessageBoxImage.Warning)
            Exit Sub
        End If

        If cmbLedgerType.SelectedValue Is Nothing Then
            MessageBox.Show("نوع سند انتخاب نشده است", "خطا", MessageBoxButton.OK, MessageBoxImage.Warning)
            Exit Sub
        End If

        Dim ledgeramount As Integer
        ' Integer.TryParse rejects an empty box, decimals, digit-group separators and any value
        ' outside the Int32 range.
        If Not Integer.TryParse(txtamount.Text, ledgeramount) Then
            MessageBox.Show("مبلغ نامعتبر است", "خطا", MessageBoxButton.OK, MessageBoxImage.Warning)
            Exit Sub
        End If

        Dim ledgerType = cmbLedgerType.SelectedValue.ToString
        Dim debit As Integer = 0
        Dim credit As Integer = 0

        ' The amount fills exactly one column: 'Debit' fills debit, any other type fills credit,
        ' and the other column stays 0.
        If ledgerType = "Debit" Then
            debit = ledgeramount
        Else
            credit = ledgeramount
        End If

        Dim entryDate = txtEntryDate.Text
        Dim description = cmbDescription.Text
        Dim fullName = caseData.FirstName + " " + caseData.LastName
        ' _LedgerId is Nothing for a new entry once CloseOverlay has run. It holds the row's id
        ' when an existing row was opened through OpenSelectedLedger.
        Dim ledgerId = _LedgerId
        Dim caseId = _caseId
        Dim updatedBy = AppSession.UserId.ToString()

        SaveLedger(ledgerId, caseId, fullName, entryDate, description, debit, credit, updatedBy)



    End Sub

    Private Sub btnDeleteLedger_Click(sender As Object, e As RoutedEventArgs) Handles btnDeleteLedger.Click
        ' GetValueOrDefault turns a missing id into 0, so the button does nothing unless a ledger
        ' row has been opened; ids of 0 or below are ignored the same way.
        Dim ledgerId = _LedgerId.GetValueOrDefault()
        If ledgerId <= 0 Then
            Exit Sub
        End If

        ' Yes is the default result, so pressing Enter confirms the delete.
        Dim result = MessageBox.Show("آیا می خواهید این اطلاعات را حذف کنید؟", "",
                      MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes)
        If result <> MessageBoxResult.Yes Then
            Exit Sub
        End If

        DeleteLedger(ledgerId)

    End Sub

    ''' <summary>
    ''' Resets the overlay so the next btnAddLedger_Click starts a new entry; if _LedgerId were not
    ''' cleared, a later save would carry the id of the last opened row.
    ''' </summary>
    Private Sub CloseOverlay_Click(sender As Object, e As RoutedEventArgs)
        _LedgerId = Nothing
        txtEntryDate.Text = ""
        cmbDescription.Text = ""
        txtamount.Text = ""
        Overlay.Visibility = Windows.Visibility.Collapsed
    End Sub

    Private Sub btnAddPerson_Click(sender As Object, e As RoutedEventArgs) Handles btnAddPerson.Click
        If Not _caseId.HasValue Then
            MessageBox.Show("قبل از ذخیره اطلاعات پرونده امکان ثبت اشخاص مرتبط وجود ندارد", "",
              MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        ' Both the header and the third argument include the case id, so each case gets its own
        ' related-persons tab; PersonView receives the case id and two empty arguments.
        ShellView.RequestOpenTab("اشخاص مرتبط : " & _caseId.ToString(),
                                   Function()
                                       Return New PersonView(_caseId, Nothing, Nothing)
                                   End Function,
                                   "person_" & _caseId.ToString())
    End Sub

    ''' <summary>
    ''' After confirmation, writes today's date into txtActionDate and sets status 1 before calling
    ''' SaveCase, so the saved record carries both values.
    ''' </summary>
    Private Sub btnAction_Click(sender As Object, e As RoutedEventArgs) Handles btnAction.Click
        Dim sure = MessageBox.Show("آیا می خواهید برای این پرونده وضعیت اقدام ثبت کنید؟", "",
                      MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes)

        If sure = MessageBoxResult.Yes Then
            txtActionDate.Text = ServerClock.TodayShamsi()
            cmbStatus.SelectedValue = 1
            SaveCase()

        End If
    End Sub

    Private Sub btnIssue_Click(sender As Object, e As RoutedEventArgs) Handles btnIssue.Click
        ' Issuing requires txtBarcode to be filled; no other field is checked here.
        If String.IsNullOrEmpty(txtBarcode.Text) OrElse txtBarcode.Text.Trim = "" Then
            MessageBox.Show("شناسه صنفی وارد نشده است", "خطا", MessageBoxButton.OK, MessageBoxImage.Warning)
            Exit Sub
        End If

        Dim sure = MessageBox.Show("آیا می خواهید این پرونده را صادر کنید؟", "",
                      MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes)

        If sure = MessageBoxResult.Yes Then
            cmbStatus.SelectedValue = 2
            txtIssueDate.Text = ServerClock.TodayShamsi()
            ' With no validity selected, the year count is 0. Example: a validity of 5 passes
            ' today's date and 5 to AddYearsShamsi to get the expiry.
            Dim expiryYears = If(cmbValidity.SelectedValue Is Nothing, 0, Convert.ToInt32(cmbValidity.SelectedValue))
            txtExpiryDate.Text = ServerClock.AddYearsShamsi(ServerClock.TodayShamsi(), expiryYears)
            SaveCase()
        End If
    End Sub

    Private Sub btnCancelled_Click(sender As Object, e As RoutedEventArgs) Handles btnCancelled.Click
        Dim sure = MessageBox.Show("آیا می خواهید این پرونده را باطل کنید؟", "",
                      MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes)

        If sure = MessageBoxResult.Yes Then
            ' Only the status changes, to 5; SaveCase then saves it together with the rest of the
            ' form.
            cmbStatus.SelectedValue = 5
            SaveCase()
        End If
    End Sub

    Private Sub btnDelete_Click(sender As Object, e As RoutedEventArgs) Handles btnDelete.Click
        Dim result = MessageBox.Show("آیا می خواهید این پرونده را حذف کنید؟", "",
                      MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes)

        If result = MessageBoxResult.Yes Then
            ' The case is not removed here; it gets status 6 and is saved like any other status
            ' change.
            cmbStatus.SelectedValue = 6
            SaveCase()
        End If
    End Sub

    ''' <summary>
    ''' Loads each detail tab the first time it is shown. Tabs are matched by their header text, so
    ''' changing a header stops its loader from running.
    ''' </summary>
    Private Sub TabControlMain_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles TabControlMain.SelectionChanged

        Dim tab = TryCast(TabControlMain.SelectedItem, TabItem)

        ' فقط وقتی پرونده انتخاب شده
        If _caseId.HasValue AndAlso tab IsNot Nothing Then

            Select Case tab.Header.ToString()

                Case "مدارک"
                    If Not _caseFilesLoaded Then
                        ' The flag is set before loading, so selecting the tab again never reloads
                        ' it, even if the load failed.
                        _caseFilesLoaded = True
                        LoadCaseFiles(_caseId)
                    End If

                Case "مکاتبات"
                    If Not _caseLettersLoaded Then
                        _caseLettersLoaded = True
                        LoadCaseLetters(_caseId)
                    End If

                Case "امورمالی"
                    If Not _caseLedgerLoaded Then
                        _caseLedgerLoaded = True
                        LoadCaseLedger(_caseId)
                    End If

                Case "اشخاص"
                    If Not _casePersonsLoaded Then
                        _casePersonsLoaded = True
                        LoadCasePersons(_caseId)
                    End If

            End Select

        End If

    End Sub

    Private Sub lstCaseLetters_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lstCaseLetters.MouseDoubleClick
        ' Double-click and Enter call the same opener for each list, so both gestures behave
        ' alike.
        OpenSelectedLetter()
    End Sub

    Private Sub lstCaseLetters_KeyDown(sender As Object, e As KeyEventArgs) Handles lstCaseLetters.KeyDown
        If e.Key = Key.Enter Then
            OpenSelectedLetter()
        End If
    End Sub

    Private Sub lstCaseLedger_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lstCaseLedger.MouseDoubleClick
        OpenSelectedLedger()
    End Sub

    Private Sub lstCaseLedger_KeyDown(sender As Object, e As KeyEventArgs) Handles lstCaseLedger.KeyDown
        If e.Key = Key.Enter Then
            OpenSelectedLedger()
        End If
    End Sub

    Private Sub lstCasePersons_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lstCasePersons.MouseDoubleClick
        OpenSelectedPerson()
    End Sub

    Private Sub lstCasePersons_KeyDown(sender As Object, e As KeyEventArgs) Handles lstCasePersons.KeyDown
        If e.Key = Key.Enter Then
            OpenSelectedPerson()
        End If
    End Sub

    Private Sub cmbJobName_DropDownOpened(sender As Object, e As EventArgs) Handles cmbJobName.DropDownOpened
        ' Reloads the job list every time the drop-down opens, not just once.
        LoadJobs()
    End Sub

    Private Sub txtFirstName_PreviewTextInput(sender As Object, e As System.Windows.Input.TextCompositionEventArgs) Handles txtFirstName.PreviewTextInput, txtLastName.PreviewTextInput, txtFatherName.PreviewTextInput, txtBirthPlace.PreviewTextInput
        ' Shared by the four name and place boxes: a keystroke is dropped when any of its
        ' characters fails IsPersianText.
        If Not IsPersianText(e.Text) Then e.Handled = True
    End Sub

    Private Sub txtBirthDate_PreviewTextInput(sender As Object, e As System.Windows.Input.TextCompositionEventArgs) Handles txtNationalId.PreviewTextInput, txtBirthDate.PreviewTextInput, txtMobile.PreviewTextInput, txtWorkPhone.PreviewTextInput, txtHomePhone.PreviewTextInput, txtSsn.PreviewTextInput, txtSerial1.PreviewTextInput, txtMaritalCount.PreviewTextInput, txtPostalCode.PreviewTextInput, txtArea.PreviewTextInput, txtBarcode.PreviewTextInput, txtActionDate.PreviewTextInput, txtIssueDate.PreviewTextInput, txtExpiryDate.PreviewTextInput, txtEntryDate.PreviewTextInput
        ' Keeps only keystrokes whose first character is a digit. Char.IsDigit accepts any Unicode
        ' decimal digit, so Persian and Arabic-Indic digits pass as well as 0–9.
        If Not Char.IsDigit(e.Text, 0) Then e.Handled = True
    End Sub

    Private Sub txtBirthDate_TextChanged(sender As Object, e As TextChangedEventArgs) _
Handles txtBirthDate.TextChanged, txtActionDate.TextChanged, txtIssueDate.TextChanged, txtExpiryDate.TextChanged, txtEntryDate.TextChanged

        ' Formats the date boxes as yyyy/MM/dd while the user types: the digits are extracted, cut
        ' to at most 8, and slashes are inserted after the fourth and sixth digits.
        Dim tb = DirectCast(sender, TextBox)
        ' The caret is counted in digits, so slashes already in the box are not counted twice.
        Dim caret = tb.Text.Substring(0, tb.SelectionStart).Count(AddressOf Char.IsDigit)

        ' فقط عدد
        Dim raw = ""
        For Each ch As Char In tb.Text
            If Char.IsDigit(ch) Then raw += ch
        Next

        ' Digits past the eighth are dropped. Example: '140305127' becomes raw '14030512' and then
        ' '1403/05/12'; the five digits '14030' become '1403/0'.
        If raw.Length > 8 Then
            raw = raw.Substring(0, 8)
        End If

        Dim formatted = ""
        Select Case raw.Length

            Case 0 To 4
                formatted = raw

            Case 5 To 6
                formatted = raw.Substring(0, 4) & "/" & raw.Substring(4)

            Case 7 To 8
                formatted = raw.Substring(0, 4) & "/" &
                            raw.Substring(4, 2) & "/" &
                            raw.Substring(6)
        End Select

        ' This check also ends the recursion: setting tb.Text raises TextChanged again, but the
        ' second pass finds the text already formatted.
        If formatted <> tb.Text Then

            ' ✅ اصلاح نسبت به اضافه شدن «/»
            Dim addedChars As Integer = 0
            ' Turns the count of digits before the caret back into a character position. Example:
            ' a caret after 6 digits gives 6 + 1 = 7, just after '1403/05'; after 7 digits it
            ' gives 7 + 2 = 9.
            If caret <= 4 Then
                addedChars = 0
            ElseIf caret <= 6 Then
                addedChars = 1
            Else
                addedChars = 2
            End If

            tb.Text = formatted
            tb.SelectionStart = caret + addedChars

            ' جلوگیری از قرارگیری روی «/»
            If tb.SelectionStart < tb.Text.Length AndAlso
               tb.Text(tb.SelectionStart) = "/" Then
                ' Example: a caret after 4 digits in '1403/05' lands on index 4, which is the
                ' slash, so it moves to 5.
                tb.SelectionStart += 1
            End If

        End If

    End Sub

    ''' <summary>
    ''' Accepts text only when every character is in the Arabic block U+0600–U+06FF (which holds the
    ''' Persian letters), is a space, or is the zero-width non-joiner U+200C. An empty string
    ''' passes.
    ''' </summary>
    Private Function IsPersianText(ByVal text As String) As Boolean
        For Each c As Char In text
            Select Case AscW(c)
                Case &H600 To &H6FF
                    Continue For
                Case 32, 8204 ' space, ZWNJ
                    Continue For
                Case Else
                    Return False
            End Select
        Next
        Return True
    End Function

    ' =========== Open Selected ===========

    Private Sub OpenSelectedLetter()

        Try

            ' A selection without a LetterId opens nothing; an item that is not a LetterListDto
            ' fails the cast, and the catch below reports it.
            If lstCaseLetters.SelectedItem Is Nothing Then Exit Sub
            Dim LetterSelected = CType(lstCaseLetters.SelectedItem, LetterListDto)
            If Not LetterSelected.LetterId.HasValue Then Exit Sub
            Dim letterId As Integer = LetterSelected.LetterId.Value

            ShowLetterView(letterId)

        Catch ex As Exception
            MessageBox.Show(ex.Message, "خطا", MessageBoxButton.OK, MessageBoxImage.Error)

        End Try

    End Sub

    ''' <summary>
    ''' Loads the selected ledger row into the overlay for editing and stores its id in _LedgerId,
    ''' which btnSaveLedger_Click and btnDeleteLedger_Click then use.
    ''' </summary>
    Private Sub OpenSelectedLedger()

        Try

            If lstCaseLedger.SelectedItem Is Nothing Then Exit Sub

            Dim ledgerSelected = CType(lstCaseLedger.SelectedItem, LedgerListDto)
            If Not ledgerSelected.LedgerId.HasValue Then Exit Sub

            _LedgerId = ledgerSelected.LedgerId.Value

            ' A positive Debit marks the row as a debit; every other row, including one with both
            ' columns at 0, is shown as a credit.
            If ledgerSelected.Debit > 0 Then
                cmbLedgerType.SelectedValue = "Debit"
                txtamount.Text = ledgerSelected.Debit.ToString()
            Else
                cmbLedgerType.SelectedValue = "Credit"
                txtamount.Text = ledgerSelected.Credit.ToString()
            End If

            txtEntryDate.Text = ledgerSelected.EntryDate.ToString()
            cmbDescription.Text = ledgerSelected.Description.ToString()
            Overlay.Visibility = Windows.Visibility.Visible

        Catch ex As Exception
            MessageBox.Show(ex.Message, "خطا",
            MessageBoxButton.OK, MessageBoxImage.Error)

        End Try

    End Sub

    Private Sub OpenSelectedPerson()

        Try


            If lstCasePersons.SelectedItem Is Nothing Then Exit Sub

            Dim personSelected = CType(lstCasePersons.SelectedItem, PersonDto)
            ' Persons without a PersonId are not opened; any error is shown in a message box.
            If Not personSelected.PersonId.HasValue Then Exit Sub

            ShowPersonView(personSelected)

        Catch ex As Exception
            MessageBox.Show(ex.Message, "خطا", MessageBoxButton.OK, MessageBoxImage.Error)

        End Try
    End Sub

    ' --------------------- Info Status ----------------- 

    Private Sub updateStatus()
        ' Clears the panel and rebuilds every card from the current field values, in this order:
        ' number, zone, status, debt, note.
        pnlInfoCards.Children.Clear()

        pnlInfoCards.Children.Add(CreateInfoCard("شماره", _caseId.ToString(),
                       Me.FindResource("Color.Surface.Base"),
                       Me.FindResource("Color.Text.Primary"),
                        Me.FindResource("Color.Border.Subtle")))

        ' The zone card appears when txtZoneId has text, but it shows caseData.ZoneId.
        If Not String.IsNullOrEmpty(txtZoneId.Text) Then
            pnlInfoCards.Children.Add(CreateInfoCard("", caseData.ZoneId,
                       Me.FindResource("Color.Surface.Base"),
                       Me.FindResource("Color.Text.Primary"),
                        Me.FindResource("Color.Border.Subtle")))
        End If

        ' وضعیت پرونده
        If cmbStatus.SelectedValue IsNot Nothing Then
            Select Case CInt(cmbStatus.SelectedValue)

                Case 1
                    pnlInfoCards.Children.Add(CreateInfoCard("وضعیت : ",
                        "در دست اقدام",
                        Me.FindResource("Color.Accent.Glow"),
                        Me.FindResource("Color.Accent.Base"),
                        Me.FindResource("Color.Border.Focus")))
                Case 2
                    ' Status 2 gets a card only when the expiry text is at least 8 characters
                    ' long; otherwise Exit Select leaves the status card out.
                    If String.IsNullOrEmpty(txtExpiryDate.Text) OrElse txtExpiryDate.Text.Trim = "" OrElse txtExpiryDate.Text.Length < 8 Then Exit Select
                    ' The dates are compared as strings, which orders them correctly only when
                    ' both use the same zero-padded year/month/day form. Example: '1404/01/15'
                    ' against '1403/12/29' gives a positive result, so the card shows active; an
                    ' expiry equal to today also counts as active.
                    If String.Compare(txtExpiryDate.Text.Trim(), ServerClock.TodayShamsi()) >= 0 Then
                        pnlInfoCards.Children.Add(CreateInfoCard("",
                        "  فعال  ",
                        Me.FindResource("Color.Accent.SuccessGlow"),
                        Me.FindResource("Color.Accent.Success"),
                            Me.FindResource("Color.Border.Focus")))
                    Else
                        pnlInfoCards.Children.Add(CreateInfoCard("",
                        "منقضی شده",
                        Me.FindResource("Color.Accent.DangerGlow"),
                        Me.FindResource("Color.Accent.Danger"),
                            Me.FindResource("Color.Border.Focus")))
                    End If

                ' Statuses 3 and 4 produce identical cards; a value outside 1–6 adds no status
                ' card.
                Case 3
                    pnlInfoCards.Children.Add(CreateInfoCard("وضعیت : ",
                        "تمدید",
                        Me.FindResource("Color.Accent.WarningGlow"),
                        Me.FindResource("Color.Accent.Warning"),
                        Me.FindResource("Color.Border.Focus")))

                Case 4
                    pnlInfoCards.Children.Add(CreateInfoCard("وضعیت : ",
                       "تمدید",
                       Me.FindResource("Color.Accent.WarningGlow"),
                       Me.FindResource("Color.Accent.Warning"),
                       Me.FindResource("Color.Border.Focus")))

                Case 5
                    pnlInfoCards.Children.Add(CreateInfoCard("وضعیت : ",
                       "باطل شده",
                       Me.FindResource("Color.Accent.DangerGlow"),
                       Me.FindResource("Color.Accent.Danger"),
                       Me.FindResource("Color.Border.Focus")))

                Case 6
                    pnlInfoCards.Children.Add(CreateInfoCard("وضعیت : ",
                      "حذف شده",
                      Me.FindResource("Color.Surface.Chrome"),
                      Me.FindResource("Color.Text.Disabled"),
                      Me.FindResource("Color.Border.Subtle")))

            End Select
        End If


        ' بدهی
        If _debtBalance > 0 Then
            ' The balance is shown with N0 grouping in the current culture, e.g. 1250000 becomes
            ' '1,250,000' under en-US; a zero or negative balance adds no card.
            pnlInfoCards.Children.Add(CreateInfoCard("بدهی",
                _debtBalance.ToString("N0") & " ریال",
                Me.FindResource("Color.Accent.DangerGlow"),
                Me.FindResource("Color.Accent.Danger"),
                Me.FindResource("Color.Border.Focus")))
        End If

        ' یادداشت
        If Not String.IsNullOrEmpty(txtNote.Text) Then
            pnlInfoCards.Children.Add(CreateInfoCard("",
                "دارای یادداشت",
                Me.FindResource("Color.Accent.WarningGlow"),
                Me.FindResource("Color.Accent.Warning"),
                Me.FindResource("Color.Border.Focus")))
        End If
    End Sub

    ''' <summary>
    ''' Builds one rounded, bordered card with a single bold TextBlock that shows the title and
    ''' value joined with no separator, so callers put any spacing in the title; the right margin
    ''' spaces the cards apart in the panel.
    ''' </summary>
    Private Function CreateInfoCard(
    ByVal title As String,
    ByVal value As String,
    ByVal backBrush As Brush,
    ByVal foreBrush As Brush,
    Optional ByVal borderBrush As Brush = Nothing) As Border

        Dim border As New Border With {
        .Background = backBrush
    }

        ' اگر باردر پاس داده نشد، از پیش‌فرض استفاده کن
        If borderBrush Is Nothing Then
            borderBrush = Me.FindResource("Color.Border.Default")
        End If
        border.BorderBrush = borderBrush

        border.BorderThickness = New Thickness(1)
        border.CornerRadius = New CornerRadius(8)
        border.Padding = New Thickness(12, 6, 12, 6)
        border.Margin = New Thickness(0, 0, 8, 0)

        Dim tb As New TextBlock()
        tb.Foreground = foreBrush
        tb.FontWeight = FontWeights.Bold
        tb.Text = title & value

        border.Child = tb
        Return border
    End Function

End Class
