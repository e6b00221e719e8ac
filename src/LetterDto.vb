''' <summary>
''' Carries a letter record, and each property is tagged with a Persian display label through
''' DisplayNameFa. LetterTypeText derives its text from LetterType: "S" gives the sent label, "R"
''' gives the received label, and any other value, including an empty or unset one, also gives the
''' sent label. LetterType and LetterTypeText share the same display label, and all dates are held
''' as strings.
''' </summary>
Public Class LetterDto
    <DisplayNameFa("شماره")>
    Public Property LetterId As Integer?
    <DisplayNameFa("تاریخ")>
    Public Property LetterDate As String
    <DisplayNameFa("شماره نامه")>
    Public Property RegistryNumber As String
    <DisplayNameFa("تاریخ نامه")>
    Public Property RegistryDate As String
    <DisplayNameFa("نوع نامه")>
    Public Property LetterType As String
    <DisplayNameFa("نوع نامه")>
    Public ReadOnly Property LetterTypeText As String
        Get
            Select Case LetterType
                Case "S"
                    Return "ارسالی"
                Case "R"
                    Return "رسیده"
                Case Else
                    Return "ارسالی"
            End Select
        End Get
    End Property
    <DisplayNameFa("صاحب نامه")>
    Public Property Correspondent As String
    <DisplayNameFa("موضوع نامه")>
    Public Property Subject As String
    <DisplayNameFa("متن نامه")>
    Public Property Content As String
    <DisplayNameFa("شماره پرونده")>
    Public Property CaseId As Integer?
    <DisplayNameFa("کاربر")>
    Public Property UserName As String
    <DisplayNameFa("قالب نامه")>
    Public Property Template As String
    <DisplayNameFa("تصویر نامه")>
    Public Property PicName As String
End Class
