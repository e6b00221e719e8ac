''' <summary>
''' Carries a shorter letter row with its identifier, date, raw type code, correspondent and
''' subject.
''' </summary>
Public Class LetterListDto
    Public Property LetterId As Integer?
    Public Property LetterDate As String
    Public Property LetterType As String
    Public Property Correspondent As String
    Public Property Subject As String
End Class
