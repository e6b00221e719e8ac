''' <summary>
''' Pairs an action name with an untyped payload that each action interprets.
''' </summary>
Public Class ApiRequestDto
    Public Property Action As String
    Public Property Data As Object
End Class
