''' <summary>
''' Status, version and download URL are plain strings beside two Boolean update flags.
''' </summary>
Public Class UpdateResponseDto
    Public Property status As String
    Public Property update_available As Boolean
    Public Property latest_version As String
    Public Property force_update As Boolean
    Public Property download_url As String
End Class
