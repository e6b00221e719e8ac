''' <summary>
''' Carries an image path with optional maximum width, height and quality limits.
''' </summary>
Public Class GetImageRequestDto

    Public Property Path As String

    Public Property MaxWidth As Integer?

    Public Property MaxHeight As Integer?

    Public Property Quality As Long?
End Class
