' Decodes image bytes into a frozen WPF BitmapImage, optionally downscaled while decoding. Empty
' or undecodable data returns Nothing instead of throwing.
Imports System.Windows.Media

Public Module ImageExtensions

    Public Function ToBitmapImage(data As Byte(), Optional width As Integer = 0, Optional height As Integer = 0) As Windows.Media.Imaging.BitmapImage
        If data Is Nothing OrElse data.Length = 0 Then
            Return Nothing
        End If

        Try
            Using ms = New IO.MemoryStream(data)
                Dim bmp = New Imaging.BitmapImage()
                bmp.BeginInit()
                ' OnLoad reads the whole stream during EndInit, so disposing the MemoryStream when
                ' Using ends does not affect the bitmap.
                bmp.CacheOption = Imaging.BitmapCacheOption.OnLoad
                bmp.StreamSource = ms
                ' If only one decode dimension is set, the aspect ratio is kept. Zero or negative
                ' values decode at full size.
                If width > 0 Then
                    bmp.DecodePixelWidth = width
                End If
                If (height > 0) Then
                    bmp.DecodePixelHeight = height
                End If
                bmp.EndInit()
                ' Freezing lets threads other than the creating one use the bitmap.
                bmp.Freeze()
                Return bmp
            End Using
        Catch
            Return Nothing
        End Try
    End Function
End Module
