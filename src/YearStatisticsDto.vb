''' <summary>
''' One per-year tally, with the year kept as text beside its integer count.
''' </summary>
Public Class YearStatisticsDto
    Public Property Year As String
    Public Property Count As Integer
End Class
