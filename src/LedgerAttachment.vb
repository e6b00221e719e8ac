''' <summary>
''' A stored file, named by its file name inside the madarek folder.
''' </summary>
Public Class LedgerAttachment
    Public Property FileName As String
End Class
