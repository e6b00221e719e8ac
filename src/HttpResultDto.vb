''' <summary>
''' The outcome of one HTTP request sent by HttpProvider.
''' </summary>
Public Class HttpResultDto
    Public Property Success As Boolean
    Public Property Content As String
    Public Property ErrorCode As String
    Public Property ErrorMessage As String
    Public Property StatusCode As Integer
End Class
