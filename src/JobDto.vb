''' <summary>
''' The label is derived from LicenseType and never stored.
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
                    return "خدمات فنی"
                Case 3
                    return "توزیعی"
                Case 4
                    return "خدمات"
                Case 5
                    return "سیار"
                Case 6
                    return "کارت شهری"
                Case 7
                    return "کارت فنی"
                ' Nothing and any code outside 1 to 7 get this fallback label rather than an
                ' error.
                case else
                    return "نامشخص"
            End Select
        End Get
    End Property
End Class
