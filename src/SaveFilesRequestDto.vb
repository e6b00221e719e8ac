''' <summary>
''' Target folder, file name, string content and an overwrite flag.
''' </summary>
Public Class SaveFilesRequestDto
    Public Property FolderPath As String
    Public Property FileName As String
    Public Property Data As String
    Public Property Overwrite As Boolean
End Class
