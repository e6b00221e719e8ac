' Event handlers for the case view's input fields. Picking a job name from the open list copies
' the license type stored on that item into the license combo. Double-clicking any of six custom
' fields lets the user rename its caption, which is saved. The national id field is checked as it
' is typed and fills in the issue place. The ledger button builds a statement from the loaded
' case's data and shows it as a report.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Shapes

Partial Public Class CaseView
    Inherits UserControl

    Private Sub cmbJobName_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbJobName.SelectionChanged
        ' Only selections made while the list is open are acted on, so a selection set while the
        ' list is closed leaves the license type as it is.
        If cmbJobName.IsDropDownOpen Then
            Dim cbItem = TryCast(cmbJobName.SelectedItem, ComboItem)

            If cbItem IsNot Nothing Then
                ' The item's Tag holds the license type as a boxed Integer, and DirectCast unboxes
                ' it into Integer?. A Tag of any other type would throw here.
                Dim licenseType As Integer? = If(cbItem.Tag IsNot Nothing, DirectCast(cbItem.Tag, Integer?), Nothing)
                If licenseType IsNot Nothing Then
                    ' Setting SelectedValue is skipped when the license combo has no items source,
                    ' since there would be nothing to match against.
                    If cmbLicenseType.ItemsSource IsNot Nothing Then
                        cmbLicenseType.SelectedValue = licenseType
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub ChangeCaption(ByVal txt As TextBox)
        ' The caption is kept in the TextBox Tag, which also serves as the prompt's default text.
        ' A cancelled or empty answer changes nothing.
        Dim strValue = InputBox("عنوان فیلد را وارد کنید", "ویرایش عنوان", txt.Tag)
        If strValue <> "" Then
            txt.Tag = strValue
            ' Each of the six field names maps to one custom slot. Both the saved settings and
            ' AppConfig are updated, so the new caption is kept for later runs and is also visible
            ' in the running session.
            Select Case txt.Name
                Case "txtModel"
                    Application.Settings.CustomField1 = strValue
                    AppConfig.CustomField1 = strValue
                Case "txtTip"
                    Application.Settings.CustomField2 = strValue
                    AppConfig.CustomField2 = strValue
                Case "txtVin"
                    Application.Settings.CustomField3 = strValue
                    AppConfig.CustomField3 = strValue
                Case "txtMotor"
                    Application.Settings.CustomField4 = strValue
                    AppConfig.CustomField4 = strValue
                Case "txtShasi"
                    Application.Settings.CustomField5 = strValue
                    AppConfig.CustomField5 = strValue
                Case "txtSerial"
                    Application.Settings.CustomField6 = strValue
                    AppConfig.CustomField6 = strValue
            End Select
            Application.Settings.Save()
        End If
    End Sub

    Private Sub txtNationalId_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtNationalId.TextChanged
        Dim txt = DirectCast(sender, TextBox)
        ' For example, with 9 digits typed the issue place is cleared and validation does not run;
        ' only at 10 or more characters is the id checked.
        If txt.Text.Length < 10 Then
            txtBirthPlace.Text = ""
            Return
        End If
        If NationalId.IsValid(txt.Text) Then
            txtBirthDate.Focus()
            txtBirthPlace.Text = NationalId.GetIssuePlace(txt.Text)
        Else
            txtBirthPlace.Text = ""
        End If
    End Sub

    Private Sub txtModel_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles txtModel.MouseDoubleClick, txtTip.MouseDoubleClick, txtVin.MouseDoubleClick, txtMotor.MouseDoubleClick, txtShasi.MouseDoubleClick, txtSerial.MouseDoubleClick
        Dim txt As TextBox = CType(sender, TextBox)
        ChangeCaption(txt)
    End Sub

    Private Sub btnPrintLedger_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnPrintLedger.Click
        ' Statement number and ledger both come from _caseId, whose Value must be set, so a case
        ' must already be loaded.
        Dim statementDto = New StatementDto With {.FullName = caseData.FirstName & " " & caseData.LastName,
                                                  .WorkAddress = caseData.WorkAddress,
                                                  .WorkAddressNo = caseData.WorkAddressNo,
                                                  .Mobile = caseData.Mobile,
                                                  .StatementNo = _caseId.ToString,
                                                  .StatementDate = ServerClock.TodayShamsi,
                                                  .UnionTitle = AppSession.UnionTitle,
                                                  .UnionAddress = AppSession.UnionAddress,
                                                  .DebtBalance = _debtBalance,
                                                  .FooterMessage = AppConfig.StatementFooterText,
                                                  .Ledger = CoreData.GetCaseLedger(_caseId.Value)}
        ShowReportView(StatementReport.Create(statementDto))
    End Sub

End Class
