''' <summary>
''' Groups a folder path, an integer owner id and an extension string.
''' </summary>
Public Class GetFilesRequestDto
    Public Property FolderPath As String
    Public Property OwnerId As Integer
    Public Property Extension As String
End Class
