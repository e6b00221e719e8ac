''' <summary>
''' Letter-filter criteria held as strings; even the two dates are unparsed text.
''' </summary>
Public Class FilterLettersRequestDto
    Public Property LetterType As String
    Public Property Correspondent As String
    Public Property Subject As String
    Public Property Content As String
    Public Property FromDate As String
    Public Property ToDate As String
End Class
