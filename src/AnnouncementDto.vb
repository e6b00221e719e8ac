''' <summary>
''' One announcement from the login answer, shown on the dashboard.
''' </summary>
Public Class AnnouncementDto
    Public Property Title As String
    Public Property DateText As String
    Public Property Text As String
    Public Property ImageUrl As String
End Class
