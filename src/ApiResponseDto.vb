''' <summary>
''' Generic reply envelope with a success flag, a typed payload and error text.
''' </summary>
Public Class ApiResponseDto(Of T)
    Public Property Success As Boolean
    Public Property Data As T
    Public Property ErrorMessage As String
End Class
