''' <summary>
''' Describes a job and maps its numeric LicenseType to a display label through LicenseTypeText.
''' Codes 1 through 7 each return a fixed Persian label. Any other value falls to Case Else and gets
''' the fallback label; this includes Nothing, because comparing an unset nullable never matches a
''' Case. For example, 3 yields its own label, while 0 or 8 yield the fallback.
''' </summary>
Public Class JobDto
    Public Property JobId As Integer?
    Public Property JobName As String
    Public Property JobCode As Integer?
    Public Property LicenseType As Integer?
    Public ReadOnly Property LicenseTypeText As String
        Get
            Select Case LicenseType
                Case 1
                    Return "تولیدی"
                Case 2
                    Return "خدمات فنی"
                Case 3
                    Return "توزیعی"
                Case 4
                    Return "خدمات"
                Case 5
                    Return "سیار"
                Case 6
                    Return "کارت شهری"
                Case 7
                    Return "کارت فنی"
                Case Else
                    Return "نامشخص"
            End Select
        End Get
    End Property
End Class
