' Builds pre-filled LetterView controls for three kinds of letter about the owning case. Each one
' picks a template, recipient, subject and body text. The bodies join the builder's public text
' fields with the owner's case data, so Owner and its caseData must be set before any builder
' function is called.
Imports System.Windows.Controls

Partial Public Class CaseView

    Partial Friend NotInheritable Class LetterContentBuilder

        Public PersonTitle As String
        Public NationalIdSuffix As String
        Public LicenseTitle As String
        Public GuildDegree As String
        Public ExtraText As String
        Public Owner As CaseView

        ''' <summary>
        ''' Copies the five text fields but not Owner, so a copy needs Owner assigned separately; a
        ''' Nothing source leaves every field Nothing.
        ''' </summary>
        Public Sub New(ByVal source As LetterContentBuilder)
            If source IsNot Nothing Then
                PersonTitle = source.PersonTitle
                NationalIdSuffix = source.NationalIdSuffix
                LicenseTitle = source.LicenseTitle
                GuildDegree = source.GuildDegree
                ExtraText = source.ExtraText
            End If
        End Sub

        Friend Function PersianLetterContent() As UserControl
            Dim view As New LetterView(Nothing)
            view.txtCaseId.Text = Owner._caseId.ToString()
            view.PicName = Owner._caseId.ToString()
            view.LetterTemplate = "tagaza.doc"
            view.cmbCorrespondent.Text = "ریاست محترم اتحادیه"
            view.txtSubject.Text = "درخواست"
            ' String concatenation treats Nothing as empty, so an unset PersonTitle or
            ' NationalIdSuffix simply drops out of the sentence.
            view.txtContent.Text = "احتراما بدینوسیله درخواست " + PersonTitle + " " + Owner.caseData.FirstName + " " +
                             Owner.caseData.LastName + " به کد ملی " + Owner.caseData.NationalId + NationalIdSuffix + "به حضور تقدیم می گردد."
            Return view
        End Function

        Friend Function HealthLetterContent() As UserControl
            Dim view As New LetterView(Nothing)
            view.txtCaseId.Text = Owner._caseId.ToString()
            view.PicName = Owner._caseId.ToString()
            view.LetterTemplate = "a5.doc"
            view.cmbCorrespondent.Text = "مرکز بهداشت شهرستان تبریز"
            view.txtSubject.Text = "استعلام بهداشت واحد صنفی"
            ' Uses every builder field except ExtraText, plus the case's job, address,
            ' registration number, postal code and brand data. Any unset value leaves empty text
            ' between its fixed words.
            view.txtContent.Text = "احتراما بدینوسیله به استحضار می رساند " & PersonTitle & " " & Owner.caseData.FirstName & " " &
                           Owner.caseData.LastName & " به کد ملی " & Owner.caseData.NationalId & NationalIdSuffix & " متقاضی اخذ/تمدید پروانه کسب " & LicenseTitle &
                           " با درجه صنفی " & GuildDegree & " در رسته " & Owner.caseData.JobName &
                           " با کد شغلی " & Owner.caseData.JobCode & " برای واحد صنفی به آدرس " & Owner.caseData.WorkAddress &
                           " پلاک " & Owner.caseData.WorkAddressNo & "  پلاک ثبتی " & Owner.caseData.SabtNo & " به کدپستی " & Owner.caseData.PostalCode &
                           " و نام واحد صنفی " & Owner.caseData.BrandName &
                           " می باشند لذا خواهشمند است نسبت به ارسال نتیجه استعلام بهداشت نامبرده به این اتحادیه اقدامات لازم را معمول فرمائید. "
            Return view
        End Function

        Friend Function TechnicalEducationLetterContent() As UserControl
            Dim view As New LetterView(Nothing)
            view.txtCaseId.Text = Owner._caseId.ToString()
            view.PicName = Owner._caseId.ToString()
            view.LetterTemplate = "a5.doc"
            view.cmbCorrespondent.Text = "اداره کل آموزش فنی و حرفه ای استان"
            view.txtSubject.Text = "معرفی به آزمون"
            ' Ignores NationalIdSuffix, LicenseTitle, GuildDegree and ExtraText, and uses only
            ' PersonTitle and the case's name, national id and job name.
            view.txtContent.Text = "احتراما بدینوسیله به استحضار می رساند " + PersonTitle + " " + Owner.caseData.FirstName + " " +
                           Owner.caseData.LastName + " به کد ملی " + Owner.caseData.NationalId + " جهت آزمون در رسته " + Owner.caseData.JobName +
                           " به حضور معرفی می گردند لذا خواهشمند است نسبت به ارسال نتیجه آزمون فنی نامبرده به این اتحادیه اقدامات لازم را معمول فرمائید."
            Return view
        End Function

    End Class

End Class
